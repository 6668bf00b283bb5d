''' <summary>
''' File name rules for cards and folders. The characters that the handheld's file system
''' refuses are refused on every system, so cards can move between devices.
''' </summary>
Public Class Path

    Protected Shared ReadOnly _InvalidFileNameChars() As Char = {"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}

    ''' <summary>
    ''' Drops every character that a file name cannot hold; "a/b: c" gives "ab c".
    ''' </summary>
    Public Shared Function GetValidFileName(ByVal text As String) As String
        Dim builder As New System.Text.StringBuilder
        For Each c As Char In text
            If Not IsInvalidFileNameChar(c) Then builder.Append(c)
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' A name that is not blank and holds no character that GetValidFileName drops.
    ''' </summary>
    Public Shared Function IsValidFileName(ByVal name As String) As Boolean
        If name.Trim() = "" Then Return False
        Return GetValidFileName(name) = name
    End Function

    Protected Shared Function IsInvalidFileNameChar(ByVal c As Char) As Boolean
        Return Char.IsControl(c) OrElse Array.IndexOf(_InvalidFileNameChars, c) <> -1
    End Function

End Class
