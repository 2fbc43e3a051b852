' Stand-in for the viewer program that TCVupdater updates and relaunches: an empty window, nothing more.
Module Viewer

    Sub Main()
        System.Windows.Forms.Application.Run(New System.Windows.Forms.Form With {.Text = "TeslaCam Viewer II (stand-in)"})
    End Sub

End Module
