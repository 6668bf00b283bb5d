Partial Class DynamicFieldEditor
    Inherits System.Windows.Forms.Form

    Protected WithEvents _CommonDialog As CommonDialog
    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
    Protected WithEvents PageLabel As System.Windows.Forms.Label
    Protected WithEvents TypeLabel As System.Windows.Forms.Label
    Protected WithEvents CaptionText As System.Windows.Forms.TextBox
    Protected WithEvents CaptionLabel As System.Windows.Forms.Label
    Protected WithEvents PageCombo As System.Windows.Forms.ComboBox
    Protected WithEvents TypeCombo As System.Windows.Forms.ComboBox
    Protected WithEvents MultilineCheck As System.Windows.Forms.CheckBox
    Protected WithEvents ProtectedCheck As System.Windows.Forms.CheckBox

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Release the tracking.
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu()
        Me.PageLabel = New System.Windows.Forms.Label()
        Me.TypeLabel = New System.Windows.Forms.Label()
        Me.CaptionText = New System.Windows.Forms.TextBox()
        Me.CaptionLabel = New System.Windows.Forms.Label()
        Me.PageCombo = New System.Windows.Forms.ComboBox()
        Me.TypeCombo = New System.Windows.Forms.ComboBox()
        Me.MultilineCheck = New System.Windows.Forms.CheckBox()
        Me.ProtectedCheck = New System.Windows.Forms.CheckBox()
        '
        'PageLabel
        '
        Me.PageLabel.Location = New System.Drawing.Point(4, 32)
        Me.PageLabel.Size = New System.Drawing.Size(232, 16)
        '
        'TypeLabel
        '
        Me.TypeLabel.Location = New System.Drawing.Point(4, 72)
        Me.TypeLabel.Size = New System.Drawing.Size(232, 16)
        '
        'CaptionText
        '
        Me.CaptionText.Location = New System.Drawing.Point(4, 128)
        Me.CaptionText.Size = New System.Drawing.Size(232, 20)
        Me.CaptionText.Text = ""
        '
        'CaptionLabel
        '
        Me.CaptionLabel.Location = New System.Drawing.Point(4, 112)
        Me.CaptionLabel.Size = New System.Drawing.Size(232, 16)
        '
        'PageCombo
        '
        Me.PageCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PageCombo.Location = New System.Drawing.Point(4, 48)
        Me.PageCombo.Size = New System.Drawing.Size(232, 21)
        '
        'TypeCombo
        '
        Me.TypeCombo.Location = New System.Drawing.Point(4, 88)
        Me.TypeCombo.Size = New System.Drawing.Size(232, 21)
        '
        'MultilineCheck
        '
        Me.MultilineCheck.Location = New System.Drawing.Point(8, 160)
        Me.MultilineCheck.Size = New System.Drawing.Size(108, 16)
        '
        'ProtectedCheck
        '
        Me.ProtectedCheck.Location = New System.Drawing.Point(124, 160)
        Me.ProtectedCheck.Size = New System.Drawing.Size(108, 16)
        '
        'DynamicFieldEditor
        '
        Me.Controls.Add(Me.ProtectedCheck)
        Me.Controls.Add(Me.MultilineCheck)
        Me.Controls.Add(Me.TypeCombo)
        Me.Controls.Add(Me.PageCombo)
        Me.Controls.Add(Me.CaptionText)
        Me.Controls.Add(Me.CaptionLabel)
        Me.Controls.Add(Me.TypeLabel)
        Me.Controls.Add(Me.PageLabel)
        Me.Menu = Me.MainMenu

    End Sub

End Class
