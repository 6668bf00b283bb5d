' First-run setup, shown as a chain of dialogs: a welcome screen, a home-folder choice, and a
' key-card choice that leads to either creating or upgrading a key card. WelcomeChooseFolder
' drives its form through CommonDialog events. It fills in the default folder when the dialog
' starts, makes sure the folder exists before acceptance, and stores the path in the current
' settings once accepted. Welcome.Show moves to the next dialog only when the previous one returns
' True.
Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms


Public Class WelcomeChooseFolder

    Protected WithEvents _CommonDialog As CommonDialog = New CommonDialog(Me)

    Public Sub New()
        MyBase.New()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        LocalizeForm()
    End Sub

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("WelcomeChooseFolder.HeaderText")
        DescriptionText.Text = ResourceManager.GetString("WelcomeChooseFolder.DescriptionText.Text")
        HomeFolderLabel.Text = ResourceManager.GetString("WelcomeChooseFolder.HomeFolderLabel.Text")
        HomeFolderButton.Text = ResourceManager.GetString("UI.0020")
    End Sub

    ''' <summary>
    ''' The Boolean result of the wrapped CommonDialog tells Welcome.Show whether to go on to the
    ''' key-card step.
    ''' </summary>
    Public Function ExecuteDialog() As Boolean
        Return _CommonDialog.ExecuteDialog
    End Function

    ''' <summary>
    ''' Hides the SIP and pre-fills the text box with the application's default home folder each
    ''' time the dialog starts.
    ''' </summary>
    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Hide()
        HomeFolderText.Text = Application.DefaultHomeFolder

    End Sub

    ''' <summary>
    ''' An existing folder is accepted as it is. A missing one is created, and if creating it
    ''' throws, an error message is shown and e.Accept is set to False, so the user can correct the
    ''' path.
    ''' </summary>
    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
        Dim homeFolder As String = HomeFolderText.Text

        ' Check for directory's existence
        If System.IO.Directory.Exists(homeFolder) Then Exit Sub

        Try
            System.IO.Directory.CreateDirectory(homeFolder)
        Catch
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0006"))
            e.Accept = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes the typed path into Settings.CurrentSettings.HomeFolder.
    ''' </summary>
    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
        Settings.CurrentSettings.HomeFolder = HomeFolderText.Text
    End Sub

    ''' <summary>
    ''' If browsing is cancelled the text box keeps its current path. Otherwise it receives the
    ''' chosen folder.
    ''' </summary>
    Protected Sub HomeFolderButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HomeFolderButton.Click
        Dim dlg As New FolderBrowserDialog()
        dlg.Description = ResourceManager.GetString("UI.0003")

        If dlg.ExecuteDialog(Me) = False Then
            dlg.Dispose()
            Exit Sub
        End If

        dlg.Dispose()

        HomeFolderText.Text = dlg.SelectedPath
    End Sub
End Class

Public Class Welcome
    ''' <summary>
    ''' Each dialog is disposed before the next one is created. A False result at any step ends the
    ''' sequence. A key-card choice other than NewKeyCard or UpgradeKeyCard shows no further dialog.
    ''' </summary>
    Public Shared Sub Show()
        Dim showWelcome As New WelcomeDialog()
        If showWelcome.ExecuteDialog = True Then
            showWelcome.Dispose()
            Dim chooseFolder As New WelcomeChooseFolder()
            If chooseFolder.ExecuteDialog = True Then
                chooseFolder.Dispose()
                Dim welcomeKeyCard As New WelcomeKeyCardDialog()
                If welcomeKeyCard.ExecuteDialog = True Then
                    welcomeKeyCard.Dispose()
                    Select Case welcomeKeyCard.UserChoice
                        Case WelcomeKeyCardDialog.WelcomeKeyCardDialogEnum.NewKeyCard
                            Dim createKeyCard As New CreateKeyCardDialog()
                            createKeyCard.ExecuteDialog()
                            createKeyCard.Dispose()
                        Case WelcomeKeyCardDialog.WelcomeKeyCardDialogEnum.UpgradeKeyCard
                            Dim upgradeKeyCard As New UpgradeKeyCardDialog()
                            upgradeKeyCard.ExecuteDialog()
                            upgradeKeyCard.Dispose()
                    End Select
                End If
                welcomeKeyCard.Dispose()
            Else
                chooseFolder.Dispose()
            End If
        Else
            showWelcome.Dispose()
        End If
    End Sub
End Class
