Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Linq

''' <summary>
''' The jobs of the Tools and File menus beside the tree: 15 options, 16 set language, 18 check
''' for updates, 19 about, 20 text editing; and the rules of Settings, TextBoxSupport and
''' CommonDialog.
''' </summary>
Public Class ServiceTests

#Region " Jobs "

    ''' <summary>
    ''' Each fixture runs in a single-threaded apartment, which WinForms modal dialogs and the
    ''' system clipboard both require.
    ''' </summary>
    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class Options

        <Test>
        Public Sub ChangedOptionsApplyAtOnceAndAreKept()
            ExplorerTests.NewHome()
            Using window As New ExplorerTests.Window
                ' The handler is queued before the menu click because the click shows the dialog
                ' modally and returns only after it has closed.
                Desktop.OnShown(Of OptionsDialog)(Sub(f)
                                                      Desktop.Part(Of CheckBox)(f, "ShowTreeLinesCheck").Checked = False
                                                      Desktop.Part(Of RadioButton)(f, "LabelLocationAboveRadioButton").Checked = True
                                                      Desktop.Part(Of CheckBox)(f, "ShowAuthenticationCheck").Checked = True
                                                      Desktop.Part(Of CheckBox)(f, "LogOffOnPowerCheck").Checked = True
                                                      Desktop.Part(Of CheckBox)(f, "LogOffTimeOutCheck").Checked = True
                                                      Desktop.Part(Of TextBox)(f, "LogOffTimeOutText").Text = "5"
                                                      ' Setting DialogResult on a form shown modally
                                                      ' closes it, so this ends the dialog as if OK had
                                                      ' been pressed.
                                                      f.DialogResult = DialogResult.OK
                                                  End Sub)
                window.Click("ToolsOptionsMenu")
                ' The tree's ShowLines has already changed while the window is still open, so the
                ' option takes effect at once with no restart; the text "5" has also become the
                ' number 5.
                Assert.That(Desktop.Part(Of TreeView)(window, "Tree").ShowLines, [Is].False)
                Assert.That(Settings.CurrentSettings.LogOffTimeOut, [Is].EqualTo(5))
            End Using

            ' Reloading from storage checks that the five changed values were written out, not
            ' only held in memory by CurrentSettings.
            Settings.Load()
            With Settings.CurrentSettings
                Assert.That(.ShowTreeLines, [Is].False)
                Assert.That(.LabelLocation, [Is].EqualTo(Settings.LabelLocationEnum.Above))
                Assert.That(.ShowAuthentication, [Is].True)
                Assert.That(.LogOffOnPower, [Is].True)
                Assert.That(.LogOffTimeOut, [Is].EqualTo(5))
            End With
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class SetLanguage

        <Test>
        Public Sub ChoiceIsKeptRestartShutsDownAndItsStringsComeAtTheNextStart()
            ExplorerTests.NewHome()
            Dim window As New ExplorerTests.Window
            Try
                Desktop.OnShown(Of SetLanguageDialog)(Sub(f)
                                                          ' The test selects German by its enum value plus
                                                          ' one, so the combo's indexes are offset by one from
                                                          ' ApplicationLanguage.
                                                          Desktop.Part(Of ComboBox)(f, "LanguageCombo").SelectedIndex = 1 + CInt(Globalization.ApplicationLanguage.German)
                                                          f.DialogResult = DialogResult.OK
                                                      End Sub)
                ' Queues the Yes answer for the message box that comes after the dialog is
                ' accepted.
                Desktop.Answer(DialogResult.Yes)
                window.Click("ToolsSetLanguageMenu")
                ' Exactly one message was shown, and it is the restart prompt.
                Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("SetLanguageDialog.RestartMessage")}))
                ' After Yes the window must be disposed; the text explains a failure here.
                Assert.That(window.IsDisposed, "no shutdown was requested")

                ' The next start, as Main makes it.
                Settings.Load()
                ' The choice is kept as a fixed language, with the system-language flag switched
                ' off.
                Assert.That(Settings.CurrentSettings.UseSystemLanguage, [Is].False)
                Assert.That(Settings.CurrentSettings.Language, [Is].EqualTo(Globalization.ApplicationLanguage.German))
                Globalization.SetCurrentLanguage(Settings.CurrentSettings.Language)
                ' The German string appears only after SetCurrentLanguage, so the new language's
                ' strings come at the next start, not in the running window.
                Assert.That(ResourceManager.GetString("Explorer.FileMenu.Text"), [Is].EqualTo("Datei"))
            Finally
                ' English is restored so later tests that compare resource strings don't get
                ' German; the window is disposed here because it is not in a Using block.
                Globalization.SetCurrentLanguage(Globalization.ApplicationLanguage.English)
                window.Dispose()
            End Try
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class CheckForUpdates

        ''' <summary>
        ''' VersionLabel and NewsText of the next update dialog, which is then closed.
        ''' </summary>
        Protected Shared Function Answer(ByVal open As Action) As String()
            ' If no update dialog appears, shown stays Nothing and a caller indexing it fails.
            Dim shown() As String = Nothing
            Desktop.OnShown(Of CheckForUpdatesDialog)(Sub(f)
                                                          ' VersionLabel is fetched as a plain Control because
                                                          ' only its Text is read.
                                                          shown = {Desktop.Part(Of Windows.Forms.Control)(f, "VersionLabel").Text, Desktop.Part(Of TextBox)(f, "NewsText").Text}
                                                          f.DialogResult = DialogResult.OK
                                                      End Sub)
            ' open runs the menu or button synchronously, and the handler runs during it, so shown
            ' is filled by the time it returns.
            open()
            Return shown
        End Function

        <Test>
        Public Sub NewVersionAndDatedNewsFromTheServiceAndMessage0049WithoutIt()
            ExplorerTests.NewHome()
            ' Goes five directories up from the test assembly's folder to reach the repository
            ' root, where the stub service is built.
            Dim root As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetType(ServiceTests).Assembly.Location), "..", "..", "..", "..", ".."))
            Dim service As String = System.IO.Path.Combine(root, "stubs", "UpdateService", "bin", "Debug", "net48", "UpdateService.exe")
            ' Binding to port 0 lets the system pick a free port; the listener is stopped again so
            ' the stub can bind that port itself.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()

            ' Starts the stub under mono with the port as its only argument; the path is quoted in
            ' case it contains spaces.
            Dim server As Process = Process.Start(New ProcessStartInfo("mono", """" & service & """ " & port) With {.UseShellExecute = False})
            ' The default proxy is saved so the Finally block can put it back for other tests.
            Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
            Try
                ' Polls for up to ten seconds, trying to connect every 100 ms; once the deadline
                ' passes, the last SocketException is rethrown.
                Dim until As DateTime = DateTime.Now.AddSeconds(10)
                Do
                    Try
                        Using client As New TcpClient("127.0.0.1", port)
                        End Using
                        Exit Do
                    Catch ex As SocketException
                        If DateTime.Now > until Then Throw
                        Threading.Thread.Sleep(100)
                    End Try
                Loop
                ' Every web request now goes to the stub as its proxy, so the program's update
                ' request is answered by the stub whatever host it names.
                WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)

                Using window As New ExplorerTests.Window
                    Dim shown() As String = Answer(Sub() window.Press("CheckForUpdatesButton"))
                    ' With the service running, the version label shows Message.0047.
                    Assert.That(shown(0), [Is].EqualTo(ResourceManager.GetString("Message.0047")))
                    ' The expected news is read from the stub's own XML file beside its
                    ' executable, so the test follows whatever announcements it serves.
                    Dim news As XElement = XElement.Load(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(service), "JalmetraOnLine.xml"))
                    Dim items As List(Of XElement) = news.Descendants("announcement").ToList()
                    Assert.That(items, [Is].Not.Empty)
                    For Each item As XElement In items
                        ' Each date attribute is parsed as eight digits in yyyyMMdd order with the
                        ' invariant culture, then expected in the news as the current culture's
                        ' short date, " - ", and the announcement text.
                        Dim day As DateTime = DateTime.ParseExact(item.@date, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                        Assert.That(shown(1), [Does].Contain(day.ToString("d") & " - " & item.Value))
                    Next

                    ' Killing the stub and waiting for it to exit means the second request reaches
                    ' nothing through the proxy, which must give Message.0049.
                    server.Kill()
                    server.WaitForExit()
                    ' The second check goes through the File menu, so both entry points to the
                    ' update dialog are exercised.
                    shown = Answer(Sub() window.Click("FileCheckForUpdatesMenu"))
                    Assert.That(shown(0), [Is].EqualTo(ResourceManager.GetString("Message.0049")))
                End Using
            Finally
                ' The stub is killed only if it is still running, and the saved proxy is put back
                ' even when an assertion fails.
                If Not server.HasExited Then server.Kill()
                WebRequest.DefaultWebProxy = proxy
            End Try
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class About

        <Test>
        Public Sub LicenseButtonShowsTheLicenseAndBothLinksReachTheBrowser()
            ExplorerTests.NewHome()
            ' The browse count is taken first, so only the two links opened by this test are
            ' compared.
            Dim before As Integer = Desktop.BrowsedCount()
            Dim license As String = Nothing
            Desktop.OnShown(Of AboutDialog)(Sub(f)
                                                ' The license button opens LicenseDialog from inside
                                                ' this handler; the second queued handler,
                                                ' registered below, serves it. Registration order
                                                ' follows the order in which the dialogs appear.
                                                Desktop.Part(Of Button)(f, "LicenseButton").PerformClick()
                                                Desktop.Part(Of Button)(f, "HomePageButton").PerformClick()
                                                Desktop.Part(Of Button)(f, "PayPalButton").PerformClick()
                                                f.DialogResult = DialogResult.OK
                                            End Sub)
            Desktop.OnShown(Of LicenseDialog)(Sub(f)
                                                  license = Desktop.Part(Of TextBox)(f, "LicenseText").Text
                                                  f.DialogResult = DialogResult.OK
                                              End Sub)
            Using window As New ExplorerTests.Window
                window.Click("FileAboutMenu")
            End Using

            ' Done confirms that both queued handlers were used.
            Assert.That(Desktop.Done)
            Assert.That(license, [Is].EqualTo(ResourceManager.GetString("LicenseDialog.License.Text")))
            ' EquivalentTo ignores order. The home page button's own text serves as its address,
            ' while the other link comes from a separate URL resource.
            Assert.That(Desktop.Browsed(before, 2), [Is].EquivalentTo({ResourceManager.GetString("AboutDialog.HomePageButton.Text"), ResourceManager.GetString("AboutDialog.PayPalButton.URL")}))
        End Sub

    End Class

    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class TextEditing

        ''' <summary>
        ''' These are indexes into the text box's context menu items; index 4 is not used by these
        ''' tests.
        ''' </summary>
        Protected Const CUT As Integer = 0
        Protected Const COPY As Integer = 1
        Protected Const PASTE As Integer = 2
        Protected Const DELETE As Integer = 3
        Protected Const SELECT_ALL As Integer = 5

        ''' <summary>
        ''' An item of the context menu that the dialog gave the text box.
        ''' </summary>
        Protected Shared Sub Use(ByVal box As TextBox, ByVal item As Integer)
            ' The click happens only when the box carries the program's TextBoxContextMenu;
            ' otherwise nothing happens and the missing menu shows up as failed assertions.
            If TypeOf box.ContextMenu Is TextBoxContextMenu Then box.ContextMenu.MenuItems(item).PerformClick()
        End Sub

        <Test>
        Public Sub ContextMenuEditsThroughTheSystemClipboardAndCopiesFromAReadOnlyField()
            Dim home As String = ExplorerTests.NewHome()
            Dim seen As New List(Of String)
            Desktop.OnShown(Of CreateKeyCardDialog)(Sub(f)
                                                        Dim folder As TextBox = Desktop.Part(Of TextBox)(f, "KeyCardFolderText")
                                                        Dim title As TextBox = Desktop.Part(Of TextBox)(f, "KeyCardTitleText")
                                                        title.Text = "Bank"
                                                        Use(folder, SELECT_ALL)
                                                        Use(folder, COPY)
                                                        ' The folder box holds the path returned by NewHome,
                                                        ' so the copied text must equal home, the first
                                                        ' expected value.
                                                        seen.Add(System.Windows.Forms.Clipboard.GetText())
                                                        Use(title, SELECT_ALL)
                                                        Use(title, CUT)
                                                        ' Cut leaves "Bank" on the clipboard and an empty
                                                        ' box, which gives "Bank|".
                                                        seen.Add(System.Windows.Forms.Clipboard.GetText() & "|" & title.Text)
                                                        Use(title, PASTE)
                                                        ' Two pastes into the empty box give "BankBank"; the
                                                        ' caret is then placed at 4, between the two copies.
                                                        Use(title, PASTE)
                                                        title.Select(4, 0)
                                                        ' Passing True to SetDataObject keeps the text on
                                                        ' the clipboard after the program exits; pasting " &
                                                        ' " at position 4 gives "Bank & Bank".
                                                        System.Windows.Forms.Clipboard.SetDataObject(" & ", True)
                                                        Use(title, PASTE)
                                                        seen.Add(title.Text)
                                                        Use(title, SELECT_ALL)
                                                        Use(title, DELETE)
                                                        ' Select all followed by delete must leave the box
                                                        ' empty, the last expected value "".
                                                        seen.Add(title.Text)
                                                        f.DialogResult = DialogResult.Cancel
                                                    End Sub)
            ' ExecuteDialog shows the dialog, the queued handler runs its edits, and Cancel closes
            ' it.
            Using dialog As New CreateKeyCardDialog
                dialog.ExecuteDialog()
            End Using

            Assert.That(seen, [Is].EqualTo({home, "Bank|", "Bank & Bank", ""}))
        End Sub

        <Test>
        Public Sub PasteTakesAnotherProgramsTextAfterTheProgramsOwnCopy()
            ExplorerTests.NewHome()
            Dim pasted As String = Nothing
            Desktop.OnShown(Of CreateKeyCardDialog)(Sub(f)
                                                        Dim title As TextBox = Desktop.Part(Of TextBox)(f, "KeyCardTitleText")
                                                        title.Text = "Bank"
                                                        Use(title, SELECT_ALL)
                                                        Use(title, COPY)
                                                        ' The wait gives the program's copy time to reach
                                                        ' the clipboard before xclip takes it over.
                                                        Desktop.Wait(100)
                                                        ' Then another program (xclip, kept in the foreground) takes the clipboard.
                                                        Using xclip As New Diagnostics.Process
                                                            ' xclip reads the text from its standard input and
                                                            ' stays in the foreground serving the clipboard; its
                                                            ' error stream is redirected so the test can wait on
                                                            ' it.
                                                            xclip.StartInfo = New Diagnostics.ProcessStartInfo("xclip", "-i -quiet -selection clipboard") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True}
                                                            xclip.Start()
                                                            Try
                                                                xclip.StandardInput.Write("other")
                                                                xclip.StandardInput.Close()
                                                                ' Reading one line from xclip's error stream blocks
                                                                ' until xclip writes it, so the paste runs only
                                                                ' after that.
                                                                xclip.StandardError.ReadLine()
                                                                Use(title, PASTE)
                                                            Finally
                                                                ' xclip keeps running while it holds the clipboard,
                                                                ' so it is killed if it has not exited.
                                                                If Not xclip.HasExited Then xclip.Kill()
                                                            End Try
                                                        End Using
                                                        pasted = title.Text
                                                        f.DialogResult = DialogResult.Cancel
                                                    End Sub)
            Using dialog As New CreateKeyCardDialog
                dialog.ExecuteDialog()
            End Using

            Assert.That(pasted, [Is].EqualTo("other"))
        End Sub

    End Class

#End Region

#Region " Rules "

    ''' <summary>
    ''' Settings are stored through the program's Registry class; numbers and flags as DWORDs.
    ''' </summary>
    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class SettingsRules

        <SetUp>
        Public Sub EmptyProfile()
            ' Every test starts from a new, empty profile, so nothing saved by an earlier test is
            ' loaded.
            Desktop.NewProfile()
        End Sub

        <Test>
        Public Sub AnEmptyProfileGivesTheDefaultsAndRunsTheSetup()
            ' Loading an empty profile must give the defaults, including a request to run the
            ' setup.
            Settings.Load()
            With Settings.CurrentSettings
                Assert.That(.ExecuteSetup, [Is].True)
                Assert.That(.HomeFolder, [Is].EqualTo(Application.DefaultHomeFolder))
                Assert.That(.UseSystemLanguage, [Is].True)
                Assert.That(.ShowTreeLines, [Is].True)
                Assert.That(.LogOffTimeOut, [Is].EqualTo(0))
                Assert.That(.KeyCardPath, [Is].Empty)
            End With
        End Sub

        <Test>
        Public Sub NumbersAndFlagsAreStoredAsDWordsAndComeBack()
            ' The values are changed in memory and written only by Save.
            Settings.CurrentSettings.LogOffTimeOut = 30
            Settings.CurrentSettings.ShowTreeLines = False
            Settings.CurrentSettings.LabelLocation = Settings.LabelLocationEnum.Beside
            Settings.Save()

            ' The raw stored values are read back directly: 30 must be the unsigned 30UI, and the
            ' flag False must be 0UI.
            Dim key As Registry.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Jalmetra\CryptoCard")
            Assert.That(key.GetValue("LogOffTimeOut"), [Is].TypeOf(Of UInteger)().And.EqualTo(30UI))
            Assert.That(key.GetValue("ShowTreeLines"), [Is].TypeOf(Of UInteger)().And.EqualTo(0UI))
            key.Close()
            Settings.Load()
            Assert.That(Settings.CurrentSettings.LogOffTimeOut, [Is].EqualTo(30))
            Assert.That(Settings.CurrentSettings.ShowTreeLines, [Is].False)
            Assert.That(Settings.CurrentSettings.LabelLocation, [Is].EqualTo(Settings.LabelLocationEnum.Beside))
        End Sub

        <Test>
        Public Sub ANegativeNumberComesBackAfterLoad()
            ' -1 stored as an unsigned DWORD has the bit pattern of 4294967295, so Load must turn
            ' it back into -1.
            Settings.CurrentSettings.LogOffTimeOut = -1
            Settings.Save()
            Settings.Load()
            Assert.That(Settings.CurrentSettings.LogOffTimeOut, [Is].EqualTo(-1))
        End Sub

    End Class

    ''' <summary>
    ''' The caret rules that the keypad and the context menus rely on.
    ''' </summary>
    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class TextBoxSupportRules

        ''' <summary>
        ''' A new box is made before each test and disposed after it, so no text or selection
        ''' carries over.
        ''' </summary>
        Protected _Box As TextBox

        <SetUp>
        Public Sub NewBox()
            _Box = New TextBox
        End Sub

        <TearDown>
        Public Sub DisposeBox()
            _Box.Dispose()
        End Sub

        ''' <summary>
        ''' A length of 0 leaves a plain caret at start with nothing selected.
        ''' </summary>
        Protected Sub Place(ByVal text As String, ByVal start As Integer, Optional ByVal length As Integer = 0)
            _Box.Text = text
            _Box.Select(start, length)
        End Sub

        <Test>
        Public Sub InsertGoesAtTheCaretAndMovesIt()
            Place("abc", 1)
            ' "abc" with the caret at 1 becomes "aXYbc", and the caret moves past the insert to 1
            ' + 2 = 3.
            TextBoxSupport.TextBoxInsert(_Box, "XY")
            Assert.That(_Box.Text, [Is].EqualTo("aXYbc"))
            Assert.That(_Box.SelectionStart, [Is].EqualTo(3))
        End Sub

        <Test>
        Public Sub InsertReplacesTheSelection()
            ' The selection from 1 with length 2 covers "bc", which "Z" replaces to give "aZd".
            Place("abcd", 1, 2)
            TextBoxSupport.TextBoxInsert(_Box, "Z")
            Assert.That(_Box.Text, [Is].EqualTo("aZd"))
        End Sub

        <Test>
        Public Sub BackSpaceAtTheStartRemovesNothing()
            ' With the caret at 0 there is no character before it, so text and caret stay as they
            ' are.
            Place("abc", 0)
            TextBoxSupport.TextBoxBackSpace(_Box)
            Assert.That(_Box.Text, [Is].EqualTo("abc"))
            Assert.That(_Box.SelectionStart, [Is].EqualTo(0))
        End Sub

        <Test>
        Public Sub BackSpaceRemovesTheCharacterBeforeTheCaret()
            ' With the caret at 2, the "b" at index 1 is removed and the caret steps back to 1.
            Place("abcd", 2)
            TextBoxSupport.TextBoxBackSpace(_Box)
            Assert.That(_Box.Text, [Is].EqualTo("acd"))
            Assert.That(_Box.SelectionStart, [Is].EqualTo(1))
        End Sub

        <Test>
        Public Sub BackSpaceRemovesTheSelectionAndKeepsTheCaretAtItsStart()
            ' With a selection, only the selected "bc" is removed and the caret stays at its
            ' start, 1, with no extra character deleted.
            Place("abcd", 1, 2)
            TextBoxSupport.TextBoxBackSpace(_Box)
            Assert.That(_Box.Text, [Is].EqualTo("ad"))
            Assert.That(_Box.SelectionStart, [Is].EqualTo(1))
        End Sub

    End Class

    ''' <summary>
    ''' OK goes through AcceptingDialog, which may keep the dialog open; Cancel closes it without
    ''' DialogAccepted.
    ''' </summary>
    <TestFixture, Apartment(Threading.ApartmentState.STA)>
    Public Class CommonDialogRules

        <SetUp>
        Public Sub EmptyProfile()
            Desktop.NewProfile()
        End Sub

        <Test>
        Public Sub ARefusedAcceptKeepsTheDialogOpen()
            ' Both fields empty: refused with Message.0038. The next step is queued only then, so
            ' it reaches the dialog after the message box, not while it is open.
            Desktop.OnShown(Of FindDialog)(Sub(f)
                                               ' OK with both fields still empty is refused, so the
                                               ' dialog stays open and the Fill step is queued only
                                               ' from inside this handler.
                                               f.DialogResult = DialogResult.OK
                                               ExplorerTests.Fill(Of FindDialog)("FileNameText", "Bank")
                                           End Sub)
            Using dialog As New FindDialog
                ' ExecuteDialog returns True only after the second, filled attempt is accepted,
                ' and the entered name is then available.
                Assert.That(dialog.ExecuteDialog(Nothing), [Is].True)
                Assert.That(dialog.FileName, [Is].EqualTo("Bank"))
            End Using
            ' Done shows the queued Fill step was used, and only the refusal message was shown.
            Assert.That(Desktop.Done)
            Assert.That(Desktop.Messages, [Is].EqualTo({ResourceManager.GetString("Message.0038")}))
        End Sub

        <Test>
        Public Sub CancelRaisesNoDialogAccepted()
            ' The edit is made and then cancelled, so ExecuteDialog returns False and Name keeps
            ' "Bank".
            Desktop.OnShown(Of RenameDialog)(Sub(f)
                                                 Desktop.Part(Of TextBox)(f, "NameText").Text = "Visa"
                                                 f.DialogResult = DialogResult.Cancel
                                             End Sub)
            Using dialog As New RenameDialog With {.Name = "Bank"}
                Assert.That(dialog.ExecuteDialog(Nothing), [Is].False)
                Assert.That(dialog.Name, [Is].EqualTo("Bank"))
            End Using
        End Sub

    End Class

#End Region

End Class
