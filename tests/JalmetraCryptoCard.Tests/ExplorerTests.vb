''' <summary>
''' The main window's jobs: 2 browse, 4 log off, 12 folders, 13 cards on disk, 14 find, 17 set
''' home folder, 21 settings kept, 23 exit; and the rules of its clipboard and of Find. Each
''' fixture below drives the Explorer as Main builds it, through its menus and toolbar.
''' </summary>
Public Class ExplorerTests

    ''' <summary>
    ''' The password LogOn saves the key card with, and the one Find types into the log-on dialog.
    ''' </summary>
    Public Const PASSWORD As String = "secret"

#Region " Helpers "

    ''' <summary>
    ''' The main window, with its toolbar, tree and menus within a test's reach.
    ''' </summary>
    Public Class Window
        Inherits Explorer

        Public Sub Press(ByVal button As String)
            ' Calls the protected toolbar handler with the button held in the named field, as a
            ' tap on that toolbar button would.
            ToolBar_ButtonClick(ToolBar, New ToolBarButtonClickEventArgs(Desktop.Part(Of ToolBarButton)(Me, button)))
        End Sub

        Public Sub Click(ByVal menu As String)
            ' The menu item is found by its field name. PerformClick runs its Click handlers, so a
            ' menu that opens a modal dialog blocks here until a queued step closes it.
            Desktop.Part(Of MenuItem)(Me, menu).PerformClick()
        End Sub

        Public ReadOnly Property Nodes() As TreeNodeCollection
            Get
                Return Tree.Nodes
            End Get
        End Property

        ''' <summary>
        ''' Selects the node found by its texts below the root (the root itself with none),
        ''' expanding the folders on the way as the user would.
        ''' </summary>
        Public Function Choose(ByVal ParamArray texts() As String) As TreeNode
            ' The walk always starts at the first top node, the home folder, even when search
            ' result nodes follow it.
            Dim node As TreeNode = Tree.Nodes(0)
            For Each text As String In texts
                ' Folders read their children on first expand, so each node is expanded before its
                ' children are searched.
                node.Expand()
                ' Single throws if no child or more than one child has the text.
                node = node.Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = text)
            Next
            Tree.SelectedNode = node
            Return node
        End Function
    End Class

    ''' <summary>
    ''' Cancels, a second on, every dialog of the given types still open and names it in Found:
    ''' a job that leaves one open (or opens one) then fails instead of hanging the run.
    ''' </summary>
    Public Class Leftovers
        Implements IDisposable

        Public ReadOnly Found As New List(Of String)
        Protected _Types() As Type
        ''' <summary>
        ''' A Windows Forms timer, so Sweep runs on the UI thread inside modal dialog loops, one
        ''' second after start and each second after.
        ''' </summary>
        Protected _Timer As New Timer With {.Interval = 1000}

        Public Sub New(ByVal ParamArray types() As Type)
            _Types = types
            AddHandler _Timer.Tick, AddressOf Sweep
            _Timer.Start()
        End Sub

        Protected Sub Sweep(ByVal sender As Object, ByVal e As EventArgs)
            ' The open forms are copied first, because setting DialogResult closes forms while the
            ' loop runs.
            For Each form As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
                ' Only visible modal forms of the given types are cancelled. The main window is
                ' left alone.
                If form.Visible AndAlso form.Modal AndAlso _Types.Any(Function(t) t.IsInstanceOfType(form)) Then
                    Found.Add(form.GetType().Name)
                    form.DialogResult = DialogResult.Cancel
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing the timer ends the sweeps. A dialog opened later is neither cancelled nor
            ' recorded.
            _Timer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The inactivity tracker's check, run as if the user had given no input for a while.
    ''' </summary>
    Public Class IdleClock
        Inherits TimeOutTracker

        Public Shared Sub Idle(ByVal minutes As Integer)
            ' Moves the last input time back by the given minutes and runs the tracker's check at
            ' once, so the test does not wait.
            _LastInput = DateTime.Now.AddMinutes(-minutes)
            TickHandler(Nothing, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' An empty profile with the templates that ship beside the program loaded, as Main does.
    ''' </summary>
    Public Shared Function NewHome() As String
        Dim home As String = Desktop.NewProfile()
        ' The template buffer outlives each profile, so the shipped templates are loaded only
        ' while its index is still empty.
        If Application.TemplateBuffer.TemplateIndex.Count = 0 Then Application.TemplateBuffer.Load()
        Return home
    End Function

    ''' <summary>
    ''' A new key card in the home folder, stored in the settings and logged on with.
    ''' </summary>
    Public Shared Sub LogOn()
        ' The key card file goes into the current home folder.
        Dim key As KeyCard = KeyCard.Create(System.IO.Path.Combine(Settings.CurrentSettings.HomeFolder, "Key.cck"))
        key.EncryptionAlgorithm = SymmetricProviders.DotNet_AES
        key.Title = "Key"
        ' The password saved here must match the one passed to Authentication.LogOn below.
        key.Save(PASSWORD, True)
        Settings.CurrentSettings.KeyCardPath = key.Path
        Authentication.LogOn(key.Path, PASSWORD)
    End Sub

    ''' <summary>
    ''' A card of the shipped Account template saved as folder\name.ccd with the given notes:
    ''' encrypted with the key card in use, plain while logged off.
    ''' </summary>
    Public Shared Sub NewCard(ByVal folder As String, ByVal name As String, Optional ByVal notes As String = "")
        Dim card As Card = Card.Create(Application.TemplateBuffer.TemplateIndex("Account"))
        For Each field As CardField In card.Fields
            If field.Name = "Notes" Then field.Value = notes
        Next
        ' A card is encrypted exactly when someone is logged on, and it is saved with the key card
        ' in use at that moment.
        card.Encrypted = Authentication.Authenticated
        card.Save(System.IO.Path.Combine(folder, name & ".ccd"), Authentication.CurrentKeyCard)
    End Sub

    ''' <summary>
    ''' The next dialog of type T gets the text in its text box and is accepted.
    ''' </summary>
    Public Shared Sub Fill(Of T As Form)(ByVal box As String, ByVal text As String)
        ' Queued, not run. The step fires when the next dialog of type T opens.
        Desktop.OnShown(Of T)(Sub(f)
                                  Desktop.Part(Of TextBox)(f, box).Text = text
                                  f.DialogResult = DialogResult.OK
                              End Sub)
    End Sub

    ''' <summary>
    ''' The texts under a node, once opened as the user would open it.
    ''' </summary>
    Public Shared Function Texts(ByVal node As TreeNode) As String()
        ' Expanding first makes a folder read its children, so a folder not yet opened does not
        ' report an empty list.
        node.Expand()
        Return node.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    Public Shared Function PathOf(ByVal node As TreeNode) As String
        ' The cast throws for a node that is not a folder. The trailing separator is trimmed so
        ' the result compares equal to a Path.Combine path.
        Return CType(node, ExplorerFolder).InnerFolder.FullName.TrimEnd(System.IO.Path.DirectorySeparatorChar)
    End Function

#End Region

#Region " Jobs "

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class Browse

        <Test>
        Public Sub FoldersComeFirstThenCardsWithTheirTemplateIconAndSubfoldersAreReadOnFirstExpand()
            Dim home As String = NewHome()
            Directory.CreateDirectory(System.IO.Path.Combine(home, "Work"))
            Directory.CreateDirectory(System.IO.Path.Combine(home, "Bank"))
            NewCard(home, "Visa")
            NewCard(home, "Mail")
            ' A file that is not a .ccd card must not show up in the tree.
            File.WriteAllText(System.IO.Path.Combine(home, "readme.txt"), "not a card")

            Using window As New Window
                Dim root As TreeNode = window.Nodes(0)
                ' Folders come first, then cards, each group sorted by name. Cards are shown
                ' without their .ccd extension.
                Assert.That(Texts(root), [Is].EqualTo({"Bank", "Work", "Mail", "Visa"}))
                Dim icon As Integer = Application.TemplateBuffer.TemplateIndex("Account").ImageIndex
                ' The Account template's icon was added last to the tree's image list.
                Assert.That(icon, [Is].EqualTo(Desktop.Part(Of ImageList)(window, "TreeImageList").Images.Count - 1))
                Assert.That(root.Nodes(2).ImageIndex, [Is].EqualTo(icon))
                Assert.That(root.Nodes(3).SelectedImageIndex, [Is].EqualTo(icon))

                Dim work As ExplorerFolder = CType(root.Nodes(1), ExplorerFolder)
                ' This card is written after the window built its tree. It can only appear if the
                ' folder reads the disk on first expand.
                NewCard(work.InnerFolder.FullName, "Login")
                ' Populated is False until the folder is first expanded.
                Assert.That(work.Populated, [Is].False)
                work.Expand()
                Assert.That(Texts(work), [Is].EqualTo({"Login"}))
                Assert.That(work.Nodes(0), [Is].InstanceOf(Of ExplorerFile))
            End Using
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class LogOff

        <SetUp>
        Public Sub LoggedOn()
            ' Each test here starts logged on with a new key card.
            NewHome()
            LogOn()
        End Sub

        <Test>
        Public Sub KeyButtonLogsOffReleasesItselfAndClosesTheOpenEncryptedCard()
            NewCard(Settings.CurrentSettings.HomeFolder, "Visa", "PIN 4711")
            Using window As New Window
                Dim key As ToolBarButton = Desktop.Part(Of ToolBarButton)(window, "AuthenticateButton")
                ' While logged on, the key button stays pushed.
                Assert.That(key.Pushed)
                ' The step presses the key button but never sets DialogResult, so the editor
                ' closes only because logging off closes it.
                Desktop.OnShown(Of CardEditor)(Sub(editor) window.Press("AuthenticateButton"))
                ' AuthenticationDialog is watched too. Any password prompt during log-off would be
                ' cancelled and recorded.
                Using leftovers As New Leftovers(GetType(CardEditor), GetType(AuthenticationDialog))
                    window.Choose("Visa")
                    ' Click returns only when the editor's modal loop ends.
                    window.Click("CardOpenMenu")
                    Assert.That(leftovers.Found, [Is].Empty)
                End Using

                ' Done confirms the queued step actually ran.
                Assert.That(Desktop.Done)
                Assert.That(Authentication.Authenticated, [Is].False)
                Assert.That(key.Pushed, [Is].False)
            End Using
        End Sub

        <Test>
        Public Sub LogOffClosesACardBeingEditedWithoutSavingIt()
            NewCard(Settings.CurrentSettings.HomeFolder, "Visa", "PIN 4711")
            Dim path As String = System.IO.Path.Combine(Settings.CurrentSettings.HomeFolder, "Visa.ccd")
            ' The file's bytes are kept, to prove below that log-off did not write the edit.
            Dim saved() As Byte = File.ReadAllBytes(path)
            Using window As New Window
                Desktop.OnShown(Of CardEditor)(Sub(editor)
                                                     ' Changes the first field of the editor's current
                                                     ' page before logging off.
                                                     Desktop.Part(Of Page)(Desktop.Part(Of TabControl)(editor, "_Tab"), "CurrentPage").FirstField.Text = "changed"
                                                     window.Press("AuthenticateButton")
                                                 End Sub)
                Using leftovers As New Leftovers(GetType(CardEditor), GetType(AuthenticationDialog))
                    window.Choose("Visa")
                    window.Click("CardEditMenu")
                    Assert.That(leftovers.Found, [Is].Empty)
                End Using
            End Using

            Assert.That(Desktop.Messages, [Is].Empty)
            Assert.That(File.ReadAllBytes(path), [Is].EqualTo(saved))
        End Sub

        <Test>
        Public Sub InactivityTimeOutLogsOff()
            ' Log-off after five minutes without input.
            Settings.CurrentSettings.LogOffTimeOut = 5
            Using window As New Window
                ' Four idle minutes is below the limit, so the check leaves the user logged on.
                IdleClock.Idle(4)
                Assert.That(Authentication.Authenticated)
                ' Five idle minutes is enough: the limit is reached at five, not only after it.
                IdleClock.Idle(5)
                Assert.That(Authentication.Authenticated, [Is].False)
                ' The toolbar's key button follows the log-off.
                Assert.That(Desktop.Part(Of ToolBarButton)(window, "AuthenticateButton").Pushed, [Is].False)
            End Using
        End Sub

        <Test>
        Public Sub DeviceWakingUpLogsOffWhenLogOffOnPowerIsOn()
            Settings.CurrentSettings.LogOffOnPower = True
            Using window As New Window
                ' Power tracking is started the way the program starts it when the setting is on.
                If Settings.CurrentSettings.LogOffOnPower Then PowerTracker.StartTracking()
                ' Writes the file named by COREDLL_POWER_FILE. The loop below then waits up to
                ' five seconds for the log-off.
                File.WriteAllText(Environment.GetEnvironmentVariable("COREDLL_POWER_FILE"), "")
                Dim until As DateTime = DateTime.Now.AddSeconds(5)
                Do While Authentication.Authenticated AndAlso DateTime.Now < until
                    ' Desktop.Wait pumps messages, so work the program queues on the UI thread can
                    ' run while the test polls.
                    Desktop.Wait(50)
                Loop
                Assert.That(Authentication.Authenticated, [Is].False)
                Assert.That(Desktop.Part(Of ToolBarButton)(window, "AuthenticateButton").Pushed, [Is].False)
            End Using
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class Folders

        <Test>
        Public Sub NewRenameCutPasteAndDeleteReachTheDiskAndTheTree()
            Dim home As String = NewHome()
            Dim archive As String = System.IO.Path.Combine(home, "Archive")
            Directory.CreateDirectory(archive)

            Using window As New Window
                Fill(Of CreateFolderDialog)("NameText", "Bank")
                ' With no texts, Choose selects the root, so the new folder is made in the home
                ' folder.
                window.Choose()
                window.Click("FileNewFolderMenu")
                Assert.That(Directory.Exists(System.IO.Path.Combine(home, "Bank")))
                ' The new folder joins the tree at once, sorted among the existing folders.
                Assert.That(Texts(window.Nodes(0)), [Is].EqualTo({"Archive", "Bank"}))

                Fill(Of RenameDialog)("NameText", "Savings")
                Dim folder As TreeNode = window.Choose("Bank")
                window.Click("FolderRenameMenu")
                Assert.That(Directory.Exists(System.IO.Path.Combine(home, "Savings")))
                Assert.That(Directory.Exists(System.IO.Path.Combine(home, "Bank")), [Is].False)
                Assert.That(folder.Text, [Is].EqualTo("Savings"))

                ' Renaming left the folder selected, so the cut marks the renamed folder.
                window.Click("FolderCutMenu")
                window.Choose("Archive")
                window.Click("FolderPasteMenu")
                Assert.That(Directory.Exists(System.IO.Path.Combine(archive, "Savings")))
                ' After the paste the folder is gone from the root and found under Archive.
                Assert.That(Texts(window.Nodes(0)), [Is].EqualTo({"Archive"}))
                Assert.That(PathOf(window.Choose("Archive", "Savings")), [Is].EqualTo(System.IO.Path.Combine(archive, "Savings")))

                ' The Yes answers the delete confirmation. The assertion below shows it is the
                ' only message box.
                Desktop.Answer(DialogResult.Yes)
                window.Click("FolderDeleteMenu")
                Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0029", "Savings")}))
                Assert.That(Directory.Exists(System.IO.Path.Combine(archive, "Savings")), [Is].False)
                Assert.That(Texts(window.Choose("Archive")), [Is].Empty)
            End Using
        End Sub

        <Test>
        Public Sub RenameRepointsTheFoldersReadTwoLevelsBelow()
            Dim home As String = NewHome()
            Directory.CreateDirectory(System.IO.Path.Combine(home, "A1", "B1", "C1"))

            Using window As New Window
                ' Choosing C1 expands A1 and B1, so folder nodes exist two levels below A1 before
                ' the rename.
                Dim deepest As TreeNode = window.Choose("A1", "B1", "C1")
                Fill(Of RenameDialog)("NameText", "A2")
                window.Choose("A1")
                window.Click("FolderRenameMenu")
                ' The node taken before the rename must now point under A2.
                Assert.That(PathOf(deepest), [Is].EqualTo(System.IO.Path.Combine(home, "A2", "B1", "C1")))
            End Using
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class CardsOnDisk

        <Test>
        Public Sub RenameCopyCutPasteAndDeleteReachTheDiskAndTheTree()
            Dim home As String = NewHome()
            ' Logged on, so NewCard saves encrypted cards.
            LogOn()
            Directory.CreateDirectory(System.IO.Path.Combine(home, "Old"))
            NewCard(home, "Bank")
            ' The copy names are built from the program's resource formats. The extension is
            ' stripped because the tree shows names without .ccd.
            Dim copy1 As String = System.IO.Path.GetFileNameWithoutExtension(ResourceManager.GetString("Constant.0009", "Visa.ccd"))
            Dim copy2 As String = System.IO.Path.GetFileNameWithoutExtension(ResourceManager.GetString("Constant.0010", "2", "Visa.ccd"))

            Using window As New Window
                Fill(Of RenameDialog)("NameText", "Visa")
                window.Choose("Bank")
                window.Click("CardRenameMenu")
                Assert.That(File.Exists(System.IO.Path.Combine(home, "Visa.ccd")))
                Assert.That(File.Exists(System.IO.Path.Combine(home, "Bank.ccd")), [Is].False)
                Assert.That(Texts(window.Nodes(0)), [Is].EqualTo({"Old", "Visa"}))

                ' The renamed Visa card is still selected when it is copied.
                window.Click("CardCopyMenu")
                window.Choose()
                ' Pasting twice into the same folder: the first copy gets the copy1 name and the
                ' second the numbered copy2 name.
                window.Click("EditPasteMenu")
                window.Click("EditPasteMenu")
                Assert.That(File.Exists(System.IO.Path.Combine(home, copy1 & ".ccd")))
                Assert.That(File.Exists(System.IO.Path.Combine(home, copy2 & ".ccd")))
                ' EquivalentTo leaves the order of the copies open.
                Assert.That(Texts(window.Nodes(0)), [Is].EquivalentTo({"Old", "Visa", copy1, copy2}))

                window.Choose("Visa")
                window.Click("CardCutMenu")
                window.Choose("Old")
                window.Click("EditPasteMenu")
                Assert.That(File.Exists(System.IO.Path.Combine(home, "Old", "Visa.ccd")))
                Assert.That(File.Exists(System.IO.Path.Combine(home, "Visa.ccd")), [Is].False)
                Assert.That(Texts(window.Choose("Old")), [Is].EqualTo({"Visa"}))

                ' Yes confirms the card's deletion.
                Desktop.Answer(DialogResult.Yes)
                window.Choose(copy1)
                window.Click("CardDeleteMenu")
                Assert.That(File.Exists(System.IO.Path.Combine(home, copy1 & ".ccd")), [Is].False)
                Assert.That(Texts(window.Nodes(0)), [Is].EquivalentTo({"Old", copy2}))
            End Using
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class Find

        <Test>
        Public Sub ResultsBesideTheRootAfterAskingForLogOnAndClosed()
            Dim home As String = NewHome()
            LogOn()
            Dim old As String = System.IO.Path.Combine(home, "Old")
            Directory.CreateDirectory(old)
            NewCard(home, "Bank", "PIN 4711")
            NewCard(home, "Shop", "PIN 1234")
            NewCard(old, "OldBank", "old pin")
            NewCard(old, "BankNotes", "nothing")
            ' The cards were encrypted while logged on. Searching their content now needs the key
            ' card again.
            Authentication.LogOff()

            Using window As New Window
                Desktop.OnShown(Of FindDialog)(Sub(f)
                                                   Desktop.Part(Of TextBox)(f, "FileNameText").Text = "Bank"
                                                   Desktop.Part(Of TextBox)(f, "ContentText").Text = "pin"
                                                   Desktop.Part(Of CheckBox)(f, "IncludeSubfoldersCheck").Checked = True
                                                   f.DialogResult = DialogResult.OK
                                               End Sub)
                ' Steps and answers are queued before the Find button is pressed. The message box
                ' gets Yes, then the log-on dialog gets the password.
                Desktop.Answer(DialogResult.Yes)
                Fill(Of AuthenticationDialog)("PasswordText", PASSWORD)
                window.Choose()
                window.Press("FindButton")

                Assert.That(Desktop.Done)
                ' The one message box is the log-on question, formatted with the searched name.
                Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0039", "Bank")}))
                Assert.That(Authentication.Authenticated)
                Assert.That(window.Nodes.Count, [Is].EqualTo(2))
                Assert.That(window.Nodes(1), [Is].InstanceOf(Of ExplorerSearchNode))
                ' Name "Bank" with content "pin", subfolders included: Bank and OldBank match.
                ' BankNotes lacks "pin" and Shop lacks the name. "PIN" matching "pin" shows
                ' content is compared without regard to case.
                Assert.That(Texts(window.Nodes(1)), [Is].EquivalentTo({"Bank", "OldBank"}))

                ' Selecting the results node makes SearchCloseMenu act on it. The count below
                ' shows the node is removed.
                window.Nodes(1).TreeView.SelectedNode = window.Nodes(1)
                window.Click("SearchCloseMenu")
                Assert.That(window.Nodes.Count, [Is].EqualTo(1))
            End Using
        End Sub

        <Test>
        Public Sub FoundCardsOfferNoNewCardAndResultsShowAfterTheHomeFolderIsSetAgain()
            Dim home As String = NewHome()
            NewCard(home, "Bank")
            Using window As New Window
                ' Two passes. The second runs Find again after the home folder was set anew.
                For Each time As Integer In {1, 2}
                    Fill(Of FindDialog)("FileNameText", "Bank")
                    window.Choose()
                    window.Click("EditFindMenu")
                    ' Two top nodes on the second pass show that setting the home folder removed
                    ' the first results node.
                    Assert.That(window.Nodes.Count, [Is].EqualTo(2))
                    Assert.That(Texts(window.Nodes(1)), [Is].EqualTo({"Bank"}))
                    If time = 2 Then Exit For

                    window.Nodes(1).TreeView.SelectedNode = window.Nodes(1).Nodes(0)
                    ' With a found card selected, both the New Card menu and the toolbar button
                    ' are disabled.
                    Assert.That(Desktop.Part(Of MenuItem)(window, "FileNewCardMenu").Enabled, [Is].False)
                    Assert.That(Desktop.Part(Of ToolBarButton)(window, "NewCardButton").Enabled, [Is].False)
                    window.Choose("Bank")
                    ' Selecting the same card in the home folder tree enables New Card again.
                    Assert.That(Desktop.Part(Of MenuItem)(window, "FileNewCardMenu").Enabled)

                    ' The home folder is set again to the same folder.
                    Fill(Of SetHomeFolderDialog)("HomeFolderText", home)
                    window.Click("ToolsSetHomeFolderMenu")
                Next
            End Using
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class SetHomeFolder

        <Test>
        Public Sub ToolsMenuStoresTheFolderAndRebuildsTheTree()
            ' The other folder lies inside the new home folder and is still empty apart from one
            ' card.
            Dim other As String = System.IO.Path.Combine(NewHome(), "Other")
            Directory.CreateDirectory(other)
            NewCard(other, "Notes")

            Using window As New Window
                Fill(Of SetHomeFolderDialog)("HomeFolderText", other)
                window.Click("ToolsSetHomeFolderMenu")
                ' The chosen folder is stored in the settings, and the tree's root is rebuilt on
                ' it.
                Assert.That(Settings.CurrentSettings.HomeFolder, [Is].EqualTo(other))
                Assert.That(PathOf(window.Nodes(0)), [Is].EqualTo(other))
                Assert.That(Texts(window.Nodes(0)), [Is].EqualTo({"Notes"}))
            End Using
        End Sub

        <Test>
        Public Sub AGoneHomeFolderIsReportedAndChosenAgainAtStart()
            Dim home As String = NewHome()
            NewCard(home, "Notes")
            ' The stored home folder no longer exists. The dialog step is queued before the
            ' window, because building the window reports this and asks for a folder.
            Settings.CurrentSettings.HomeFolder = System.IO.Path.Combine(home, "Gone")
            Fill(Of SetHomeFolderDialog)("HomeFolderText", home)

            Using window As New Window
                ' Exactly one message box is shown, and the folder given in the dialog replaces
                ' the stored one.
                Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0017")}))
                Assert.That(Settings.CurrentSettings.HomeFolder, [Is].EqualTo(home))
                Assert.That(PathOf(window.Nodes(0)), [Is].EqualTo(home))
                Assert.That(Texts(window.Nodes(0)), [Is].EqualTo({"Notes"}))
            End Using
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class SettingsKept

        <Test>
        Public Sub ChangedSettingsComeBackAfterExitAndANewStart()
            Dim home As String = NewHome()
            ' No Using block here: FileExitMenu itself ends and disposes the window.
            Dim window As New Window
            With Settings.CurrentSettings
                .LogOffTimeOut = 15
                .ShowTreeLines = False
                .LabelLocation = Settings.LabelLocationEnum.Above
                .ShowAuthentication = True
                .UseSystemLanguage = False
                .Language = Globalization.ApplicationLanguage.German
                .KeyCardPath = System.IO.Path.Combine(home, "Key.cck")
            End With
            window.Click("FileExitMenu")

            ' Load reads the settings back from the registry, so each value below must have been
            ' saved on exit.
            Settings.Load()
            With Settings.CurrentSettings
                Assert.That(.LogOffTimeOut, [Is].EqualTo(15))
                Assert.That(.ShowTreeLines, [Is].False)
                Assert.That(.LabelLocation, [Is].EqualTo(Settings.LabelLocationEnum.Above))
                Assert.That(.ShowAuthentication, [Is].True)
                Assert.That(.UseSystemLanguage, [Is].False)
                Assert.That(.Language, [Is].EqualTo(Globalization.ApplicationLanguage.German))
                Assert.That(.KeyCardPath, [Is].EqualTo(System.IO.Path.Combine(home, "Key.cck")))
                ' HomeFolder and ExecuteSetup were set by NewProfile, not in the With block, and
                ' are kept as well.
                Assert.That(.HomeFolder, [Is].EqualTo(home))
                Assert.That(.ExecuteSetup, [Is].False)
            End With
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class ExitProgram

        <Test>
        Public Sub FileExitSavesTheSettingsEmptiesTheClipboardAndDisposesTheWindow()
            Dim home As String = NewHome()
            Dim window As New Window
            ' The second argument keeps the text on the clipboard after the program exits, so only
            ' the exit handler can remove it.
            System.Windows.Forms.Clipboard.SetDataObject("PIN 4711", True)
            window.Click("FileExitMenu")

            Assert.That(window.IsDisposed)
            Assert.That(System.Windows.Forms.Clipboard.GetText(), [Is].Empty)
            ' The settings are read straight from the registry, which shows the exit wrote them.
            Dim key As Registry.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Jalmetra\CryptoCard")
            Assert.That(key, [Is].Not.Null)
            Assert.That(key.GetValue("HomeFolder"), [Is].EqualTo(home))
            key.Close()
        End Sub

    End Class

#End Region

#Region " Rules "

    ''' <summary>
    ''' Cut and copy only mark a card or folder; Paste does the move or copy.
    ''' </summary>
    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class ClipboardRules

        Protected _Home As String
        Protected _Window As Window

        <SetUp>
        Public Sub HomeWithACardAndTwoFolders()
            _Home = NewHome()
            Directory.CreateDirectory(System.IO.Path.Combine(_Home, "A"))
            Directory.CreateDirectory(System.IO.Path.Combine(_Home, "B"))
            NewCard(_Home, "Bank")
            ' The window is built after the folders and card exist, so its tree shows them.
            _Window = New Window
        End Sub

        <TearDown>
        Public Sub CloseWindow()
            ' Runs even when a test fails, so no window is left open for the next test.
            _Window.Dispose()
        End Sub

        Protected Function CardExists(ByVal ParamArray parts() As String) As Boolean
            ' The parts are joined under the home folder and ".ccd" is appended. For example,
            ' ("A", "Bank") gives A\Bank.ccd.
            Return File.Exists(System.IO.Path.Combine(_Home, System.IO.Path.Combine(parts)) & ".ccd")
        End Function

        <Test>
        Public Sub CutMovesNothingUntilPaste()
            _Window.Choose("Bank")
            _Window.Click("CardCutMenu")
            ' The cut alone leaves the file where it was.
            Assert.That(CardExists("Bank"))
            _Window.Choose("A")
            _Window.Click("EditPasteMenu")
            Assert.That(CardExists("A", "Bank"))
            Assert.That(CardExists("Bank"), [Is].False)
        End Sub

        <Test>
        Public Sub PasteWithNothingCutChangesNothing()
            _Window.Choose("Bank")
            _Window.Click("CardCutMenu")
            _Window.Choose("A")
            _Window.Click("EditPasteMenu")
            _Window.Choose("B")
            ' The first paste used up the cut, so this second paste into B must do nothing.
            _Window.Click("EditPasteMenu")
            Assert.That(CardExists("A", "Bank"))
            Assert.That(Directory.GetFiles(System.IO.Path.Combine(_Home, "B")), [Is].Empty)
            Assert.That(Texts(_Window.Choose("B")), [Is].Empty)
        End Sub

        <Test>
        Public Sub CopiedCardKeepsItsNameElsewhereAndStaysForTheNextPaste()
            _Window.Choose("Bank")
            _Window.Click("CardCopyMenu")
            _Window.Choose("A")
            _Window.Click("EditPasteMenu")
            _Window.Choose("B")
            ' A copy stays marked after a paste, so a second paste copies the card again under its
            ' own name.
            _Window.Click("EditPasteMenu")
            Assert.That(CardExists("Bank") AndAlso CardExists("A", "Bank") AndAlso CardExists("B", "Bank"))
            Assert.That(Texts(_Window.Choose("B")), [Is].EqualTo({"Bank"}))
        End Sub

    End Class

    ''' <summary>
    ''' Find on the root: a name part matches anywhere in the card's name, content matches any
    ''' field whatever its case.
    ''' </summary>
    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class FindRules

        Protected Function Found(ByVal name As String, ByVal content As String) As String()
            ' Each call builds its own window with subfolders off and returns the texts under the
            ' results node. The window is disposed when the call returns.
            Using window As New Window
                Desktop.OnShown(Of FindDialog)(Sub(f)
                                                   Desktop.Part(Of TextBox)(f, "FileNameText").Text = name
                                                   Desktop.Part(Of TextBox)(f, "ContentText").Text = content
                                                   Desktop.Part(Of CheckBox)(f, "IncludeSubfoldersCheck").Checked = False
                                                   f.DialogResult = DialogResult.OK
                                               End Sub)
                window.Choose()
                window.Click("EditFindMenu")
                Return Texts(window.Nodes(1))
            End Using
        End Function

        <SetUp>
        Public Sub HomeWithCards()
            Dim home As String = NewHome()
            ' Logged on, so the cards below are encrypted but their content can still be searched.
            LogOn()
            NewCard(home, "MyBank2", "My Secret PIN")
            NewCard(home, "Shop", "secret pin 2")
            NewCard(home, "Mail", "nothing")
            Directory.CreateDirectory(System.IO.Path.Combine(home, "Sub"))
            ' This card matches every query, but it lies in a subfolder, so it never appears while
            ' subfolders are off.
            NewCard(System.IO.Path.Combine(home, "Sub"), "Bank", "secret pin")
        End Sub

        <Test>
        Public Sub ContentMatchesWhateverItsCase()
            ' "SECRET pin" matches "My Secret PIN" and "secret pin 2", whatever their case. Mail's
            ' "nothing" does not match.
            Assert.That(Found("", "SECRET pin"), [Is].EquivalentTo({"MyBank2", "Shop"}))
        End Sub

        <Test>
        Public Sub NamePartMatchesAnywhereInTheNameWithoutOpeningCards()
            ' Logged off, so a search that opened encrypted cards would have to ask for the key
            ' card.
            Authentication.LogOff()
            Assert.That(Found("Bank", ""), [Is].EqualTo({"MyBank2"}))
            ' No message box, so a name-only search did not ask to log on.
            Assert.That(Desktop.Messages, [Is].Empty)
        End Sub

    End Class

#End Region

End Class
