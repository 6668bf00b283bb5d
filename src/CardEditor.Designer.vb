Partial Class CardEditor
    Inherits System.Windows.Forms.Form

    Protected WithEvents _CommonDialog As CommonDialog = New CommonDialog(Me)

    Protected WithEvents SIP As Microsoft.WindowsCE.Forms.InputPanel

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            Me.SIP.Dispose()

            RemoveHandler Authentication.AuthenticationChanged, AddressOf Me.AuthenticationChangedHandler

            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SIP = New Microsoft.WindowsCE.Forms.InputPanel
    End Sub

End Class
