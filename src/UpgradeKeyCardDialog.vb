''' <summary>
''' Upgrades a version 1 key card file in place. The user picks the file and enters its password and
''' a title. On accept, the card is opened as version 1, given a new random Id and the title, and
''' saved back to the same path with the same password, which writes a version 2 header. The form
''' hands showing and accepting to a CommonDialog, and the AcceptingDialog handler sets e.Accept to
''' False and returns at each failing step so the dialog stays open. After a successful save, the
''' path is stored in the current settings and the card is used to log on.
''' </summary>
Public Class UpgradeKeyCardDialog

    Public Sub New()
        MyBase.New()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        FormTracker.Track(Me)

        LocalizeForm()

    End Sub

#Region " Localization Methods "

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("UpgradeKeyCardDialog.HeaderText")
        Me.KeyCardPathLabel.Text = ResourceManager.GetString("UpgradeKeyCardDialog.KeyCardPathLabel.Text")
        Me.KeyCardPathButton.Text = ResourceManager.GetString("UI.0020")
        Me.PasswordLabel.Text = ResourceManager.GetString("UpgradeKeyCardDialog.PasswordLabel.Text")
        Me.KeyCardTitleLabel.Text = ResourceManager.GetString("UpgradeKeyCardDialog.KeyCardTitleLabel.Text")
    End Sub

#End Region

#Region " CommonDialog-Implementation "

    Protected WithEvents _CommonDialog As New CommonDialog(Me)

    Public Function ExecuteDialog() As Boolean

        Return _CommonDialog.ExecuteDialog()

    End Function

    Public Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean

        Return _CommonDialog.ExecuteDialog(owner)

    End Function

    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog

        SIP.Show()
        ' Prefills the title box with a default text from resources each time the dialog starts.
        Me.KeyCardTitleText.Text = ResourceManager.GetString("Constant.0004")

    End Sub

    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog

        ' check if a password was entered
        If Me.PasswordText.Text = "" Then

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0002"))
            e.Accept = False
            Return

        End If

        Dim cardKey As KeyCard

        Try

            ' True skips header parsing, so the whole file is decrypted as a version 1 card and
            ' its Id stays Nothing.
            cardKey = KeyCard.Open(Me.KeyCardPathText.Text, Me.PasswordText.Text, True)

        Catch ex As CryptoException

            ' Decryption failures get their own message, separate from every other failure such as
            ' the file not opening.
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0007"))
            e.Accept = False
            Return

        Catch ex As Exception

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0008"))
            e.Accept = False
            Return

        End Try

        ' A version 1 file carries no Id, so one is generated here before Save writes it into the
        ' header.
        cardKey.Id = CryptoGuid.CreateRandom

        cardKey.Title = Me.KeyCardTitleText.Text

        Try

            ' overwrite True replaces the original file at the same path with the version 2
            ' layout.
            cardKey.Save(Me.PasswordText.Text, True)

        Catch ex As Exception

            Application.ShowErrorMessage(ResourceManager.GetString("Message.0009"))
            e.Accept = False
            Return

        End Try

        ' Write the key card path into the settings
        Settings.CurrentSettings.KeyCardPath = cardKey.Path

        Authentication.LogOn(cardKey)

        Application.ShowInformationMessage(ResourceManager.GetString("Message.0015"))

    End Sub

    ' Key Card path
    Protected Sub KeyCardPathButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles KeyCardPathButton.Click

        Dim fileDialog As New OpenFileDialog

        fileDialog.Title = ResourceManager.GetString("UI.0004")
        fileDialog.FileIcon = ResourceManager.GetIcon("KeyCard.ico")
        fileDialog.Filter = ResourceManager.GetString("Constant.0005", Application.KEY_CARD_EXTENSION)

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
