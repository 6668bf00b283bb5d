Partial Class AuthenticationDialog

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      SIP.Dispose()
      FormTracker.Release(Me)
    End If
    MyBase.Dispose(disposing)
  End Sub

  Protected WithEvents SIP As Microsoft.WindowsCE.Forms.InputPanel
  Protected WithEvents MainMenu As System.Windows.Forms.MainMenu

  Protected WithEvents PasswordText As System.Windows.Forms.TextBox
  Protected WithEvents KeyCardText As System.Windows.Forms.TextBox
  Protected WithEvents KeyCardButton As System.Windows.Forms.Button

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.PasswordText = New System.Windows.Forms.TextBox
    Me.SIP = New Microsoft.WindowsCE.Forms.InputPanel
    Me.MainMenu = New System.Windows.Forms.MainMenu
    Me.KeyCardButton = New System.Windows.Forms.Button
    Me.KeyCardText = New System.Windows.Forms.TextBox
    '
    'PasswordText
    '
    Me.PasswordText.Location = New System.Drawing.Point(4, 56)
    Me.PasswordText.PasswordChar = "*"c
    Me.PasswordText.Size = New System.Drawing.Size(232, 20)
    Me.PasswordText.Text = ""
    '
    'KeyCardButton
    '
    Me.KeyCardButton.Location = New System.Drawing.Point(164, 32)
    '
    'KeyCardText
    '
    Me.KeyCardText.Location = New System.Drawing.Point(4, 32)
    Me.KeyCardText.ReadOnly = True
    Me.KeyCardText.Size = New System.Drawing.Size(156, 20)
    Me.KeyCardText.Text = ""
    '
    'AuthenticationDialog
    '
    Me.Controls.Add(Me.KeyCardText)
    Me.Controls.Add(Me.KeyCardButton)
    Me.Controls.Add(Me.PasswordText)
    Me.Menu = Me.MainMenu

  End Sub

End Class
