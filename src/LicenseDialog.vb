''' <summary>
''' Shows the localized license text in a form driven by CommonDialog. ExecuteDialog hands control
''' to CommonDialog, which raises InitializeDialog, and that handler hides the system input panel.
''' </summary>
Public Class LicenseDialog
  Inherits Windows.Forms.Form

#Region " Initialization code "
  Public Sub New()
    MyBase.New()
    DialogResult = DialogResult.OK
    InitializeComponent()
    FormTracker.Track(Me)
    LocalizeForm()
  End Sub
#End Region

#Region " Localize "
  Protected Sub LocalizeForm()
    _CommonDialog.HeaderText = ResourceManager.GetString("LicenseDialog.HeaderText")
    LicenseText.Text = ResourceManager.GetString("LicenseDialog.License.Text")
  End Sub
#End Region

  Protected WithEvents _CommonDialog As New CommonDialog(Me)

#Region " Common Dialog "
  Public Function ExecuteDialog(ByVal owner As Windows.Forms.Form) As Boolean
    Return _CommonDialog.ExecuteDialog(owner)
  End Function

  Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
    ' Unlike AuthenticationDialog, no setting is consulted here, and the panel is hidden every
    ' time the dialog opens.
    SIP.Hide()
  End Sub
#End Region

End Class
