Partial Class CreateFolderDialog
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu

    Protected WithEvents NameLabel As System.Windows.Forms.Label
    Protected WithEvents NameText As System.Windows.Forms.TextBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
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
        'CreateFolderDialog
        '
        Me.Controls.Add(Me.NameLabel)
        Me.Controls.Add(Me.NameText)
        Me.Menu = Me.MainMenu

    End Sub

End Class
