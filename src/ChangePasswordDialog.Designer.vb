Partial Class ChangePasswordDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu

    Protected WithEvents KeyCardPathLabel As System.Windows.Forms.Label
    Protected WithEvents KeyCardPathText As System.Windows.Forms.TextBox
    Protected WithEvents KeyCardPathButton As System.Windows.Forms.Button
    Protected WithEvents OldPasswordLabel As System.Windows.Forms.Label
    Protected WithEvents OldPasswordText As System.Windows.Forms.TextBox
    Protected WithEvents NewPasswordLabel As System.Windows.Forms.Label
    Protected WithEvents NewPasswordText As System.Windows.Forms.TextBox
    Protected WithEvents ConfirmPasswordLabel As System.Windows.Forms.Label
    Protected WithEvents ConfirmPasswordText As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu()
        Me.KeyCardPathLabel = New System.Windows.Forms.Label()
        Me.KeyCardPathText = New System.Windows.Forms.TextBox()
        Me.KeyCardPathButton = New System.Windows.Forms.Button()
        Me.OldPasswordLabel = New System.Windows.Forms.Label()
        Me.OldPasswordText = New System.Windows.Forms.TextBox()
        Me.NewPasswordLabel = New System.Windows.Forms.Label()
        Me.NewPasswordText = New System.Windows.Forms.TextBox()
        Me.ConfirmPasswordLabel = New System.Windows.Forms.Label()
        Me.ConfirmPasswordText = New System.Windows.Forms.TextBox()
        '
        'KeyCardPathLabel
        '
        Me.KeyCardPathLabel.Location = New System.Drawing.Point(4, 32)
        Me.KeyCardPathLabel.Size = New System.Drawing.Size(232, 16)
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
        'OldPasswordLabel
        '
        Me.OldPasswordLabel.Location = New System.Drawing.Point(4, 72)
        Me.OldPasswordLabel.Size = New System.Drawing.Size(232, 16)
        '
        'OldPasswordText
        '
        Me.OldPasswordText.Location = New System.Drawing.Point(4, 88)
        Me.OldPasswordText.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.OldPasswordText.Size = New System.Drawing.Size(232, 20)
        Me.OldPasswordText.Text = ""
        '
        'NewPasswordLabel
        '
        Me.NewPasswordLabel.Location = New System.Drawing.Point(4, 112)
        Me.NewPasswordLabel.Size = New System.Drawing.Size(232, 16)
        '
        'NewPasswordText
        '
        Me.NewPasswordText.Location = New System.Drawing.Point(4, 128)
        Me.NewPasswordText.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.NewPasswordText.Size = New System.Drawing.Size(232, 20)
        Me.NewPasswordText.Text = ""
        '
        'ConfirmPasswordLabel
        '
        Me.ConfirmPasswordLabel.Location = New System.Drawing.Point(4, 152)
        Me.ConfirmPasswordLabel.Size = New System.Drawing.Size(232, 16)
        '
        'ConfirmPasswordText
        '
        Me.ConfirmPasswordText.Location = New System.Drawing.Point(4, 168)
        Me.ConfirmPasswordText.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.ConfirmPasswordText.Size = New System.Drawing.Size(232, 20)
        Me.ConfirmPasswordText.Text = ""
        '
        'ChangePasswordDialog
        '
        Me.Controls.Add(Me.KeyCardPathLabel)
        Me.Controls.Add(Me.KeyCardPathText)
        Me.Controls.Add(Me.KeyCardPathButton)
        Me.Controls.Add(Me.OldPasswordLabel)
        Me.Controls.Add(Me.OldPasswordText)
        Me.Controls.Add(Me.NewPasswordLabel)
        Me.Controls.Add(Me.NewPasswordText)
        Me.Controls.Add(Me.ConfirmPasswordLabel)
        Me.Controls.Add(Me.ConfirmPasswordText)
        Me.Menu = Me.MainMenu

    End Sub

End Class
