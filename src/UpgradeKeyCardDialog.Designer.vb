Partial Class UpgradeKeyCardDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu

    Protected WithEvents KeyCardPathText As System.Windows.Forms.TextBox
    Protected WithEvents KeyCardPathButton As System.Windows.Forms.Button
    Protected WithEvents KeyCardTitleText As System.Windows.Forms.TextBox
    Protected WithEvents KeyCardTitleLabel As System.Windows.Forms.Label
    Protected WithEvents PasswordText As System.Windows.Forms.TextBox
    Protected WithEvents PasswordLabel As System.Windows.Forms.Label
    Protected WithEvents KeyCardPathLabel As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu()
        Me.KeyCardPathText = New System.Windows.Forms.TextBox()
        Me.KeyCardPathButton = New System.Windows.Forms.Button()
        Me.KeyCardTitleText = New System.Windows.Forms.TextBox()
        Me.KeyCardTitleLabel = New System.Windows.Forms.Label()
        Me.PasswordText = New System.Windows.Forms.TextBox()
        Me.PasswordLabel = New System.Windows.Forms.Label()
        Me.KeyCardPathLabel = New System.Windows.Forms.Label()
        '
        'KeyCardPathText
        '
        Me.KeyCardPathText.Location = New System.Drawing.Point(4, 48)
        Me.KeyCardPathText.ReadOnly = True
        Me.KeyCardPathText.Size = New System.Drawing.Size(156, 20)
        Me.KeyCardPathText.Text = ""
        '
        'KeyCardPathButton
        '
        Me.KeyCardPathButton.Location = New System.Drawing.Point(164, 48)
        '
        'KeyCardTitleText
        '
        Me.KeyCardTitleText.Location = New System.Drawing.Point(4, 128)
        Me.KeyCardTitleText.Size = New System.Drawing.Size(232, 20)
        Me.KeyCardTitleText.Text = ""
        '
        'KeyCardTitleLabel
        '
        Me.KeyCardTitleLabel.Location = New System.Drawing.Point(4, 112)
        Me.KeyCardTitleLabel.Size = New System.Drawing.Size(232, 16)
        '
        'PasswordText
        '
        Me.PasswordText.Location = New System.Drawing.Point(4, 88)
        Me.PasswordText.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordText.Size = New System.Drawing.Size(232, 20)
        Me.PasswordText.Text = ""
        '
        'PasswordLabel
        '
        Me.PasswordLabel.Location = New System.Drawing.Point(4, 72)
        Me.PasswordLabel.Size = New System.Drawing.Size(232, 16)
        '
        'KeyCardPathLabel
        '
        Me.KeyCardPathLabel.Location = New System.Drawing.Point(4, 32)
        Me.KeyCardPathLabel.Size = New System.Drawing.Size(232, 16)
        '
        'UpgradeKeyCardDialog
        '
        Me.Controls.Add(Me.KeyCardPathText)
        Me.Controls.Add(Me.KeyCardPathButton)
        Me.Controls.Add(Me.KeyCardTitleText)
        Me.Controls.Add(Me.KeyCardTitleLabel)
        Me.Controls.Add(Me.PasswordText)
        Me.Controls.Add(Me.PasswordLabel)
        Me.Controls.Add(Me.KeyCardPathLabel)
        Me.Menu = Me.MainMenu

    End Sub

End Class
