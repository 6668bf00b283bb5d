Partial Class WelcomeChooseFolder
    Inherits System.Windows.Forms.Form

    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
    Protected WithEvents DescriptionText As System.Windows.Forms.TextBox
    Protected WithEvents HomeFolderButton As System.Windows.Forms.Button
    Protected WithEvents HomeFolderText As System.Windows.Forms.TextBox
    Protected WithEvents HomeFolderLabel As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.HomeFolderButton = New System.Windows.Forms.Button
        Me.HomeFolderText = New System.Windows.Forms.TextBox
        Me.HomeFolderLabel = New System.Windows.Forms.Label
        Me.DescriptionText = New System.Windows.Forms.TextBox
        '
        'HomeFolderButton
        '
        Me.HomeFolderButton.Location = New System.Drawing.Point(164, 160)
        '
        'HomeFolderText
        '
        Me.HomeFolderText.Location = New System.Drawing.Point(4, 160)
        Me.HomeFolderText.ReadOnly = True
        Me.HomeFolderText.Size = New System.Drawing.Size(156, 20)
        Me.HomeFolderText.Text = ""
        '
        'HomeFolderLabel
        '
        Me.HomeFolderLabel.Location = New System.Drawing.Point(4, 144)
        Me.HomeFolderLabel.Size = New System.Drawing.Size(232, 16)
        '
        'DescriptionText
        '
        Me.DescriptionText.Location = New System.Drawing.Point(4, 32)
        Me.DescriptionText.Multiline = True
        Me.DescriptionText.ReadOnly = True
        Me.DescriptionText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DescriptionText.Size = New System.Drawing.Size(232, 104)
        Me.DescriptionText.Text = ""
        '
        'WelcomeChooseFolder
        '
        Me.Controls.Add(Me.DescriptionText)
        Me.Controls.Add(Me.HomeFolderButton)
        Me.Controls.Add(Me.HomeFolderText)
        Me.Controls.Add(Me.HomeFolderLabel)
        Me.Menu = Me.MainMenu
    End Sub

End Class
