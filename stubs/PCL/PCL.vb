' Stand-in for PCL, the launcher that the client starts and fronts (a host program, not rebuilt here):
' it shows one empty window titled PCL and exits when the window is closed.
Module PCL
    Sub Main()
        Application.Run(New Form With {.Text = "PCL"})
    End Sub
End Module
