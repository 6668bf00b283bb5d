''' <summary>
''' Text on the system clipboard. The program's own Clipboard class holds the cut and copied
''' explorer nodes instead.
''' </summary>
Public Class SystemClipboard

    ''' <summary>
    ''' An empty text empties the clipboard.
    ''' </summary>
    Public Shared Sub SetText(ByVal text As String)
        If text = "" Then
            System.Windows.Forms.Clipboard.Clear()
        Else
            ' A plain string: Clipboard.SetText's data object makes Mono mark its String format
            ' serializable, and Mono then deserializes another program's text under that format.
            System.Windows.Forms.Clipboard.SetDataObject(text, True)
        End If
    End Sub

    Public Shared Function GetText() As String
        Return System.Windows.Forms.Clipboard.GetText()
    End Function

End Class
