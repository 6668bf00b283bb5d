''' <summary>
''' Shows the application's about screen: the constructor builds the designer layout, registers the
''' form with FormTracker and fills the captions from localized resources. Callers open it through
''' ExecuteDialog, which hands off to the CommonDialog wrapped around this form. When that wrapper
''' raises InitializeDialog, SIP is hidden, and the buttons either open a modal license dialog or
''' pass resource strings to Shell.Execute.
''' </summary>
Public Class AboutDialog

#Region " UI Controls "
    Protected WithEvents _CommonDialog As CommonDialog = New CommonDialog(Me)
#End Region

    Public Sub New()
        MyBase.New()
        Me.DialogResult = DialogResult.OK

        '
        ' Required for Windows Form Designer support
        '
        InitializeComponent()

        ' Tracking and localizing come after InitializeComponent because LocalizeForm writes to
        ' controls that the designer creates.
        FormTracker.Track(Me)
        LocalizeForm()
    End Sub

#Region " UI Initialization "

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("AboutDialog.HeaderText")
        DescriptionLabel.Text = Application.Description
        LicenseButton.Text = ResourceManager.GetString("AboutDialog.LicenseButton.Text")
        ContactLabel.Text = ResourceManager.GetString("AboutDialog.ContactLabel.Text")
        HomePageButton.Text = ResourceManager.GetString("AboutDialog.HomePageButton.Text")
        MailText.Text = ResourceManager.GetString("AboutDialog.MailText.Text")
        PayPalButton.Text = ResourceManager.GetString("AboutDialog.PayPalButton.Text")
    End Sub

    Public Function ExecuteDialog(ByVal owner As Form) As Boolean
        Return _CommonDialog.ExecuteDialog(owner)
    End Function

#End Region

#Region " UI Event Callbacks "
    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Hide()
    End Sub

    Protected Sub LicenseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LicenseButton.Click
        Dim licenseDialog As LicenseDialog = New LicenseDialog
        licenseDialog.ShowDialog()
        ' Disposed as soon as the modal call returns, since ShowDialog does not dispose the form
        ' itself.
        licenseDialog.Dispose()
    End Sub

    Protected Sub HomePageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HomePageButton.Click
        ' The home page button's own caption string is the value passed to Shell.Execute.
        Shell.Execute(ResourceManager.GetString("AboutDialog.HomePageButton.Text"))
    End Sub

    Protected Sub PayPalButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PayPalButton.Click
        Shell.Execute(ResourceManager.GetString("AboutDialog.PayPalButton.URL"))
    End Sub
#End Region

End Class
