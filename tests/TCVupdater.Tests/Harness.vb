Imports System.Windows.Forms
Imports TCVupdater

' Runs MainForm in a process of its own, so that the folder this exe was copied to is the app folder.
' Answers the relaunch question with No, then prints the output list, the question and whether the form stayed open.
Module Harness

    Sub Main(args As String())
        Dim form As New MainForm
        Dim ends = Date.Now.AddSeconds(CInt(args(0)))
        Dim question As String = Nothing
        Dim clock As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler clock.Tick,
            Sub()
                If question IsNot Nothing OrElse Date.Now > ends Then
                    For Each line In DirectCast(form.Controls("OutputList"), ListBox).Items
                        Console.WriteLine(line)
                    Next
                    If question IsNot Nothing Then Console.WriteLine("Asked: " & question)
                    Console.WriteLine("Open: " & form.Visible)
                    clock.Stop()
                    form.Close()
                End If
                For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToArray()
                    question = box.Text
                    box.DialogResult = DialogResult.No
                Next
            End Sub
        Application.Run(form)
    End Sub

End Module
