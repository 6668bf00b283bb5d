' Collects a password for a chosen key card file and logs on through Authentication when the
' dialog is accepted. CommonDialog drives the sequence. On InitializeDialog the stored path is
' loaded and either the system input panel or the on-screen keypad is chosen. On AcceptingDialog
' the logon is tried, and acceptance is vetoed if it fails. On DialogAccepted the path and the
' input-panel choice are saved back to settings. The keypad and the input panel are shown one at a
' time, and UpdateLayout stretches the keypad over the client area inside fixed margins.
Imports System.IO
Imports Microsoft.WindowsCE.Forms

Public Class AuthenticationDialog
  Inherits Windows.Forms.Form

#Region " Initialization code "
  Public Sub New()
    MyBase.New()
    DialogResult = DialogResult.OK
    InitializeComponent()
    ' UpdateLayout returns early while _KeyPad is Nothing, so any resize raised during
    ' InitializeComponent is ignored until the keypad exists here.
    CreateKeyPad()
    FormTracker.Track(Me)
    LocalizeForm()
  End Sub
#End Region

#Region " Localize "
  Protected Sub LocalizeForm()
    _CommonDialog.HeaderText = ResourceManager.GetString("AuthenticationDialog.HeaderText")
    KeyCardButton.Text = ResourceManager.GetString("UI.0020")
  End Sub
#End Region

#Region " Keypad "
  Protected Sub CreateKeyPad()
    ' Sixteen buttons fill the 4 by 4 grid. _KeyPad_ButtonClick matches on the Value strings, not
    ' the icons, so a renamed Value needs a matching Case.
    _KeyPad = New KeyPad
    _KeyPad.Columns = 4
    _KeyPad.Rows = 4
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad1.ico"), "1"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad2.ico"), "2"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad3.ico"), "3"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPadOk.ico"), "Ok"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad4.ico"), "4"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad5.ico"), "5"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad6.ico"), "6"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPadBack.ico"), "Back"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad7.ico"), "7"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad8.ico"), "8"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad9.ico"), "9"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPadClear.ico"), "Clear"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPadAsterisk.ico"), "*"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad0.ico"), "0"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPad#.ico"), "#"))
    _KeyPad.Buttons.Add(New KeyPad.KeyPadButton(ResourceManager.GetIcon("KeyPadCancel.ico"), "Cancel"))
    Me.Controls.Add(_KeyPad)
  End Sub
#End Region

#Region " Common Dialog "
  Protected WithEvents _CommonDialog As New CommonDialog(Me)

  Public Function ExecuteDialog(ByVal owner As Windows.Forms.Form) As Boolean
    Return _CommonDialog.ExecuteDialog(owner)
  End Function

  Protected Sub _CommonDialog_InitializeDialog() _
    Handles _CommonDialog.InitializeDialog
    ' The stored setting decides which input is used, and the keypad is made visible only when the
    ' panel is not requested, so the two are not shown together.
    If (Settings.CurrentSettings.ShowSipOnAuthentication) Then
      Global.Jalmetra.CryptoCard.SIP.Show()
    Else
      Global.Jalmetra.CryptoCard.SIP.Hide()
    End If

    _KeyPad.Visible = Not Settings.CurrentSettings.ShowSipOnAuthentication
    _CurrentKeyCardPath = Settings.CurrentSettings.KeyCardPath
    ' Only the file name without its extension is displayed. The full path stays in
    ' _CurrentKeyCardPath for the logon.
    KeyCardText.Text = System.IO.Path.GetFileNameWithoutExtension(_CurrentKeyCardPath)
    UpdateLayout()
    PasswordText.Focus()
  End Sub

  Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) _
    Handles _CommonDialog.AcceptingDialog
    Try
      ' Setting e.Accept to False keeps the dialog open for another try. A CryptoException gets
      ' its own message and any other failure gets the generic one. A failed attempt leaves the
      ' earlier logon in place.
      Authentication.LogOn(_CurrentKeyCardPath, PasswordText.Text)
    Catch ex As CryptoException
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0007"))
      e.Accept = False
    Catch ex As Exception
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0008"))
      e.Accept = False
    End Try
  End Sub

  Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
    ' This runs only after a successful acceptance, so a key card picked and then cancelled is not
    ' saved. The input-panel preference comes from its state at that moment, so toggling it during
    ' the dialog carries over.
    Settings.CurrentSettings.KeyCardPath = _CurrentKeyCardPath
    Settings.CurrentSettings.ShowSipOnAuthentication = SIP.Enabled
  End Sub
#End Region

  Protected WithEvents _KeyPad As KeyPad

  Protected Const KEYPAD_LEFT_PADDING As Integer = 4
  ''' <summary>
  ''' UpdateLayout places the keypad inside these margins. For example, a 240 by 268 client area
  ''' gives a keypad at (4, 80) measuring 232 by 184.
  ''' </summary>
  Protected Const KEYPAD_TOP_PADDING As Integer = 80
  Protected Const KEYPAD_RIGHT_PADDING As Integer = 4
  Protected Const KEYPAD_BOTTOM_PADDING As Integer = 4

  Protected Sub KeyCardButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KeyCardButton.Click
    Dim openFileDialog As OpenFileDialog
    openFileDialog = New OpenFileDialog
    openFileDialog.Title = ResourceManager.GetString("UI.0004")
    openFileDialog.Filter = ResourceManager.GetString("Constant.0005", New String() {Application.KEY_CARD_EXTENSION})
    openFileDialog.FileIcon = ResourceManager.GetIcon("KeyCard.ico")
    ' On cancel, the previously chosen path and its displayed name are kept.
    If Not openFileDialog.ExecuteDialog(Me) Then
      openFileDialog.Dispose()
      Return
    End If
    openFileDialog.Dispose()
    _CurrentKeyCardPath = openFileDialog.FileName
    KeyCardText.Text = System.IO.Path.GetFileNameWithoutExtension(_CurrentKeyCardPath)
  End Sub

  Protected Sub _KeyPad_ButtonClick(ByVal sender As Object, ByVal e As KeyPad.ButtonClickEventArgs) Handles _KeyPad.ButtonClick
    ' Digits, * and # are inserted into PasswordText through TextBoxSupport. Ok and Cancel only
    ' set DialogResult. Any other Value is ignored.
    Select Case e.Button.Value
      Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "*", "#"
        TextBoxSupport.TextBoxInsert(PasswordText, e.Button.Value)
      Case "Ok"
        DialogResult = DialogResult.OK
      Case "Back"
        TextBoxSupport.TextBoxBackSpace(PasswordText)
      Case "Clear"
        PasswordText.Text = ""
      Case "Cancel"
        DialogResult = DialogResult.Cancel
    End Select
  End Sub

  Protected Sub SIP_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SIP.EnabledChanged
    ' Turning the input panel on hides the keypad, and turning it off shows it again.
    _KeyPad.Visible = Not SIP.Enabled
    UpdateLayout()
  End Sub
  Protected Overloads Overrides Sub OnResize(ByVal e As EventArgs)
    MyBase.OnResize(e)
    UpdateLayout()
  End Sub
  Protected Sub UpdateLayout()
    If _KeyPad Is Nothing Then
      Return
    End If
    _KeyPad.Location = New Point(KEYPAD_LEFT_PADDING, KEYPAD_TOP_PADDING)
    _KeyPad.Size = New Size(ClientSize.Width - KEYPAD_LEFT_PADDING - KEYPAD_RIGHT_PADDING, ClientSize.Height - KEYPAD_TOP_PADDING - KEYPAD_BOTTOM_PADDING)
  End Sub

  Protected _CurrentKeyCardPath As String
End Class
