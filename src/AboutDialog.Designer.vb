Partial Class AboutDialog
    Inherits System.Windows.Forms.Form

#Region " UI Controls "
    Protected WithEvents DescriptionLabel As System.Windows.Forms.Label
    Protected WithEvents ContactLabel As System.Windows.Forms.Label
    Protected WithEvents LicenseButton As System.Windows.Forms.Button
    Protected WithEvents MailText As System.Windows.Forms.TextBox
    Protected WithEvents PayPalButton As System.Windows.Forms.Button
    Protected WithEvents HomePageButton As System.Windows.Forms.Button
#End Region

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Windows Form Designer generated code "
    '''<summary>
    ''' Required method for Designer support - do not modify 
    ''' the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.ContactLabel = New System.Windows.Forms.Label
        Me.LicenseButton = New System.Windows.Forms.Button
        Me.MailText = New System.Windows.Forms.TextBox
        Me.PayPalButton = New System.Windows.Forms.Button
        Me.HomePageButton = New System.Windows.Forms.Button
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Location = New System.Drawing.Point(4, 32)
        Me.DescriptionLabel.Size = New System.Drawing.Size(232, 16)
        Me.DescriptionLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ContactLabel
        '
        Me.ContactLabel.Location = New System.Drawing.Point(4, 80)
        Me.ContactLabel.Size = New System.Drawing.Size(232, 64)
        '
        'LicenseButton
        '
        Me.LicenseButton.Location = New System.Drawing.Point(8, 52)
        Me.LicenseButton.Size = New System.Drawing.Size(228, 20)
        '
        'MailText
        '
        Me.MailText.Location = New System.Drawing.Point(8, 176)
        Me.MailText.ReadOnly = True
        Me.MailText.Size = New System.Drawing.Size(228, 20)
        Me.MailText.Text = ""
        '
        'PayPalButton
        '
        Me.PayPalButton.Location = New System.Drawing.Point(8, 200)
        Me.PayPalButton.Size = New System.Drawing.Size(228, 20)
        '
        'HomePageButton
        '
        Me.HomePageButton.Location = New System.Drawing.Point(8, 152)
        Me.HomePageButton.Size = New System.Drawing.Size(228, 20)
        '
        'AboutDialog
        '
        Me.Controls.Add(Me.HomePageButton)
        Me.Controls.Add(Me.PayPalButton)
        Me.Controls.Add(Me.MailText)
        Me.Controls.Add(Me.LicenseButton)
        Me.Controls.Add(Me.ContactLabel)
        Me.Controls.Add(Me.DescriptionLabel)

    End Sub
#End Region

End Class
