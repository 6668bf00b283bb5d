''' <summary>
''' Job 1, first-run setup, and job 5, create key card, through the program's own dialogs.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SetupTests

    ''' <summary>
    ''' Runs before each test, so every test starts from the fresh profile that Desktop.NewProfile
    ''' sets up.
    ''' </summary>
    <SetUp>
    Public Sub NewProfile()
        Desktop.NewProfile()
    End Sub

    <Test>
    Public Sub FirstRunSetupStoresTheHomeFolderAndLogsOnWithANewKeyCard()
        ' The chosen folder is a "Cards" subfolder of the current home folder, so the later check
        ' can see the setting change to it.
        Dim home As String = System.IO.Path.Combine(Settings.CurrentSettings.HomeFolder, "Cards")
        ' Handlers are registered before Welcome.Show, one per dialog; each fills its form's
        ' fields and closes it with OK when that dialog appears.
        Desktop.OnShown(Of WelcomeDialog)(Sub(f) f.DialogResult = DialogResult.OK)
        Desktop.OnShown(Of WelcomeChooseFolder)(Sub(f)
                                                    Desktop.Part(Of TextBox)(f, "HomeFolderText").Text = home
                                                    f.DialogResult = DialogResult.OK
                                                End Sub)
        Desktop.OnShown(Of WelcomeKeyCardDialog)(Sub(f) f.DialogResult = DialogResult.OK)
        Desktop.OnShown(Of CreateKeyCardDialog)(Sub(f)
                                                    ' Both fields hold the same password, and the card
                                                    ' is reopened with it at the end.
                                                    Desktop.Part(Of TextBox)(f, "PasswordText").Text = "secret"
                                                    Desktop.Part(Of TextBox)(f, "ConfirmPasswordText").Text = "secret"
                                                    f.DialogResult = DialogResult.OK
                                                End Sub)

        Welcome.Show()

        Assert.That(Desktop.Done)
        Assert.That(Directory.Exists(home))
        Assert.That(Settings.CurrentSettings.HomeFolder, [Is].EqualTo(home))
        Assert.That(File.Exists(Settings.CurrentSettings.KeyCardPath))
        Assert.That(Authentication.Authenticated)
        ' Opening the saved card with that password must give the same key as the logged-on card.
        Assert.That(KeyCard.Open(Settings.CurrentSettings.KeyCardPath, "secret").Key.Equals(Authentication.CurrentKeyCard.Key))
    End Sub

End Class
