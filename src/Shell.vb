''' <summary>
''' Hands a document or link to the program that the system opens it with: xdg-open, the desktop's
''' opener on this system.
''' </summary>
Public Class Shell

    Public Shared Sub Execute(ByVal target As String)
        Dim startInfo As New ProcessStartInfo("xdg-open", """" & target & """")
        startInfo.UseShellExecute = False
        Process.Start(startInfo)
    End Sub

End Class
