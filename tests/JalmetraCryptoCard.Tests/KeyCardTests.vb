''' <summary>
''' Job 3, log on, job 5, create key card, job 6, upgrade key card, and job 7, change password,
''' through the program's own dialogs.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class KeyCardTests

    ''' <summary>
    ''' Profile folder for the current test, replaced in NewProfile before each test so no key card
    ''' or setting carries over between tests.
    ''' </summary>
    Protected _Home As String

    <SetUp>
    Public Sub NewProfile()
        ' Every test starts from a fresh profile, so Authentication.Authenticated and
        ' Settings.CurrentSettings.KeyCardPath begin unset, which the first test's negative
        ' asserts rely on.
        _Home = Desktop.NewProfile()
    End Sub

    <Test>
    Public Sub LogOnRefusesAWrongPasswordThenLogsOnAndStoresThePickedKeyCard()
        ' CardFiles.NewKeyCard writes KeyCard.cck under the fixed CardFiles.Key, so the key read
        ' back later can be compared byte for byte.
        Dim path As String = CardFiles.NewKeyCard(_Home, "secret").Path
        ' The first logon attempt browses to the key card and enters a wrong password.
        CardFiles.OnLogOn(path, "wrong")
        ' Registered after the wrong-password handler, so it answers the AuthenticationDialog when
        ' it shows again after the refusal and cancels it.
        Desktop.OnShown(Of AuthenticationDialog)(Sub(f) f.DialogResult = DialogResult.Cancel)
        Using dialog As New AuthenticationDialog
            ' Cancelling after a refused password makes ExecuteDialog return False.
            Assert.That(dialog.ExecuteDialog(Nothing), [Is].False)
        End Using

        ' Exactly one message is expected: the refusal of the wrong password, and nothing else.
        Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0007")}))
        Assert.That(Authentication.Authenticated, [Is].False)
        ' A failed logon must leave the stored key card path empty.
        Assert.That(Settings.CurrentSettings.KeyCardPath, [Is].Empty)

        ' Second run of the dialog, this time with the password the card was saved under.
        CardFiles.OnLogOn(path, "secret")
        Using dialog As New AuthenticationDialog
            Assert.That(dialog.ExecuteDialog(Nothing))
        End Using

        Assert.That(Desktop.Done)
        Assert.That(Authentication.Authenticated)
        ' The key decrypted from the card must be the fixed test key, which shows that the right
        ' password really decrypted it.
        Assert.That(Authentication.CurrentKeyCard.Key.Buffer, [Is].EqualTo(CardFiles.Key))
        ' A successful logon remembers the picked key card path in the settings.
        Assert.That(Settings.CurrentSettings.KeyCardPath, [Is].EqualTo(path))
    End Sub

    <Test>
    Public Sub CreateKeyCardSavesItInTheChosenFolderAndLogsOn()
        Dim folder As String = Directory.CreateDirectory(System.IO.Path.Combine(_Home, "Keys")).FullName
        Desktop.OnShown(Of CreateKeyCardDialog)(Sub(f)
                                                      Desktop.Part(Of Button)(f, "KeyCardFolderButton").PerformClick()
                                                      ' The name is given without an extension; the
                                                      ' asserts expect Mine.cck, so the dialog adds the
                                                      ' extension.
                                                      Desktop.Part(Of TextBox)(f, "KeyCardFileNameText").Text = "Mine"
                                                      Desktop.Part(Of TextBox)(f, "PasswordText").Text = "secret"
                                                      Desktop.Part(Of TextBox)(f, "ConfirmPasswordText").Text = "secret"
                                                      f.DialogResult = DialogResult.OK
                                                  End Sub)
        Desktop.OnShown(Of FolderBrowserDialog)(Sub(f)
                                                      ' CardFiles.Browse walks the dialog's tree down to
                                                      ' the Keys folder and selects it.
                                                      CardFiles.Browse(f, folder)
                                                      f.DialogResult = DialogResult.OK
                                                  End Sub)
        Using dialog As New CreateKeyCardDialog
            Assert.That(dialog.ExecuteDialog(Nothing))
        End Using

        Dim path As String = System.IO.Path.Combine(folder, "Mine.cck")
        Assert.That(Desktop.Done)
        ' One message, for the created key card, and no error.
        Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0014")}))
        Assert.That(Settings.CurrentSettings.KeyCardPath, [Is].EqualTo(path))
        Assert.That(Authentication.Authenticated)
        ' Reopening the saved file with its password must give the same key that the logon now
        ' holds.
        Assert.That(KeyCard.Open(path, "secret").Key.Equals(Authentication.CurrentKeyCard.Key))
    End Sub

    <Test>
    Public Sub CreateKeyCardRefusesEmptyNameEmptyPasswordMismatchAndAnExistingFile()
        ' This writes KeyCard.cck into the profile folder, so the fourth attempt below, named
        ' "KeyCard", collides with an existing file; its bytes are kept to prove it is not
        ' overwritten.
        Dim existing() As Byte = File.ReadAllBytes(CardFiles.NewKeyCard(_Home, "first").Path)
        ' Builds one handler per attempt; each fills name, password and confirmation and presses
        ' OK.
        Dim fill As Func(Of String, String, String, Action(Of CreateKeyCardDialog)) =
            Function(name, password, confirm) Sub(f)
                    Desktop.Part(Of TextBox)(f, "KeyCardFileNameText").Text = name
                    Desktop.Part(Of TextBox)(f, "PasswordText").Text = password
                    Desktop.Part(Of TextBox)(f, "ConfirmPasswordText").Text = confirm
                    f.DialogResult = DialogResult.OK
                End Sub
        ' Four refused attempts and then a cancel are registered in the order the dialog is
        ' expected to show: empty name, empty password, confirmation differing only in case,
        ' existing file.
        Desktop.OnShown(fill("", "secret", "secret"))
        Desktop.OnShown(fill("Mine", "", ""))
        Desktop.OnShown(fill("Mine", "secret", "secreT"))
        Desktop.OnShown(fill("KeyCard", "secret", "secret"))
        Desktop.OnShown(Of CreateKeyCardDialog)(Sub(f) f.DialogResult = DialogResult.Cancel)
        Using dialog As New CreateKeyCardDialog
            Assert.That(dialog.ExecuteDialog(Nothing), [Is].False)
        End Using

        ' Each refusal gives its own message, in the same order as the attempts: Message.0001 to
        ' Message.0004.
        Assert.That(Desktop.Messages, [Is].EqualTo({"Message.0001", "Message.0002", "Message.0003", "Message.0004"}.Select(Function(key) ResourceManager.GetString(key))))
        ' The existing key card is unchanged and no other file was written to the profile folder.
        Assert.That(File.ReadAllBytes(System.IO.Path.Combine(_Home, "KeyCard.cck")), [Is].EqualTo(existing))
        Assert.That(Directory.GetFiles(_Home), [Has].Length.EqualTo(1))
        Assert.That(Authentication.Authenticated, [Is].False)
    End Sub

    <Test>
    Public Sub UpgradeKeyCardKeepsTheKeyUnderANewHeaderAndRefusesAWrongPassword()
        ' CardFiles.NewVersion1KeyCard writes Old.cck in the old format: only the encrypted key,
        ' no header.
        Dim path As String = CardFiles.NewVersion1KeyCard(_Home, "secret")
        Dim enter As Func(Of String, Action(Of UpgradeKeyCardDialog)) =
            Function(password) Sub(f)
                                   Desktop.Part(Of TextBox)(f, "PasswordText").Text = password
                                   f.DialogResult = DialogResult.OK
                               End Sub
        ' On the first show the handler picks the file through the browse button and then gives a
        ' wrong password.
        Desktop.OnShown(Of UpgradeKeyCardDialog)(Sub(f)
                                                       Desktop.Part(Of Button)(f, "KeyCardPathButton").PerformClick()
                                                       enter("wrong")(f)
                                                   End Sub)
        ' Answers the OpenFileDialog that the path button opens.
        Desktop.OnShown(Of OpenFileDialog)(Sub(f) CardFiles.PickFile(f, path))
        ' The second show only re-enters the password; the picked path from the first show is
        ' expected to be kept.
        Desktop.OnShown(enter("secret"))
        Using dialog As New UpgradeKeyCardDialog
            Assert.That(dialog.ExecuteDialog(Nothing))
        End Using

        Dim upgraded As KeyCard = KeyCard.Open(path, "secret")
        Assert.That(Desktop.Done)
        ' First the refusal of the wrong password, then the message for the completed upgrade.
        Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0007"), ResourceManager.GetString("Message.0015")}))
        ' After the upgrade the file opens as a CryptoCard2 key card that keeps the original key
        ' and carries the title from resource Constant.0004.
        Assert.That(upgraded.Version, [Is].EqualTo(KeyCard.KeyCardVersion.CryptoCard2))
        Assert.That(upgraded.Key.Buffer, [Is].EqualTo(CardFiles.Key))
        Assert.That(upgraded.Title, [Is].EqualTo(ResourceManager.GetString("Constant.0004")))
        Assert.That(Settings.CurrentSettings.KeyCardPath, [Is].EqualTo(path))
        ' The dialog also logs on with the upgraded card, so the current key card has its Id.
        Assert.That(Authentication.CurrentKeyCard.Id.Equals(upgraded.Id))
    End Sub

    <Test>
    Public Sub ChangePasswordSavesTheKeyCardUnderTheNewPasswordAndOldCardsStillOpen()
        ' Logged on with password "secret" through CardFiles.LogOn.
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        ' A card is saved under the key card before the password changes, to check it still opens
        ' afterwards.
        Dim cardPath As String = CardFiles.SaveCard(_Home, keyCard, "Title", "Bank")
        Authentication.LogOff()
        Desktop.OnShown(Of ChangePasswordDialog)(Sub(f)
                                                       Desktop.Part(Of TextBox)(f, "OldPasswordText").Text = "secret"
                                                       Desktop.Part(Of TextBox)(f, "NewPasswordText").Text = "new"
                                                       Desktop.Part(Of TextBox)(f, "ConfirmPasswordText").Text = "new"
                                                       f.DialogResult = DialogResult.OK
                                                   End Sub)
        Using dialog As New ChangePasswordDialog
            Assert.That(dialog.ExecuteDialog(Nothing))
        End Using

        ' The same file now opens with the new password.
        Dim reopened As KeyCard = KeyCard.Open(keyCard.Path, "new")
        Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0013")}))
        Assert.That(Authentication.Authenticated)
        ' The card from before the change opens with the reopened key card, because only the
        ' password changed and the key stayed the same.
        Assert.That(CardFiles.Value(Card.Open(cardPath, reopened), "Title"), [Is].EqualTo("Bank"))
    End Sub

End Class

''' <summary>
''' Key cards and cards written to disk and read back.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class CardFileTests

    ''' <summary>
    ''' Profile folder for the current test, replaced in NewProfile before each test.
    ''' </summary>
    Protected _Home As String

    <SetUp>
    Public Sub NewProfile()
        _Home = Desktop.NewProfile()
        ' The tests below save Account cards, so the templates must be loaded first.
        CardFiles.LoadTemplates()
    End Sub

    <Test>
    Public Sub KeyCardOpensWithItsPasswordOnly()
        Dim saved As KeyCard = CardFiles.NewKeyCard(_Home, "secret")
        Dim opened As KeyCard = KeyCard.Open(saved.Path, "secret")
        Assert.That(opened.Id.Equals(saved.Id))
        Assert.That(opened.Key.Buffer, [Is].EqualTo(CardFiles.Key))
        Assert.That(opened.Created, [Is].EqualTo(saved.Created))
        Assert.That(opened.Title, [Is].EqualTo(saved.Title))
        ' Any other password must fail with CryptoException rather than yield a different key.
        Assert.Throws(Of CryptoException)(Sub() KeyCard.Open(saved.Path, "wrong"))
    End Sub

    <Test>
    Public Sub KeyCardSavedBeforeATitleIsSetOpensWithAnEmptyTitle()
        ' Title is never set before saving.
        Dim saved As KeyCard = KeyCard.Create(System.IO.Path.Combine(_Home, "Untitled.cck"))
        saved.Save("secret", False)
        Assert.That(KeyCard.Open(saved.Path, "secret").Title, [Is].Empty)
    End Sub

    <Test>
    Public Sub FileDialogWithoutAFileIconStillListsAndPicksTheFile()
        Dim path As String = CardFiles.NewKeyCard(_Home, "secret").Path
        Desktop.OnShown(Of OpenFileDialog)(Sub(f) CardFiles.PickFile(f, path))
        Using dialog As New OpenFileDialog
            ' A filter given as a bare pattern.
            dialog.Filter = "*.cck"
            Assert.That(dialog.ExecuteDialog(Nothing))
            Assert.That(dialog.FileName, [Is].EqualTo(path))
        End Using
    End Sub

    <Test>
    Public Sub CardBodyOverSeveralBlocksComesBackWhole()
        Dim keyCard As KeyCard = CardFiles.NewKeyCard(_Home, "secret")
        ' The text runs from "Zeile 1 äß" up to "Zeile 1000 äß", about 12,900 characters joined by
        ' spaces; in UTF-8, ä and ß take two bytes each.
        Dim notes As String = String.Join(" ", Enumerable.Range(1, 1000).Select(Function(i) "Zeile " & i & " äß"))
        Dim path As String = CardFiles.SaveCard(_Home, keyCard, "Notes", notes, "Title", "Bank")
        ' The size check confirms the saved body is well above 3 KB, so it cannot fit in a single
        ' small block.
        Assert.That(New FileInfo(path).Length, [Is].GreaterThan(3 * 1024))
        Dim opened As Card = Card.Open(path, keyCard)
        Assert.That(CardFiles.Value(opened, "Notes"), [Is].EqualTo(notes))
        Assert.That(CardFiles.Value(opened, "Title"), [Is].EqualTo("Bank"))
    End Sub

    <Test>
    Public Sub CardOfAnotherKeyCardThrowsInvalidKeyCardException()
        Dim path As String = CardFiles.SaveCard(_Home, CardFiles.NewKeyCard(_Home, "secret"), "Title", "Bank")
        ' A fresh key card that was never given CardFiles.Key, so it cannot open a card saved
        ' under the first one.
        Dim other As KeyCard = KeyCard.Create(System.IO.Path.Combine(_Home, "Other.cck"))
        Assert.Throws(Of InvalidKeyCardException)(Sub() Card.Open(path, other))
    End Sub

    <Test>
    Public Sub EncryptedCardWithoutKeyCardThrowsKeyCardRequiredException()
        Dim path As String = CardFiles.SaveCard(_Home, CardFiles.NewKeyCard(_Home, "secret"), "Title", "Bank")
        ' An encrypted card opened without a key card must fail with this specific exception.
        Assert.Throws(Of KeyCardRequiredException)(Sub() Card.Open(path, Nothing))
    End Sub

    <Test>
    Public Sub UnencryptedCardOpensWithoutKeyCard()
        ' Passing Nothing makes CardFiles.SaveCard clear Encrypted, so the card is written in
        ' plain form.
        Dim path As String = CardFiles.SaveCard(_Home, Nothing, "Title", "Bank")
        Dim opened As Card = Card.Open(path, Nothing)
        Assert.That(opened.Encrypted, [Is].False)
        Assert.That(CardFiles.Value(opened, "Title"), [Is].EqualTo("Bank"))
        ' The value is readable in the raw file, which shows it was not encrypted.
        Assert.That(File.ReadAllText(path), Does.Contain("Bank"))
    End Sub

    <Test>
    Public Sub Version1CardOpensWithVersion1KeyCard()
        Dim keyCard As KeyCard = KeyCard.Open(CardFiles.NewVersion1KeyCard(_Home, "secret"), "secret", True)
        Dim path As String = System.IO.Path.Combine(_Home, "Old.ccd")
        ' Fields are written under the old names "Name" and "User".
        CardFiles.WriteVersion1Card(path, keyCard.Key, "Name", "Bank", "User", "ann")
        Dim opened As Card = Card.Open(path, keyCard)
        Assert.That(keyCard.Version, [Is].EqualTo(KeyCard.KeyCardVersion.CryptoCard1))
        Assert.That(keyCard.Key.Buffer, [Is].EqualTo(CardFiles.Key))
        Assert.That(opened.Version, [Is].EqualTo(CardHeader.CardVersion.CryptoCard1))
        Assert.That(opened.Encrypted)
        ' The old names "Name" and "User" are read back as "Title" and "UserName".
        Assert.That(CardFiles.Value(opened, "Title"), [Is].EqualTo("Bank"))
        Assert.That(CardFiles.Value(opened, "UserName"), [Is].EqualTo("ann"))
    End Sub

