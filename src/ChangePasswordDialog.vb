''' <summary>
''' Tools ▸ Change password: opens the key card with its current password and saves it again
''' under the new one. The key itself stays, so every card still opens with the key card.
''' </summary>
Public Class ChangePasswordDialog

    Public Sub New()
        MyBase.New()

        ' Preset to OK so the form reports OK unless something later sets another result.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        FormTracker.Track(Me)

        ' Runs after InitializeComponent because it writes to the designer's controls;
        ' _CommonDialog already exists by then, as field initializers run right after MyBase.New.
        LocalizeForm()

    End Sub

#Region " Localization Methods "

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("ChangePasswordDialog.HeaderText")
        Me.KeyCardPathLabel.Text = ResourceManager.GetString("ChangePasswordDialog.KeyCardPathLabel.Text")
        Me.KeyCardPathButton.Text = ResourceManager.GetString("UI.0020")
        Me.OldPasswordLabel.Text = ResourceManager.GetString("ChangePasswordDialog.OldPasswordLabel.Text")
        Me.NewPasswordLabel.Text = ResourceManager.GetString("ChangePasswordDialog.NewPasswordLabel.Text")
        Me.ConfirmPasswordLabel.Text = ResourceManager.GetString("ChangePasswordDialog.ConfirmPasswordLabel.Text")
    End Sub

#End Region

#Region " CommonDialog-Implementation "

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this instance's InitializeDialog and
    ''' AcceptingDialog events.
    ''' </summary>
    Protected WithEvents _CommonDialog As New CommonDialog(Me)

    Public Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean

        ' The result comes from CommonDialog, and the handlers below run through its events.
        Return _CommonDialog.ExecuteDialog(owner)

    End Function

    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog

        SIP.Show()
        ' On first run KeyCardPath is the empty string, so the path box starts blank and the user
        ' must pick a file.
        Me.KeyCardPathText.Text = Settings.CurrentSettings.KeyCardPath
        Me.OldPasswordText.Focus()

    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which keeps the dialog open.
    ''' </summary>
    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog

        ' Only the empty string is refused here; the old password is checked by opening the key
        ' card below.
        If Me.NewPasswordText.Text = "" Then

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0002"))
            e.Accept = False
            Return

        End If

        If Me.NewPasswordText.Text <> Me.ConfirmPasswordText.Text Then

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0003"))
            e.Accept = False
            Return

        End If

        Dim cardKey As KeyCard

        Try

            ' A CryptoException gets Message.0007 and any other failure gets Message.0008; the
            ' CryptoException catch must stay first, or the general one would take it.
            cardKey = KeyCard.Open(Me.KeyCardPathText.Text, Me.OldPasswordText.Text)

        Catch ex As CryptoException

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0007"))
            e.Accept = False
            Return

        Catch ex As Exception

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0008"))
            e.Accept = False
            Return

        End Try

        Try

            ' Reached only after the old password opened the card; if saving fails, the dialog
            ' stays open and neither the settings nor the log-on change.
            cardKey.Save(Me.NewPasswordText.Text, True)

        Catch ex As Exception

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0009"))
            e.Accept = False
            Return

        End Try

        ' The card's own Path is stored, not the text box, and only after the save succeeded.
        Settings.CurrentSettings.KeyCardPath = cardKey.Path

        Authentication.LogOn(cardKey)

        Application.ShowInformationMessage(ResourceManager.GetString("Message.0013"))

    End Sub

    Protected Sub KeyCardPathButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles KeyCardPathButton.Click

        Dim fileDialog As New OpenFileDialog

        fileDialog.Title = ResourceManager.GetString("UI.0004")
        fileDialog.FileIcon = ResourceManager.GetIcon("KeyCard.ico")
        fileDialog.Filter = ResourceManager.GetString("Constant.0005", Application.KEY_CARD_EXTENSION)

        ' On cancel the path box keeps its text.
        If Not fileDialog.ExecuteDialog(Me) Then

            fileDialog.Dispose()
            Return

        Else

            fileDialog.Dispose()

        End If

        Me.KeyCardPathText.Text = fileDialog.FileName

    End Sub

#End Region

End Class
