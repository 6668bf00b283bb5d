Partial Class LicenseDialog

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      FormTracker.Release(Me)
    End If
    MyBase.Dispose(disposing)
  End Sub

  Protected WithEvents LicenseText As System.Windows.Forms.TextBox

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.LicenseText = New System.Windows.Forms.TextBox
    '
    'LicenseText
    '
    Me.LicenseText.Location = New System.Drawing.Point(8, 32)
    Me.LicenseText.Multiline = True
    Me.LicenseText.ReadOnly = True
    Me.LicenseText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.LicenseText.Size = New System.Drawing.Size(224, 232)
    Me.LicenseText.Text = ""
    '
    'LicenseDialog
    '
    Me.Controls.Add(Me.LicenseText)

  End Sub

End Class
