' A form gathers a folder, file name, title, cipher choice and password for a new key card, and
' hands display and acceptance to a CommonDialog helper, whose InitializeDialog and
' AcceptingDialog events it handles. On initialization it fills defaults from the current settings
' and resource strings. On accept it validates the input, creates and saves the key card, stores
' its path in settings and logs on with it. Any rejection is reported by showing a message and
' setting e.Accept to False.
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.VisualBasic

Public Class CreateKeyCardDialog
    Inherits Windows.Forms.Form

    Protected WithEvents _CommonDialog As CommonDialog = New CommonDialog(Me)

    Public Sub New()
        MyBase.New()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        FormTracker.Track(Me)

        LocalizeForm()
    End Sub

#Region " Localization "

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("CreateKeyCardDialog.HeaderText")
        KeyCardFolderLabel.Text = ResourceManager.GetString("CreateKeyCardDialog.KeyCardFolderLabel.Text")
        KeyCardFolderButton.Text = ResourceManager.GetString("UI.0020")
        KeyCardFileNameLabel.Text = ResourceManager.GetString("CreateKeyCardDialog.KeyCardFileNameLabel.Text")
        KeyCardTitleLabel.Text = ResourceManager.GetString("CreateKeyCardDialog.KeyCardTitleLabel.Text")
        KeyCardAlgLabel.Text = ResourceManager.GetString("CreateKeyCardDialog.KeyCardAlgLabel.Text")
        PasswordLabel.Text = ResourceManager.GetString("CreateKeyCardDialog.PasswordLabel.Text")
    End Sub

#End Region
#Region "Execute Dialog"

    ''' <summary>
    ''' Both overloads only delegate to the helper and return its Boolean result.
    ''' </summary>
    Public Function ExecuteDialog() As Boolean
        Return _CommonDialog.ExecuteDialog()
    End Function

    Public Function ExecuteDialog(ByVal owner As Windows.Forms.Form) As Boolean
        Return _CommonDialog.ExecuteDialog(owner)
    End Function

#End Region
#Region " Common Dialog Events "

    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Show()

        KeyCardFolderText.Text = Settings.CurrentSettings.HomeFolder
        KeyCardFileNameText.Text = ResourceManager.GetString("Constant.0003")
        KeyCardTitleText.Text = ResourceManager.GetString("Constant.0004")
        ' The order of these two items must match the Select Case below, where index 0 maps to RC2
        ' and index 1 to AES.
        KeyCardAlgCombo.Items.Add("RC2/MD5")
        KeyCardAlgCombo.Items.Add("AES/SHA256")
        KeyCardAlgCombo.SelectedIndex = 1
        PasswordText.Focus()
    End Sub

    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As Global.Jalmetra.CryptoCard.CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
        ' The checks run in order (empty file name, empty password, mismatched confirmation), and
        ' only the first failure is shown.
        If KeyCardFileNameText.Text = "" Then
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0001"))
            e.Accept = False
            Exit Sub
        End If

        If PasswordText.Text = "" Then
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0002"))
            e.Accept = False
            Exit Sub
        End If

        If PasswordText.Text <> ConfirmPasswordText.Text Then
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0003"))
            e.Accept = False
            Exit Sub
        End If


        Dim newKeyCard As KeyCard
        Try
            ' Any extension the user typed is replaced, and GetFileNameWithoutExtension also drops
            ' any directory part of the name, so a folder of "C:\K" and a name of "a\my.txt" give
            ' "C:\K\my." followed by the key card extension.
            newKeyCard = KeyCard.Create(IO.Path.Combine(KeyCardFolderText.Text, IO.Path.GetFileNameWithoutExtension(KeyCardFileNameText.Text)) & "." & Application.KEY_CARD_EXTENSION)

            ' An index other than 0 or 1 assigns no algorithm here, which leaves whatever
            ' KeyCard.Create set.
            Select Case KeyCardAlgCombo.SelectedIndex
                Case 0
                    newKeyCard.EncryptionAlgorithm = SymmetricProviders.DotNet_RC2
                Case 1
                    newKeyCard.EncryptionAlgorithm = SymmetricProviders.DotNet_AES
            End Select

            newKeyCard.Title = KeyCardTitleText.Text

            newKeyCard.Save(PasswordText.Text, False)
        Catch ex As KeyCardAlreadyExistsException
            ' An existing key card gets its own message, and any other failure during create,
            ' configure or save falls to the general catch below.
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0004"))
            e.Accept = False
            Exit Sub
        Catch ex As Exception
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0005"))
            e.Accept = False
            Exit Sub
        End Try

        ' This is reached only after a successful save, so settings never point at a card that
        ' failed to save.
        Settings.CurrentSettings.KeyCardPath = newKeyCard.Path
        Authentication.LogOn(newKeyCard)

        Application.ShowInformationMessage(ResourceManager.GetString("Message.0014"))
    End Sub

    Protected Sub KeyCardFolderButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KeyCardFolderButton.Click
        Dim folderDialog As New FolderBrowserDialog
        folderDialog.Description = ResourceManager.GetString("UI.0005")
        ' On cancel the folder text is left unchanged.
        If Not folderDialog.ExecuteDialog(Me) Then
            folderDialog.Dispose()
            Exit Sub
        End If

        folderDialog.Dispose()
        KeyCardFolderText.Text = folderDialog.SelectedPath
    End Sub

#End Region
End Class
