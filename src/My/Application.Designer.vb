Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TCVupdater.MainForm
        End Sub

    End Class

End Namespace
