Option Explicit On
Option Strict Off 

Partial Class WelcomeDialog

#Region "Form & Control Definitions"

    Protected WithEvents MainMenu As MainMenu

    Protected WithEvents Description1Label As Windows.Forms.Label
    Protected WithEvents Description2Label As Windows.Forms.Label

#Region "Windows Form Designer generated code"

<System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.Description1Label = New System.Windows.Forms.Label
        Me.Description2Label = New System.Windows.Forms.Label
        '
        'Description1Label
        '
        Me.Description1Label.Location = New System.Drawing.Point(4, 32)
        Me.Description1Label.Size = New System.Drawing.Size(232, 28)
        '
        'Description2Label
        '
        Me.Description2Label.Location = New System.Drawing.Point(4, 68)
        Me.Description2Label.Size = New System.Drawing.Size(232, 28)
        '
        'WelcomeDialog
        '
        Me.Controls.Add(Me.Description2Label)
        Me.Controls.Add(Me.Description1Label)
        Me.Menu = Me.MainMenu

    End Sub

#End Region

#End Region

End Class
