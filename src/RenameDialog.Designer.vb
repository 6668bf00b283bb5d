Partial Public Class RenameDialog
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            FormTracker.Release(Me)

        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
#If Not Compact Then
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
#Else
    Private Sub InitializeComponent()
#End If
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.NameText = New System.Windows.Forms.TextBox
        Me.NameLabel = New System.Windows.Forms.Label
        '
        'NameText
        '
        Me.NameText.Location = New System.Drawing.Point(4, 48)
        Me.NameText.Size = New System.Drawing.Size(232, 20)
        Me.NameText.Text = ""
        '
        'NameLabel
        '
        Me.NameLabel.Location = New System.Drawing.Point(4, 32)
        Me.NameLabel.Size = New System.Drawing.Size(232, 16)
        '
        'RenameDialog
        '
        Me.Controls.Add(Me.NameLabel)
        Me.Controls.Add(Me.NameText)
        Me.Menu = Me.MainMenu

    End Sub
    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
    Protected WithEvents NameLabel As System.Windows.Forms.Label
    Protected WithEvents NameText As System.Windows.Forms.TextBox
#End Region

End Class
