''' <summary>
''' Job 8, new card, job 9, read card, job 10, edit card, job 11, dynamic fields, and job 22, old
''' cards and templates, through the program's CardEditor, Card and TemplateBuffer.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class CardTests

    ''' <summary>
    ''' A card editor whose add field header button the test clicks.
    ''' </summary>
    Protected Class FieldCardEditor
        Inherits CardEditor

        ''' <summary>
        ''' The sender is Nothing, so only the event arguments tell the shared dialog handler which
        ''' header button was tapped. Tapping the add-field button opens a DynamicFieldEditor, so a
        ''' test needs a second queued step for that dialog.
        ''' </summary>
        Public Sub AddFieldButton_Click()
            _CommonDialog_ButtonClick(Nothing, New CommonDialog.ButtonClickEventArgs(_AddDynamicFieldButton))
        End Sub
    End Class

    ''' <summary>
    ''' A card editor that notes the widths of its first page's values as the built tab is added:
    ''' Mono leaves a value that was built 0 wide unmapped.
    ''' </summary>
    Protected Class BuiltCardEditor
        Inherits CardEditor

        ''' <summary>
        ''' Filled each time a TabControl joins the editor. It stays Nothing if none is ever added,
        ''' and the assertion on it then fails.
        ''' </summary>
        Public BuiltWidths() As Integer

        ''' <summary>
        ''' The base handler runs first. The widths are then taken at the moment the tab is added,
        ''' before later layout could widen the values.
        ''' </summary>
        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If TypeOf e.Control Is TabControl Then
                ' Only the first Page of the tab is measured. First throws if the tab holds no
                ' Page.
                Dim page As Page = e.Control.Controls.OfType(Of Page)().First()
                ' The private page line collection is reached by reflection through Desktop.Part,
                ' and each line's inner control width is recorded in line order.
                BuiltWidths = Desktop.Part(Of PageLineCollection)(page, "_PageLineCollection").Cast(Of PageLine)().Select(Function(l) l.InnerControl.Width).ToArray()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The home folder of the profile that SetUp makes for each test.
    ''' </summary>
    Protected _Home As String

    <SetUp>
    Public Sub NewProfile()
        ' Each test gets an empty profile: settings removed, a new temp home folder, logged off,
        ' and the Desktop queues and message list cleared.
        _Home = Desktop.NewProfile()
        ' Loads the templates, so CardFiles.Account is there for the cards the tests create and
        ' save.
        CardFiles.LoadTemplates()
    End Sub

    <Test>
    Public Sub NewCardIsSavedUnderItsDefaultNameEncryptedOrPlainAfterYes()
        ' The key card returned here is the one whose id the encrypted card's header must carry.
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        Dim encryptedPath As String = CreateCard("Bank", True)
        ' The Yes goes to the only message box shown, which comes while the plain card is saved.
        ' The message assertion expects exactly one text, so saving the encrypted card must show
        ' none.
        Desktop.Answer(DialogResult.Yes)
        Dim plainPath As String = CreateCard("Shop", False)

        Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0027")}))
        ' The default name fills the Title and UserName tokens, for example "Bank ann". ".ccd" is
        ' appended under the folder the editor was given.
        Assert.That(encryptedPath, [Is].EqualTo(System.IO.Path.Combine(_Home, "Bank ann.ccd")))
        ' The header is read without any key, and its KeyCardId ties the file to the logged-on key
        ' card.
        Assert.That(CardHeader.OpenHeader(encryptedPath).KeyCardId.Equals(keyCard.Id))
        Assert.That(CardFiles.Value(Card.Open(encryptedPath, keyCard), "Title"), [Is].EqualTo("Bank"))
        ' The encrypted file refuses to open without a key card. The plain one below opens with
        ' Nothing.
        Assert.Throws(Of KeyCardRequiredException)(Sub() Card.Open(encryptedPath, Nothing))
        Assert.That(plainPath, [Is].EqualTo(System.IO.Path.Combine(_Home, "Shop ann.ccd")))
        Assert.That(CardFiles.Value(Card.Open(plainPath, Nothing), "Title"), [Is].EqualTo("Shop"))
    End Sub

    <Test>
    Public Sub ReadCardShowsTemplatePagesWithReadOnlyFieldsAndMasksProtectedOnes()
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        ' SaveCard takes field names and values in pairs.
        Dim path As String = CardFiles.SaveCard(_Home, keyCard, "Title", "Bank", "Password", "pw1", "PIN", "1234")
        ' The step closes the editor with OK at once. Its controls are inspected after
        ' ExecuteDialog returns and before End Using disposes them.
        Desktop.OnShown(Of CardEditor)(Sub(f) f.DialogResult = DialogResult.OK)
        Using editor As New CardEditor
            editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Reading, Card.Open(path, keyCard), path)

            Dim password As ReadOnlyControls.TextControl = CType(FieldControl(editor, "Password"), ReadOnlyControls.TextControl)
            ' The editor's tabs must follow the template's pages, in order.
            Assert.That(Pages(editor).Select(Function(p) p.Title), [Is].EqualTo(CardFiles.Account.Pages.Cast(Of TemplatePage)().Select(Function(p) p.Title)))
            ' In reading mode every field on every page is a read-only text control.
            Assert.That(Lines(editor).Select(Function(l) l.InnerControl), [Has].All.InstanceOf(Of ReadOnlyControls.TextControl)())
            ' Index 1 is the template's second page, where PIN is expected.
            Assert.That(FieldControl(editor, "PIN").Parent, [Is].SameAs(Pages(editor)(1)))
            Assert.That(password.Text, [Is].EqualTo("pw1"))
            ' The password value is marked protected, and the private _Hidden flag masks it,
            ' although Text still holds the real value.
            Assert.That(password.Protected And Desktop.Part(Of Boolean)(password, "_Hidden"))
            Assert.That(CType(FieldControl(editor, "Title"), ReadOnlyControls.TextControl).Protected, [Is].False)
        End Using
    End Sub

    <Test>
    Public Sub CardReadTwiceInARowBuildsEveryValueOfItsFirstPageWide()
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        Dim path As String = CardFiles.SaveCard(_Home, keyCard, "Title", "Bank", "UserName", "ann")
        ' Two passes, each with a new editor, check that reading the card a second time still
        ' builds non-zero widths.
        For Each time As Integer In {1, 2}
            Desktop.OnShown(Of BuiltCardEditor)(Sub(f) f.DialogResult = DialogResult.OK)
            Using editor As New BuiltCardEditor
                editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Reading, Card.Open(path, keyCard), path)
                ' Not.Empty needs at least one value on the first page. All.GreaterThan(0) rejects
                ' any value built with no width.
                Assert.That(editor.BuiltWidths, [Is].Not.Empty.And.All.GreaterThan(0))
            End Using
        Next
    End Sub

    <Test>
    Public Sub LinkFieldOpensItsLinkOnATapAndTextThatMakesNoLinkOpensNothing()
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        ' The count taken first lets Browsed return only the links this test logs.
        Dim before As Integer = Desktop.BrowsedCount()
        Dim tapped As New List(Of String)
        ' One text with a space and one host name. Only the second should open a link.
        For Each site As String In {"my bank", "www.bank.example"}
            Dim path As String = CardFiles.SaveCard(_Home, keyCard, "Title", "Bank", "Website", site)
            Desktop.OnShown(Of CardEditor)(Sub(f)
                                                 Dim link As Windows.Forms.Control = FieldControl(f, "Website")
                                                 ' OnMouseUp is protected on Control, so it is called
                                                 ' by reflection with a single left click at (5, 5)
                                                 ' to act as a tap.
                                                 GetType(Windows.Forms.Control).GetMethod("OnMouseUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(link, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                                                 ' If the tap throws, RunStep cancels the dialog
                                                 ' before this line, and the list then lacks that
                                                 ' site.
                                                 tapped.Add(site)
                                                 f.DialogResult = DialogResult.OK
                                             End Sub)
            Using editor As New CardEditor
                editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Reading, Card.Open(path, keyCard), path)
            End Using
        Next

        ' Both sites reached the end of their step, so tapping either text did not throw.
        Assert.That(tapped, [Is].EqualTo({"my bank", "www.bank.example"}))
        Assert.That(Desktop.Browsed(before, 1), [Is].EqualTo({"http://www.bank.example/"}))
    End Sub

    ''' <summary>
    ''' The program's start, whose ReadCard opens the card given as the one command-line argument.
    ''' </summary>
    Protected Class Start
        Inherits Main

        Public Shared Sub Open(ByVal path As String)
            ' Calls the inherited ReadCard with Nothing as its first argument, as the program's
            ' start does for its command-line card.
            ReadCard(Nothing, path)
        End Sub
    End Class

    <Test>
    Public Sub CardGivenAtStartIsReadAndAnEditThereIsSavedToItsFile()
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        Dim path As String = CardFiles.SaveCard(_Home, keyCard, "Title", "Bank")
        Desktop.OnShown(Of CardEditor)(Sub(f)
                                             ' SwitchToEdit is non-public, so it is invoked by
                                             ' reflection to turn the read-only editor into an
                                             ' editing one, as the user's switch would.
                                             f.GetType().GetMethod("SwitchToEdit", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, Nothing)
                                             FieldControl(f, "UserName").Text = "bob"
                                             f.DialogResult = DialogResult.OK
                                         End Sub)
        ' Any CardEditor still open a second on is cancelled and named. An empty Found shows that
        ' the start path closed its editor itself.
        Using leftovers As New ExplorerTests.Leftovers(GetType(CardEditor))
            Start.Open(path)
            Assert.That(leftovers.Found, [Is].Empty)
        End Using

        ' Saving the edit back to the file it came from shows no message box.
        Assert.That(Desktop.Messages, [Is].Empty)
        Assert.That(CardFiles.Value(Card.Open(path, keyCard), "UserName"), [Is].EqualTo("bob"))
    End Sub

    <Test>
    Public Sub EditCardSavesToTheSameFileAndTheLockButtonEncryptsIt()
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        ' Saved plain with no key card, although the test is logged on. Encryption comes only from
        ' the lock button.
        Dim path As String = CardFiles.SaveCard(_Home, Nothing, "Title", "Bank")
        Desktop.OnShown(Of CardEditor)(Sub(f)
                                             FieldControl(f, "UserName").Text = "bob"
                                             ' Pushing the lock button before OK asks for the
                                             ' edited card to be saved encrypted, with the key
                                             ' card in use.
                                             Desktop.Part(Of CommonDialogButton)(f, "_EncryptedButton").Pushed = True
                                             f.DialogResult = DialogResult.OK
                                         End Sub)
        Using editor As New CardEditor
            ' ExecuteDialog returns True when the dialog is accepted.
            Assert.That(editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Editing, Card.Open(path, Nothing), path))
        End Using

        Dim edited As Card = Card.Open(path, keyCard)
        Assert.That(Desktop.Messages, [Is].Empty)
        ' The home folder holds only the original file. The edit neither made a second file nor
        ' renamed it to the card's default name.
        Assert.That(Directory.GetFiles(_Home, "*.ccd"), [Is].EqualTo({path}))
        Assert.That(edited.Encrypted)
        Assert.That(CardFiles.Value(edited, "UserName"), [Is].EqualTo("bob"))
        Assert.That(CardFiles.Value(edited, "Title"), [Is].EqualTo("Bank"))
    End Sub

    <Test>
    Public Sub DynamicFieldIsSavedWithTheCardAndShownOnItsPage()
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        Dim path As String = CardFiles.SaveCard(_Home, keyCard, "Title", "Bank")
        ' Two steps are queued in order. The first step's button click opens a DynamicFieldEditor.
        ' The Desktop timer hands that dialog the second step while the first step is still
        ' waiting on the click.
        Desktop.OnShown(Of FieldCardEditor)(Sub(f)
                                                  f.AddFieldButton_Click()
                                                  ' The card was saved with template fields only, so
                                                  ' the first non-static line is the field just added.
                                                  Lines(f).First(Function(l) Not l.CardField.IsStatic).InnerControl.Text = "4711"
                                                  f.DialogResult = DialogResult.OK
                                              End Sub)
        Desktop.OnShown(Of DynamicFieldEditor)(Sub(f)
                                                     Desktop.Part(Of TextBox)(f, "CaptionText").Text = "Locker"
                                                     ' Places the new field on the Notes page, which the
                                                     ' reading pass below finds as the second tab.
                                                     Desktop.Part(Of ComboBox)(f, "PageCombo").SelectedValue = "Notes"
                                                     f.DialogResult = DialogResult.OK
                                                 End Sub)
        Using editor As New FieldCardEditor
            Assert.That(editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Editing, Card.Open(path, keyCard), path))
        End Using

        ' A second, read-only opening shows what was saved, not what the editing pass held in
        ' memory.
        Desktop.OnShown(Of CardEditor)(Sub(f) f.DialogResult = DialogResult.OK)
        Using editor As New CardEditor
            editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Reading, Card.Open(path, keyCard), path)

            ' Single also proves that exactly one dynamic field was saved.
            Dim line As PageLine = Lines(editor).Single(Function(l) Not l.CardField.IsStatic)
            Assert.That(line.InnerControl.Text, [Is].EqualTo("4711"))
            Assert.That(line.InnerLabel.Text, [Is].EqualTo("Locker"))
            Assert.That(line.InnerControl.Parent, [Is].SameAs(Pages(editor)(1)))
        End Using
    End Sub

    <Test>
    Public Sub DynamicFieldWhosePageIsClearedGoesOnTheFirstPage()
        Dim keyCard As KeyCard = CardFiles.LogOn(_Home)
        Dim path As String = CardFiles.SaveCard(_Home, keyCard, "Title", "Bank")
        Desktop.OnShown(Of FieldCardEditor)(Sub(f)
                                                  f.AddFieldButton_Click()
                                                  f.DialogResult = DialogResult.OK
                                              End Sub)
        Desktop.OnShown(Of DynamicFieldEditor)(Sub(f)
                                                     ' SelectedIndex -1 leaves no page chosen, as
                                                     ' clearing the combo would.
                                                     Desktop.Part(Of ComboBox)(f, "PageCombo").SelectedIndex = -1
                                                     f.DialogResult = DialogResult.OK
                                                 End Sub)
        ' If the editor refused to close, for example after an error box, the sweep cancels it and
        ' the test fails instead of hanging.
        Using leftovers As New ExplorerTests.Leftovers(GetType(CardEditor))
            Using editor As New FieldCardEditor
                Assert.That(editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Editing, Card.Open(path, keyCard), path))
            End Using
        End Using

        Assert.That(Desktop.Messages, [Is].Empty)
        Dim field As DynamicField = Card.Open(path, keyCard).Fields.OfType(Of DynamicField)().Single()
        ' A field with no page is stored on the template's first page.
        Assert.That(field.Page, [Is].EqualTo(CardFiles.Account.Pages(0).Name))
    End Sub

    <Test>
    Public Sub Version1CardTakesImportExpressionsAndBadTemplatesAreReported()
        Dim path As String = System.IO.Path.Combine(_Home, "Old.ccd")
        ' The version 1 file uses the fields Name, User and Comment. The asserts below show each
        ' one mapped onto a field of today's Account template.
        CardFiles.WriteVersion1Card(path, Nothing, "Name", "Bank", "User", "ann", "Comment", "old")
        Dim opened As Card = Card.Open(path, Nothing)
        Assert.That(CardFiles.Value(opened, "Title"), [Is].EqualTo("Bank"))
        Assert.That(CardFiles.Value(opened, "UserName"), [Is].EqualTo("ann"))
        ' The Comment value comes across with "[Notes] " in front, for example "old" becomes
        ' "[Notes] old".
        Assert.That(CardFiles.Value(opened, "Notes"), [Is].EqualTo("[Notes] old"))
        ' A template field with no old counterpart stays empty.
        Assert.That(CardFiles.Value(opened, "Category"), [Is].Empty)

        ' The files are placed beside the program, in the folder TemplateBuffer.Load reads.
        ' Finally deletes them even if Load throws, so later tests never see them.
        Dim oldTemplate As String = System.IO.Path.Combine(Application.ApplicationFolder, "Old.cct")
        Dim badTemplate As String = System.IO.Path.Combine(Application.ApplicationFolder, "Bad.cct")
        Dim buffer As New TemplateBuffer
        Try
            ' A file holding just the four-byte integer 2. TemplateFileTests shows that
            ' Template.Open refuses this with TemplateVersionException.
            File.WriteAllBytes(oldTemplate, BitConverter.GetBytes(2))
            File.WriteAllBytes(badTemplate, New Byte() {3, 0, 0, 0, 7})
            buffer.Load()
        Finally
            File.Delete(oldTemplate)
            File.Delete(badTemplate)
        End Try

        ' EquivalentTo does not rely on the order in which the folder's files are loaded. Each bad
        ' file is reported once, by its file name.
        Assert.That(Desktop.Messages, [Is].EquivalentTo({ResourceManager.GetString("Message.0023", "Old.cct"), ResourceManager.GetString("Message.0024", "Bad.cct")}))
        ' The reported files do not stop the shipped Account template from loading.
        Assert.That(buffer.TemplateIndex("Account"), [Is].Not.Null)
    End Sub

    ''' <summary>
    ''' The next editor fills in a new Account card, with its lock button released if not encrypted.
    ''' </summary>
    Protected Function CreateCard(ByVal title As String, ByVal encrypted As Boolean) As String
        ' The step is queued before the editor exists. It runs once the editor is shown inside
        ' ExecuteDialog.
        Desktop.OnShown(Of CardEditor)(Sub(f)
                                             FieldControl(f, "Title").Text = title
                                             FieldControl(f, "UserName").Text = "ann"
                                             ' A new card comes encrypted; the user may release the lock.
                                             If Not encrypted Then Desktop.Part(Of CommonDialogButton)(f, "_EncryptedButton").Pushed = False
                                             f.DialogResult = DialogResult.OK
                                         End Sub)
        Using editor As New CardEditor
            ' In Creating mode the last argument is the folder the new card is saved into.
            Assert.That(editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Creating, Card.Create(CardFiles.Account), _Home))
            ' CardPath is read before End Using disposes the editor.
            Return editor.CardPath
        End Using
    End Function

    Protected Shared Function Pages(ByVal editor As CardEditor) As List(Of Page)
        ' The private tab control is reached by reflection, and its Page children are taken in
        ' control order. Index 0 is the first page.
        Return Desktop.Part(Of TabControl)(editor, "_Tab").Controls.OfType(Of Page)().ToList()
    End Function

    Protected Shared Function Lines(ByVal editor As CardEditor) As IEnumerable(Of PageLine)
        ' Every line of every page, page by page.
        Return Pages(editor).SelectMany(Function(p) Desktop.Part(Of PageLineCollection)(p, "_PageLineCollection").Cast(Of PageLine)())
    End Function

    Protected Shared Function FieldControl(ByVal editor As CardEditor, ByVal name As String) As Windows.Forms.Control
        ' Single throws when the field is missing or appears twice, so a changed template layout
        ' fails the test at once.
        Return Lines(editor).Single(Function(l) l.CardField.Name = name).InnerControl
    End Function

