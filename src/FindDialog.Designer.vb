Partial Public Class FindDialog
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
        Me.TitleLabel = New System.Windows.Forms.Label
        Me.FileNameLabel = New System.Windows.Forms.Label
        Me.FileNameText = New System.Windows.Forms.TextBox
        Me.ContentText = New System.Windows.Forms.TextBox
        Me.ContentLabel = New System.Windows.Forms.Label
        Me.IncludeSubfoldersCheck = New System.Windows.Forms.CheckBox
        '
        'TitleLabel
        '
        Me.TitleLabel.Location = New System.Drawing.Point(4, 32)
        Me.TitleLabel.Size = New System.Drawing.Size(232, 28)
        '
        'FileNameLabel
        '
        Me.FileNameLabel.Location = New System.Drawing.Point(4, 64)
        Me.FileNameLabel.Size = New System.Drawing.Size(232, 28)
        '
        'FileNameText
        '
        Me.FileNameText.Location = New System.Drawing.Point(4, 92)
        Me.FileNameText.Size = New System.Drawing.Size(232, 20)
        Me.FileNameText.Text = ""
        '
        'ContentText
        '
        Me.ContentText.Location = New System.Drawing.Point(4, 132)
        Me.ContentText.Size = New System.Drawing.Size(232, 20)
        Me.ContentText.Text = ""
        '
        'ContentLabel
        '
        Me.ContentLabel.Location = New System.Drawing.Point(4, 116)
        Me.ContentLabel.Size = New System.Drawing.Size(232, 16)
        '
        'IncludeSubfoldersCheck
        '
        Me.IncludeSubfoldersCheck.Checked = True
        Me.IncludeSubfoldersCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me.IncludeSubfoldersCheck.Location = New System.Drawing.Point(4, 160)
        Me.IncludeSubfoldersCheck.Size = New System.Drawing.Size(232, 16)
        '
        'FindDialog
        '
        Me.Controls.Add(Me.IncludeSubfoldersCheck)
        Me.Controls.Add(Me.ContentText)
        Me.Controls.Add(Me.ContentLabel)
        Me.Controls.Add(Me.FileNameText)
        Me.Controls.Add(Me.FileNameLabel)
        Me.Controls.Add(Me.TitleLabel)
        Me.Menu = Me.MainMenu

    End Sub
    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
    Protected WithEvents TitleLabel As System.Windows.Forms.Label
    Protected WithEvents FileNameLabel As System.Windows.Forms.Label
    Protected WithEvents FileNameText As System.Windows.Forms.TextBox
    Protected WithEvents ContentText As System.Windows.Forms.TextBox
    Protected WithEvents ContentLabel As System.Windows.Forms.Label
    Protected WithEvents IncludeSubfoldersCheck As System.Windows.Forms.CheckBox
#End Region

End Class
