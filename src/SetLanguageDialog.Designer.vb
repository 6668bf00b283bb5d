Partial Class SetLanguageDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu

    Protected WithEvents LanguageLabel As System.Windows.Forms.Label
    Protected WithEvents LanguageCombo As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu()
        Me.LanguageLabel = New System.Windows.Forms.Label()
        Me.LanguageCombo = New System.Windows.Forms.ComboBox()
        '
        'LanguageLabel
        '
        Me.LanguageLabel.Location = New System.Drawing.Point(4, 32)
        Me.LanguageLabel.Size = New System.Drawing.Size(232, 16)
        '
        'LanguageCombo
        '
        Me.LanguageCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LanguageCombo.Location = New System.Drawing.Point(4, 48)
        Me.LanguageCombo.Size = New System.Drawing.Size(232, 21)
        '
        'SetLanguageDialog
        '
        Me.Controls.Add(Me.LanguageLabel)
        Me.Controls.Add(Me.LanguageCombo)
        Me.Menu = Me.MainMenu

    End Sub

End Class
