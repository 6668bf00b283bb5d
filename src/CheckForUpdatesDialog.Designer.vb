Partial Public Class CheckForUpdatesDialog

  Protected WithEvents MainMenu As MainMenu
  Protected WithEvents VersionCheckingLabel As Label
  Protected WithEvents VersionLabel As Label
  Protected WithEvents NewsLabel As Label
  Protected WithEvents NewsText As TextBox

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      FormTracker.Release(Me)
    End If
    MyBase.Dispose(disposing)
  End Sub

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.MainMenu = New MainMenu()
    Me.VersionCheckingLabel = New Label()
    Me.VersionLabel = New Label()
    Me.NewsLabel = New Label()
    Me.NewsText = New TextBox()
    '
    'VersionCheckingLabel
    '
    Me.VersionCheckingLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
    Me.VersionCheckingLabel.Location = New System.Drawing.Point(4, 32)
    Me.VersionCheckingLabel.Size = New System.Drawing.Size(232, 16)
    '
    'VersionLabel
    '
    Me.VersionLabel.Location = New System.Drawing.Point(4, 48)
    Me.VersionLabel.Size = New System.Drawing.Size(232, 16)
    '
    'NewsLabel
    '
    Me.NewsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
    Me.NewsLabel.Location = New System.Drawing.Point(4, 68)
    Me.NewsLabel.Size = New System.Drawing.Size(232, 16)
    '
    'NewsText
    '
    Me.NewsText.Location = New System.Drawing.Point(8, 88)
    Me.NewsText.Multiline = True
    Me.NewsText.ReadOnly = True
    Me.NewsText.ScrollBars = ScrollBars.Vertical
    Me.NewsText.Size = New System.Drawing.Size(224, 172)
    Me.NewsText.Text = ""
    '
    'CheckForUpdatesDialog
    '
    Me.Controls.Add(Me.NewsText)
    Me.Controls.Add(Me.NewsLabel)
    Me.Controls.Add(Me.VersionLabel)
    Me.Controls.Add(Me.VersionCheckingLabel)
    Me.Menu = Me.MainMenu

  End Sub

End Class
