Partial Class OptionsDialog
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      FormTracker.Release(Me)
    End If
    MyBase.Dispose(disposing)
  End Sub

  Protected WithEvents LogOffOnPowerSupportLabel As System.Windows.Forms.Label
  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.MainMenu = New System.Windows.Forms.MainMenu()
    Me.LabelLocationAboveRadioButton = New System.Windows.Forms.RadioButton()
    Me.LabelLocationBesideRadioButton = New System.Windows.Forms.RadioButton()
    Me.ShowTreeLinesCheck = New System.Windows.Forms.CheckBox()
    Me.LabelLocationDefaultRadioButton = New System.Windows.Forms.RadioButton()
    Me.CardLabelLocationLabel = New System.Windows.Forms.Label()
    Me.ShowAuthenticationCheck = New System.Windows.Forms.CheckBox()
    Me.Panel = New System.Windows.Forms.Panel()
    Me.TabControl = New System.Windows.Forms.TabControl()
    Me.AppearancePage = New System.Windows.Forms.TabPage()
    Me.SecurityPage = New System.Windows.Forms.TabPage()
    Me.LogOffOnPowerSupportLabel = New System.Windows.Forms.Label()
    Me.LogOffTimeOutWarningLabel = New System.Windows.Forms.Label()
    Me.LogOffTimeLabel = New System.Windows.Forms.Label()
    Me.LogOffTimeOutText = New System.Windows.Forms.TextBox()
    Me.LogOffTimeOutCheck = New System.Windows.Forms.CheckBox()
    Me.LogOffOnSwitchCheck = New System.Windows.Forms.CheckBox()
    Me.LogOffOnPowerCheck = New System.Windows.Forms.CheckBox()
    Me.LabelLocationAboveRadioButton.Location = New System.Drawing.Point(16, 80)
    Me.LabelLocationAboveRadioButton.Size = New System.Drawing.Size(212, 16)
    Me.LabelLocationBesideRadioButton.Location = New System.Drawing.Point(16, 64)
    Me.LabelLocationBesideRadioButton.Size = New System.Drawing.Size(212, 16)
    Me.ShowTreeLinesCheck.Location = New System.Drawing.Point(8, 4)
    Me.ShowTreeLinesCheck.Size = New System.Drawing.Size(216, 16)
    Me.LabelLocationDefaultRadioButton.Location = New System.Drawing.Point(16, 48)
    Me.LabelLocationDefaultRadioButton.Size = New System.Drawing.Size(212, 16)
    Me.CardLabelLocationLabel.Location = New System.Drawing.Point(8, 28)
    Me.CardLabelLocationLabel.Size = New System.Drawing.Size(216, 16)
    Me.ShowAuthenticationCheck.Location = New System.Drawing.Point(8, 4)
    Me.ShowAuthenticationCheck.Size = New System.Drawing.Size(216, 28)
    Me.Panel.Controls.Add(Me.TabControl)
    Me.Panel.Location = New System.Drawing.Point(0, 28)
    Me.Panel.Size = New System.Drawing.Size(240, 244)
    Me.TabControl.Controls.Add(Me.AppearancePage)
    Me.TabControl.Controls.Add(Me.SecurityPage)
    Me.TabControl.SelectedIndex = 0
    Me.TabControl.Size = New System.Drawing.Size(240, 240)
    Me.AppearancePage.Controls.Add(Me.ShowTreeLinesCheck)
    Me.AppearancePage.Controls.Add(Me.CardLabelLocationLabel)
    Me.AppearancePage.Controls.Add(Me.LabelLocationAboveRadioButton)
    Me.AppearancePage.Controls.Add(Me.LabelLocationBesideRadioButton)
    Me.AppearancePage.Controls.Add(Me.LabelLocationDefaultRadioButton)
    Me.AppearancePage.Location = New System.Drawing.Point(4, 4)
    Me.AppearancePage.Size = New System.Drawing.Size(232, 214)
    Me.SecurityPage.Controls.Add(Me.LogOffOnPowerSupportLabel)
    Me.SecurityPage.Controls.Add(Me.LogOffTimeOutWarningLabel)
    Me.SecurityPage.Controls.Add(Me.LogOffTimeLabel)
    Me.SecurityPage.Controls.Add(Me.LogOffTimeOutText)
    Me.SecurityPage.Controls.Add(Me.LogOffTimeOutCheck)
    Me.SecurityPage.Controls.Add(Me.LogOffOnSwitchCheck)
    Me.SecurityPage.Controls.Add(Me.LogOffOnPowerCheck)
    Me.SecurityPage.Controls.Add(Me.ShowAuthenticationCheck)
    Me.SecurityPage.Location = New System.Drawing.Point(4, 4)
    Me.SecurityPage.Size = New System.Drawing.Size(232, 214)
    Me.LogOffOnPowerSupportLabel.Location = New System.Drawing.Point(16, 68)
    Me.LogOffOnPowerSupportLabel.Size = New System.Drawing.Size(208, 16)
    Me.LogOffTimeOutWarningLabel.Location = New System.Drawing.Point(24, 144)
    Me.LogOffTimeOutWarningLabel.Size = New System.Drawing.Size(196, 28)
    Me.LogOffTimeLabel.Location = New System.Drawing.Point(80, 124)
    Me.LogOffTimeLabel.Size = New System.Drawing.Size(92, 16)
    Me.LogOffTimeOutText.Location = New System.Drawing.Point(28, 120)
    Me.LogOffTimeOutText.MaxLength = 4
    Me.LogOffTimeOutText.Size = New System.Drawing.Size(44, 20)
    Me.LogOffTimeOutText.Text = ""
    Me.LogOffTimeOutCheck.Location = New System.Drawing.Point(8, 88)
    Me.LogOffTimeOutCheck.Size = New System.Drawing.Size(216, 28)
    Me.LogOffOnSwitchCheck.Location = New System.Drawing.Point(8, 184)
    Me.LogOffOnSwitchCheck.Size = New System.Drawing.Size(216, 28)
    Me.LogOffOnSwitchCheck.Visible = False
    Me.LogOffOnPowerCheck.Location = New System.Drawing.Point(8, 36)
    Me.LogOffOnPowerCheck.Size = New System.Drawing.Size(216, 28)
    Me.Controls.Add(Me.Panel)
    Me.Menu = Me.MainMenu
  End Sub

  Protected WithEvents LabelLocationAboveRadioButton As System.Windows.Forms.RadioButton
  Protected WithEvents LabelLocationBesideRadioButton As System.Windows.Forms.RadioButton
  Protected WithEvents ShowTreeLinesCheck As System.Windows.Forms.CheckBox
  Protected WithEvents LabelLocationDefaultRadioButton As System.Windows.Forms.RadioButton
  Protected WithEvents ShowAuthenticationCheck As System.Windows.Forms.CheckBox

  Protected WithEvents AppearancePage As System.Windows.Forms.TabPage
  Protected WithEvents SecurityPage As System.Windows.Forms.TabPage
  Protected WithEvents Panel As System.Windows.Forms.Panel
  Protected WithEvents TabControl As System.Windows.Forms.TabControl

  Protected WithEvents LogOffTimeOutCheck As System.Windows.Forms.CheckBox
  Protected WithEvents LogOffTimeOutText As System.Windows.Forms.TextBox
  Protected WithEvents LogOffTimeLabel As System.Windows.Forms.Label
  Protected WithEvents LogOffTimeOutWarningLabel As System.Windows.Forms.Label
  Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
  Protected WithEvents LogOffOnSwitchCheck As System.Windows.Forms.CheckBox
  Protected WithEvents CardLabelLocationLabel As System.Windows.Forms.Label
  Protected WithEvents LogOffOnPowerCheck As System.Windows.Forms.CheckBox

End Class
