''' <summary>
''' Hands a document or link to the program that the system opens it with.
''' </summary>
Public Class Shell

    Public Shared Sub Execute(ByVal target As String)
        Dim startInfo As New ProcessStartInfo(target)
        startInfo.UseShellExecute = True
        Process.Start(startInfo)
    End Sub

End Class