End Class

''' <summary>
''' Template files as Template.Open reads them.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class TemplateFileTests

    ''' <summary>
    ''' Test.cct inside the fresh profile's home folder, rewritten by each test.
    ''' </summary>
    Protected _Path As String

    <SetUp>
    Public Sub NewProfile()
        _Path = System.IO.Path.Combine(Desktop.NewProfile(), "Test.cct")
    End Sub

    <Test>
    Public Sub OtherVersionThrowsTemplateVersionException()
        ' The same four-byte integer 2 that TemplateBuffer reports as an old template.
        File.WriteAllBytes(_Path, BitConverter.GetBytes(2))
        Assert.Throws(Of TemplateVersionException)(Sub() Template.Open(_Path))
    End Sub

    <Test>
    Public Sub FileWithoutHeaderThrowsInvalidTemplateException()
        ' The integer 3 followed directly by a page tag, with no header in between. Open refuses
        ' this with InvalidTemplateException.
        File.WriteAllBytes(_Path, BitConverter.GetBytes(3).Concat(BitConverter.GetBytes(CInt(TemplateFileTag.Page))).ToArray())
        Assert.Throws(Of InvalidTemplateException)(Sub() Template.Open(_Path))
    End Sub

    <Test>
    Public Sub FieldsBeforeAnyPageAreDropped()
        Using file As New FileStream(_Path, FileMode.Create)
            Dim writer As New System.IO.BinaryWriter(file)
            ' The real header bytes are copied from the shipped template, so only the records
            ' after it vary.
            writer.Write(AccountHeader())
            ' A field record before any page record.
            WriteField(writer, "Early")
            writer.Write(CInt(TemplateFileTag.Page))
            writer.Write("Only")
            ' The page title is written as a count of 1, then a culture and a text, the same
            ' layout WriteField uses for captions.
            writer.Write(1) : writer.Write("en") : writer.Write("Only page")
            WriteField(writer, "Late")
        End Using

        Dim opened As Template = Template.Open(_Path)
        Assert.That(opened.Name, [Is].EqualTo("Account"))
        Assert.That(opened.Pages.Count, [Is].EqualTo(1))
        ' Fields are read by name. The field after the page is kept, and the one before any page
        ' is dropped without an error.
        Assert.That(opened.Pages(0).Fields("Late"), [Is].Not.Null)
        Assert.That(opened.Pages(0).Fields("Early"), [Is].Null)
    End Sub

    <Test>
    Public Sub CardWhosePageHasNoFieldsIsReadThenSwitchedToEditing()
        Using file As New FileStream(_Path, FileMode.Create)
            Dim writer As New System.IO.BinaryWriter(file)
            writer.Write(AccountHeader())
            writer.Write(CInt(TemplateFileTag.Page))
            writer.Write("Empty")
            writer.Write(1) : writer.Write("en") : writer.Write("Empty page")
        End Using
        Dim switched As Boolean = False
        Desktop.OnShown(Of CardEditor)(Sub(f)
                                             f.GetType().GetMethod("SwitchToEdit", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, Nothing)
                                             switched = True
                                             ' Cancel ends the dialog without saving, so nothing
                                             ' is written back to the template path passed in.
                                             f.DialogResult = DialogResult.Cancel
                                         End Sub)
        Using editor As New CardEditor
            ' The card is built from the template with one empty page and opened read-only.
            editor.ExecuteDialog(Nothing, CardEditor.CardEditorMode.Reading, Card.Create(Template.Open(_Path)), _Path)
        End Using
        ' RunStep cancels on an exception before the flag is set, so True means SwitchToEdit did
        ' not throw on the empty page.
        Assert.That(switched)
    End Sub

    ''' <summary>
    ''' Version, header tag, name, title, default card name and icon of the shipped template.
    ''' </summary>
    Protected Shared Function AccountHeader() As Byte()
        Dim bytes() As Byte = File.ReadAllBytes(System.IO.Path.Combine(Application.ApplicationFolder, "Account.cct"))
        Dim reader As New BinaryReader(New MemoryStream(bytes))
        ' Reads, in order, two integers (version and header tag) and the name.
        reader.ReadInt32() : reader.ReadInt32() : reader.ReadString()
        ' Reading through the icon leaves the stream position at the header's end. Take then
        ' copies exactly that many bytes.
        reader.ReadLocalizedString() : reader.ReadString() : reader.ReadIcon()
        Return bytes.Take(CInt(reader.BaseStream.Position)).ToArray()
    End Function

    Protected Shared Sub WriteField(ByVal writer As System.IO.BinaryWriter, ByVal name As String)
        ' A field record is a Field tag, the name, an empty string and a caption in the page
        ' title's layout.
        writer.Write(CInt(TemplateFileTag.Field))
        writer.Write(name) : writer.Write("")
        writer.Write(1) : writer.Write("en") : writer.Write(name)
        ' The remaining values are zeros, empty strings and False, written in the order the
        ' template reader expects, so the records after this one stay aligned.
        writer.Write(0) : writer.Write(0) : writer.Write("") : writer.Write(False) : writer.Write("") : writer.Write(False)
    End Sub

