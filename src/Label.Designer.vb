Option Strict On
Option Explicit On

Partial Class Label

    ''' <summary>
    ''' Disposes the label.
    ''' </summary>
    ''' <param name="disposing">Whether this function is called from the dispose method of the consumer's code
    ''' (true) or from the finalize method (false).</param>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not (Me._Disposed) Then
            If (disposing) Then
                ' Cleanup managed resources
                _ForeBrush.Dispose()
            End If
            Me._Disposed = True
            MyBase.Dispose(disposing)
        End If
    End Sub

End Class
