Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class CreateKeyCardDialog
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Release resources 
            FormTracker.Release(Me)
        End If

        MyBase.Dispose(disposing)
    End Sub

    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
    Protected WithEvents KeyCardFolderText As System.Windows.Forms.TextBox
    Protected WithEvents KeyCardFolderButton As System.Windows.Forms.Button
    Protected WithEvents PasswordText As System.Windows.Forms.TextBox
    Protected WithEvents PasswordLabel As System.Windows.Forms.Label
    Protected WithEvents KeyCardTitleText As System.Windows.Forms.TextBox
    Protected WithEvents KeyCardTitleLabel As System.Windows.Forms.Label
    Protected WithEvents KeyCardFileNameText As System.Windows.Forms.TextBox
    Protected WithEvents KeyCardFileNameLabel As System.Windows.Forms.Label
    Protected WithEvents KeyCardFolderLabel As System.Windows.Forms.Label
    Protected WithEvents ConfirmPasswordText As System.Windows.Forms.TextBox
    Friend WithEvents KeyCardAlgCombo As System.Windows.Forms.ComboBox
    Protected WithEvents KeyCardAlgLabel As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.KeyCardFolderText = New System.Windows.Forms.TextBox
        Me.KeyCardFolderButton = New System.Windows.Forms.Button
        Me.PasswordText = New System.Windows.Forms.TextBox
        Me.PasswordLabel = New System.Windows.Forms.Label
        Me.KeyCardTitleText = New System.Windows.Forms.TextBox
        Me.KeyCardTitleLabel = New System.Windows.Forms.Label
        Me.KeyCardFileNameText = New System.Windows.Forms.TextBox
        Me.KeyCardFileNameLabel = New System.Windows.Forms.Label
        Me.KeyCardFolderLabel = New System.Windows.Forms.Label
        Me.ConfirmPasswordText = New System.Windows.Forms.TextBox
        Me.KeyCardAlgCombo = New System.Windows.Forms.ComboBox
        Me.KeyCardAlgLabel = New System.Windows.Forms.Label
        '
        'MainMenu
        '
        '
        'KeyCardFolderText
        '
        Me.KeyCardFolderText.Location = New System.Drawing.Point(4, 48)
        Me.KeyCardFolderText.ReadOnly = True
        Me.KeyCardFolderText.Size = New System.Drawing.Size(156, 20)
        Me.KeyCardFolderText.Text = ""
        '
        'KeyCardFolderButton
        '
        Me.KeyCardFolderButton.Location = New System.Drawing.Point(164, 48)
        '
        'PasswordText
        '
        Me.PasswordText.Location = New System.Drawing.Point(4, 168)
        Me.PasswordText.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordText.Size = New System.Drawing.Size(112, 20)
        Me.PasswordText.Text = ""
        '
        'PasswordLabel
        '
        Me.PasswordLabel.Location = New System.Drawing.Point(4, 152)
        Me.PasswordLabel.Size = New System.Drawing.Size(232, 16)
        '
        'KeyCardTitleText
        '
        Me.KeyCardTitleText.Location = New System.Drawing.Point(4, 128)
        Me.KeyCardTitleText.Size = New System.Drawing.Size(136, 20)
        Me.KeyCardTitleText.Text = ""
        '
        'KeyCardTitleLabel
        '
        Me.KeyCardTitleLabel.Location = New System.Drawing.Point(4, 112)
        Me.KeyCardTitleLabel.Size = New System.Drawing.Size(136, 16)
        '
        'KeyCardFileNameText
        '
        Me.KeyCardFileNameText.Location = New System.Drawing.Point(4, 88)
        Me.KeyCardFileNameText.Size = New System.Drawing.Size(232, 20)
        Me.KeyCardFileNameText.Text = ""
        '
        'KeyCardFileNameLabel
        '
        Me.KeyCardFileNameLabel.Location = New System.Drawing.Point(4, 72)
        Me.KeyCardFileNameLabel.Size = New System.Drawing.Size(232, 16)
        '
        'KeyCardFolderLabel
        '
        Me.KeyCardFolderLabel.Location = New System.Drawing.Point(4, 32)
        Me.KeyCardFolderLabel.Size = New System.Drawing.Size(232, 16)
        '
        'ConfirmPasswordText
        '
        Me.ConfirmPasswordText.Location = New System.Drawing.Point(124, 168)
        Me.ConfirmPasswordText.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.ConfirmPasswordText.Size = New System.Drawing.Size(112, 20)
        Me.ConfirmPasswordText.Text = ""
        '
        'KeyCardAlgCombo
        '
        Me.KeyCardAlgCombo.Location = New System.Drawing.Point(148, 128)
        Me.KeyCardAlgCombo.Size = New System.Drawing.Size(88, 21)
        Me.KeyCardAlgCombo.Visible = False
        '
        'KeyCardAlgLabel
        '
        Me.KeyCardAlgLabel.Location = New System.Drawing.Point(148, 112)
        Me.KeyCardAlgLabel.Size = New System.Drawing.Size(88, 16)
        Me.KeyCardAlgLabel.Visible = False
        '
        'CreateKeyCardDialog
        '
        Me.Controls.Add(Me.KeyCardAlgLabel)
        Me.Controls.Add(Me.KeyCardAlgCombo)
        Me.Controls.Add(Me.ConfirmPasswordText)
        Me.Controls.Add(Me.KeyCardFolderText)
        Me.Controls.Add(Me.KeyCardFolderButton)
        Me.Controls.Add(Me.PasswordText)
        Me.Controls.Add(Me.PasswordLabel)
        Me.Controls.Add(Me.KeyCardTitleText)
        Me.Controls.Add(Me.KeyCardTitleLabel)
        Me.Controls.Add(Me.KeyCardFileNameText)
        Me.Controls.Add(Me.KeyCardFileNameLabel)
        Me.Controls.Add(Me.KeyCardFolderLabel)
        Me.Menu = Me.MainMenu
    End Sub


#End Region

End Class
