' Stand-in for Microsoft.Toolkit.Uwp.Notifications' ToastContentBuilder, compiled where the real package
' can't restore and Windows' notification centre is not there: Show writes the toast's texts as one line
' to standard output.
Namespace Global.Microsoft.Toolkit.Uwp.Notifications
    Public Class ToastContentBuilder
        Private ReadOnly Texts As New List(Of String)

        Public Function AddText(ByVal text As String) As ToastContentBuilder
            Texts.Add(text)
            Return Me
        End Function

        Public Function SetBackgroundActivation() As ToastContentBuilder
            Return Me
        End Function

        Public Sub Show()
            Console.WriteLine(String.Join(" ", Texts))
        End Sub
    End Class
End Namespace
