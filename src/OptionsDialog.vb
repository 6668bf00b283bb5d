''' <summary>
''' Shows the program's options as a form, loading the current settings into its controls when its
''' CommonDialog helper raises InitializeDialog and writing them back when it raises DialogAccepted.
''' Callers run the form through ExecuteDialog, which passes the owner form to that helper and
''' returns its Boolean result. OptionsChanged is raised only on acceptance, after every setting has
''' been stored. The log-off timeout is kept as a number where zero means off, and the checkbox
''' handler keeps the text box in step with that rule.
''' </summary>
Public Class OptionsDialog

  Public Event OptionsChanged()

  Public Sub New()
    MyBase.New()

    DialogResult = DialogResult.OK

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    FormTracker.Track(Me)

    ' Must come after InitializeComponent, because it sets captions on controls that the designer
    ' code creates.
    LocalizeForm()
  End Sub

  ''' <summary>
  ''' Each caption is looked up under a key made of "OptionsDialog.", the control's name and
  ''' ".Text".
  ''' </summary>
  Protected Sub LocalizeForm()
    _CommonDialog.HeaderText = ResourceManager.GetString("OptionsDialog.HeaderText")
    AppearancePage.Text = ResourceManager.GetString("OptionsDialog.AppearancePage.Text")
    SecurityPage.Text = ResourceManager.GetString("OptionsDialog.SecurityPage.Text")
    ShowTreeLinesCheck.Text = ResourceManager.GetString("OptionsDialog.ShowTreeLinesCheck.Text")
    CardLabelLocationLabel.Text = ResourceManager.GetString("OptionsDialog.CardLabelLocationLabel.Text")
    LabelLocationDefaultRadioButton.Text = ResourceManager.GetString("OptionsDialog.LabelLocationDefaultRadioButton.Text")
    LabelLocationBesideRadioButton.Text = ResourceManager.GetString("OptionsDialog.LabelLocationBesideRadioButton.Text")
    LabelLocationAboveRadioButton.Text = ResourceManager.GetString("OptionsDialog.LabelLocationAboveRadioButton.Text")
    ShowAuthenticationCheck.Text = ResourceManager.GetString("OptionsDialog.ShowAuthenticationCheck.Text")
    LogOffOnPowerCheck.Text = ResourceManager.GetString("OptionsDialog.LogOffOnPowerCheck.Text")
    LogOffOnPowerSupportLabel.Text = ResourceManager.GetString("OptionsDialog.LogOffOnPowerSupportLabel.Text")
    LogOffTimeOutCheck.Text = ResourceManager.GetString("OptionsDialog.LogOffTimeOutCheck.Text")
    LogOffTimeLabel.Text = ResourceManager.GetString("OptionsDialog.LogOffTimeLabel.Text")
    LogOffTimeOutWarningLabel.Text = ResourceManager.GetString("OptionsDialog.LogOffTimeOutWarningLabel.Text")
    LogOffOnSwitchCheck.Text = ResourceManager.GetString("OptionsDialog.LogOffOnSwitchCheck.Text")
  End Sub

  Public Function ExecuteDialog(ByVal owner As Form) As Boolean
    Return _CommonDialog.ExecuteDialog(owner)
  End Function

  ''' <summary>
  ''' Created with this form as its argument; WithEvents lets the Handles clauses below attach to
  ''' its InitializeDialog and DialogAccepted events.
  ''' </summary>
  Protected WithEvents _CommonDialog As CommonDialog = New CommonDialog(Me)

  Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
    SIP.Hide()

    ' Where power detection is unsupported the box is disabled, but its ticked state is still
    ' loaded from settings below.
    LogOffOnPowerCheck.Enabled = Application.SupportPowerOnDetection

    ShowTreeLinesCheck.Checked = Settings.CurrentSettings.ShowTreeLines
    ' A stored value matching none of the three cases leaves every radio button unticked.
    Select Case Settings.CurrentSettings.LabelLocation
      Case Settings.LabelLocationEnum.Default
        LabelLocationDefaultRadioButton.Checked = True
      Case Settings.LabelLocationEnum.Beside
        LabelLocationBesideRadioButton.Checked = True
      Case Settings.LabelLocationEnum.Above
        LabelLocationAboveRadioButton.Checked = True
    End Select
    ShowAuthenticationCheck.Checked = Settings.CurrentSettings.ShowAuthentication

    LogOffOnPowerCheck.Checked = Settings.CurrentSettings.LogOffOnPower
    ' For a timeout of 15 the box is ticked and the text shows "15" and is enabled; for 0 the box
    ' is unticked and the text shows "0" and is disabled.
    LogOffTimeOutCheck.Checked = Settings.CurrentSettings.LogOffTimeOut <> 0
    LogOffTimeOutText.Text = Application.ConvertToString(Settings.CurrentSettings.LogOffTimeOut)
    LogOffTimeOutText.Enabled = Settings.CurrentSettings.LogOffTimeOut <> 0
    LogOffOnSwitchCheck.Checked = Settings.CurrentSettings.LogOffOnSwitch
  End Sub

  Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
    Settings.CurrentSettings.ShowTreeLines = ShowTreeLinesCheck.Checked
    ' If no radio button is ticked, LabelLocation keeps its previous value.
    If LabelLocationDefaultRadioButton.Checked Then
      Settings.CurrentSettings.LabelLocation = Settings.LabelLocationEnum.Default
    End If
    If LabelLocationBesideRadioButton.Checked Then
      Settings.CurrentSettings.LabelLocation = Settings.LabelLocationEnum.Beside
    End If
    If LabelLocationAboveRadioButton.Checked Then
      Settings.CurrentSettings.LabelLocation = Settings.LabelLocationEnum.Above
    End If
    Settings.CurrentSettings.ShowAuthentication = ShowAuthenticationCheck.Checked

    Settings.CurrentSettings.LogOffOnPower = LogOffOnPowerCheck.Checked
    ' The timeout comes from the text alone; unticking the checkbox already set the text to "0",
    ' so a disabled timeout is stored as 0.
    Settings.CurrentSettings.LogOffTimeOut = Application.ParseInt32(LogOffTimeOutText.Text)
    Settings.CurrentSettings.LogOffOnSwitch = LogOffOnSwitchCheck.Checked

    RaiseEvent OptionsChanged()
  End Sub

  Protected Sub LogOffTimeOutCheck_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogOffTimeOutCheck.CheckStateChanged
    LogOffTimeOutText.Enabled = LogOffTimeOutCheck.Checked
    ' Ticking the box again leaves "0" in place until the user types a new value.
    If Not LogOffTimeOutCheck.Checked Then LogOffTimeOutText.Text = "0"
  End Sub

End Class