End Class

''' <summary>
''' Card.GetDefaultName and the program's file name rules.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class CardNameTests

    <Test>
    Public Sub DefaultNameFillsTheTemplatesTokensWithFieldValues()
        ' The tokens are filled from Title and UserName: "Bank" and "ann" give "Bank ann".
        Assert.That(NewCard("Bank", "ann").GetDefaultName(), [Is].EqualTo("Bank ann"))
    End Sub

    <Test>
    Public Sub DefaultNameDropsWhatAFileNameCannotHoldAndIsTrimmed()
        ' "a/b:c?" with an empty user name drops "/", ":" and "?" and trims the trailing space
        ' left by the empty token: "abc ", then "abc".
        Assert.That(NewCard("a/b:c?", "").GetDefaultName(), [Is].EqualTo("abc"))
    End Sub

    <Test>
    Public Sub DefaultNameOfAnEmptyCardIsTheNewCardName()
        ' When both values are empty, the name falls back to the resource text.
        Assert.That(NewCard("", "").GetDefaultName(), [Is].EqualTo(ResourceManager.GetString("Constant.0008")))
    End Sub

    <Test>
    Public Sub DefaultNameKeepsTokensWithoutAField()
        Dim card As Card = NewCard("Bank", "ann")
        ' With UserName removed from the card, its token is kept literally, giving "Bank
        ' [UserName]".
        card.Fields.Remove(card.Fields.Cast(Of CardField)().First(Function(f) f.Name = "UserName"))
        Assert.That(card.GetDefaultName(), [Is].EqualTo("Bank [UserName]"))
    End Sub

    <Test>
    Public Sub GetValidFileNameDropsInvalidCharacters()
        ' Spaces are kept: "a/b: c" becomes "ab c".
        Assert.That(Path.GetValidFileName("a/b: c"), [Is].EqualTo("ab c"))
        ' Backslash, *, ?, ", <, >, | and a tab are all dropped, leaving "xyz".
        Assert.That(Path.GetValidFileName("x\y*?""<>|" & vbTab & "z"), [Is].EqualTo("xyz"))
    End Sub

    <Test>
    Public Sub IsValidFileNameRefusesBlankNamesAndInvalidCharacters()
        Assert.That(Path.IsValidFileName("Bank 2"))
        Assert.That(Path.IsValidFileName(""), [Is].False)
        ' A name of spaces only is refused just like an empty one.
        Assert.That(Path.IsValidFileName("  "), [Is].False)
        Assert.That(Path.IsValidFileName("a/b"), [Is].False)
        Assert.That(Path.IsValidFileName("a:b"), [Is].False)
    End Sub

    Protected Shared Function NewCard(ByVal title As String, ByVal userName As String) As Card
        Dim card As Card = Card.Create(CardFiles.Account)
        ' First throws if the template lacks the field, so a template without Title or UserName
        ' fails every name test.
        card.Fields.Cast(Of CardField)().First(Function(f) f.Name = "Title").Value = title
        card.Fields.Cast(Of CardField)().First(Function(f) f.Name = "UserName").Value = userName
        Return card
    End Function

End Class
