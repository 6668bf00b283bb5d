Option Explicit On 
Option Strict On

Partial Class WelcomeKeyCardDialog

#Region "Form & Control Definitions"

    Protected WithEvents MainMenu As MainMenu
    Protected WithEvents DescriptionText As TextBox
    Protected WithEvents NewKeyCardRadioButton As RadioButton
    Protected WithEvents UpgradeKeyCardRadioButton As RadioButton

#Region "Windows Form Designer generated code"

<System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.DescriptionText = New System.Windows.Forms.TextBox
        Me.NewKeyCardRadioButton = New System.Windows.Forms.RadioButton
        Me.UpgradeKeyCardRadioButton = New System.Windows.Forms.RadioButton
        '
        'DescriptionText
        '
        Me.DescriptionText.Location = New System.Drawing.Point(4, 32)
        Me.DescriptionText.Multiline = True
        Me.DescriptionText.ReadOnly = True
        Me.DescriptionText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DescriptionText.Size = New System.Drawing.Size(232, 188)
        Me.DescriptionText.Text = ""
        '
        'NewKeyCardRadioButton
        '
        Me.NewKeyCardRadioButton.Checked = True
        Me.NewKeyCardRadioButton.Location = New System.Drawing.Point(4, 228)
        Me.NewKeyCardRadioButton.Size = New System.Drawing.Size(232, 16)
        '
        'UpgradeKeyCardRadioButton
        '
        Me.UpgradeKeyCardRadioButton.Location = New System.Drawing.Point(4, 248)
        Me.UpgradeKeyCardRadioButton.Size = New System.Drawing.Size(232, 16)
        '
        'WelcomeKeyCardDialog
        '
        Me.Controls.Add(Me.UpgradeKeyCardRadioButton)
        Me.Controls.Add(Me.NewKeyCardRadioButton)
        Me.Controls.Add(Me.DescriptionText)
        Me.Menu = Me.MainMenu

    End Sub

#End Region

#End Region

End Class