End Class

''' <summary>
''' Files and dialog steps that the key card and card tests share.
''' </summary>
Friend Class CardFiles

    ''' <summary>
    ''' The key of the test key cards: fixed, so what a wrong password gives is the same each run.
    ''' </summary>
    Public Shared ReadOnly Key() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i * 7)).ToArray()

    ''' <summary>
    ''' The templates beside the program, loaded once as Main does at start.
    ''' </summary>
    Public Shared Sub LoadTemplates()
        ' Loads only when the "Account" template is missing, so repeated setups do not reload the
        ' templates.
        If Application.TemplateBuffer.TemplateIndex("Account") Is Nothing Then Application.TemplateBuffer.Load()
    End Sub

    Public Shared ReadOnly Property Account() As Template
        Get
            ' Makes sure the templates are loaded before looking up "Account", whether or not a
            ' setup called LoadTemplates.
            LoadTemplates()
            Return Application.TemplateBuffer.TemplateIndex("Account")
        End Get
    End Property

    Public Shared Function NewKeyCard(ByVal folder As String, ByVal password As String) As KeyCard
        ' Always writes to KeyCard.cck in the folder, so a second call for the same folder targets
        ' the same file.
        Dim keyCard As KeyCard = KeyCard.Create(System.IO.Path.Combine(folder, "KeyCard.cck"))
        ' CardFiles.Key holds 7, 14 and so on up to 112, i times 7 for i from 1 to 16, so every
        ' value fits in a byte.
        keyCard.Key = New CryptoGuid(Key)
        ' A fixed creation time, so the comparison of Created after reopening cannot depend on
        ' when the test runs.
        keyCard.Created = New DateTime(2004, 5, 1)
        keyCard.Title = "Test"
        keyCard.Save(password, False)
        Return keyCard
    End Function

    ''' <summary>
    ''' A key card made and logged on with the password "secret", as after Log on.
    ''' </summary>
    Public Shared Function LogOn(ByVal folder As String) As KeyCard
        Dim keyCard As KeyCard = NewKeyCard(folder, "secret")
        ' Stores the path as a successful dialog logon would, before logging on.
        Settings.CurrentSettings.KeyCardPath = keyCard.Path
        Authentication.LogOn(keyCard)
        Return keyCard
    End Function

    ''' <summary>
    ''' A version-1 key card: only the key's 16 bytes, encrypted with the password.
    ''' </summary>
    Public Shared Function NewVersion1KeyCard(ByVal folder As String, ByVal password As String) As String
        Dim path As String = System.IO.Path.Combine(folder, "Old.cck")
        Using file As New FileStream(path, FileMode.Create), crypto As New CryptoService(password)
            ' The whole file is the output of CryptoService for the 16 key bytes: no header and no
            ' title.
            crypto.Encrypt(New MemoryStream(Key), file)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' A version-1 Account card: Int32 1, Boolean encrypted, String template name, then name/value
    ''' string pairs, encrypted with the key when one is given.
    ''' </summary>
    Public Shared Sub WriteVersion1Card(ByVal path As String, ByVal key As CryptoGuid, ByVal ParamArray pairs() As String)
        Dim body As New MemoryStream
        Dim bodyWriter As New System.IO.BinaryWriter(body)
        For Each text As String In pairs
            bodyWriter.Write(text)
        Next
        ' The BinaryWriter leaves the stream at its end; without rewinding, CopyTo and Encrypt
        ' would read nothing.
        body.Position = 0
        Using file As New FileStream(path, FileMode.Create)
            Dim headerWriter As New System.IO.BinaryWriter(file)
            ' Header in plain form: Int32 1 (four bytes), the encrypted flag (one byte), then the
            ' template name as a length-prefixed string.
            headerWriter.Write(1)
            ' The flag is True exactly when a key is given, matching the branch below that decides
            ' whether the body is encrypted.
            headerWriter.Write(key IsNot Nothing)
            headerWriter.Write("Account")
            If key Is Nothing Then
                ' Without a key the length-prefixed name/value strings follow the header
                ' unchanged.
                body.CopyTo(file)
            Else
                Using crypto As New CryptoService(key)
                    crypto.Encrypt(body, file)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' An Account card with the given name/value pairs, encrypted with the key card if one is given.
    ''' </summary>
    Public Shared Function SaveCard(ByVal folder As String, ByVal keyCard As KeyCard, ByVal ParamArray values() As String) As String
        Dim newCard As Card = Card.Create(Account)
        ' Values come as name/value pairs, so the loop steps by 2; an odd count makes values(i +
        ' 1) throw IndexOutOfRangeException.
        For i As Integer = 0 To values.Length - 1 Step 2
            Dim name As String = values(i)
            ' First throws if the Account template has no field with that name.
            newCard.Fields.Cast(Of CardField)().First(Function(f) f.Name = name).Value = values(i + 1)
        Next
        ' Encryption follows the presence of a key card: Nothing gives a plain card.
        newCard.Encrypted = keyCard IsNot Nothing
        ' Always Saved.ccd, so there is one card per folder in each test.
        Dim path As String = System.IO.Path.Combine(folder, "Saved.ccd")
        newCard.Save(path, keyCard)
        Return path
    End Function

    Public Shared Function Value(ByVal card As Card, ByVal name As String) As String
        ' Throws InvalidOperationException when the card has no field with that name.
        Return card.Fields.Cast(Of CardField)().First(Function(f) f.Name = name).Value
    End Function

    ''' <summary>
    ''' The next AuthenticationDialog picks the key card with its browse button and enters the password.
    ''' </summary>
    Public Shared Sub OnLogOn(ByVal path As String, ByVal password As String)
        Desktop.OnShown(Of AuthenticationDialog)(Sub(f)
                                                       Desktop.Part(Of Button)(f, "KeyCardButton").PerformClick()
                                                       Desktop.Part(Of TextBox)(f, "PasswordText").Text = password
                                                       f.DialogResult = DialogResult.OK
                                                   End Sub)
        ' Registered second, since that dialog only appears once the browse button is clicked.
        Desktop.OnShown(Of OpenFileDialog)(Sub(f) PickFile(f, path))
    End Sub

    ''' <summary>
    ''' Opens the folders of the program's folder or file dialog down to this one and selects it.
    ''' </summary>
    Public Shared Sub Browse(ByVal dialog As Form, ByVal folder As String)
        Dim tree As TreeView = Desktop.Part(Of TreeView)(dialog, "Tree")
        ' Walks from the first root node of the tree.
        Dim node As TreeNode = tree.Nodes(0)
        ' Empty parts are dropped: "/tmp/home/Keys" splits into "", "tmp", "home" and "Keys", and
        ' only the last three are used as node texts.
        For Each name As String In folder.Split(System.IO.Path.DirectorySeparatorChar).Where(Function(n) n <> "")
            ' Expands each node before searching its children, so the children are there if the
            ' tree fills them on expanding.
            node.Expand()
            ' Throws if no child node has exactly that text.
            node = node.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = name)
        Next
        ' Selecting the last node reached chooses the folder in the dialog.
        tree.SelectedNode = node
    End Sub

    Public Shared Sub PickFile(ByVal dialog As OpenFileDialog, ByVal path As String)
        ' Opens the folder that contains the file, then picks the file in the list.
        Browse(dialog, System.IO.Path.GetDirectoryName(path))
        Dim view As ListView = Desktop.Part(Of ListView)(dialog, "View")
        ' The list item text must match the bare file name; First throws if the file is not
        ' listed.
        view.Items.Cast(Of ListViewItem)().First(Function(item) item.Text = System.IO.Path.GetFileName(path)).Selected = True
        dialog.DialogResult = DialogResult.OK
    End Sub

End Class
