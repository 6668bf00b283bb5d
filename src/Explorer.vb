Option Strict On
Option Explicit On 

Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' Main form. The tree holds one root node for the home folder and, after a search, one search
''' results node beside it. UpdateExplorer switches menu items, toolbar buttons and the context
''' menu according to the type of the selected node.
''' </summary>
Public Class Explorer

#Region " Fields "

  ''' <summary>
  ''' Nothing while no search results are shown. Otherwise it is the top-level results node, which
  ''' each find clears and refills instead of adding another.
  ''' </summary>
  Protected _CurrentSearchNode As ExplorerSearchNode

#End Region

#Region " Constructors "

  Public Sub New()

    MyBase.New()

    Me.Icon = ResourceManager.GetIcon("CryptoCard.ico")
    Me.Text = Application.ProductName      ' Set the text on the form.

    ' Order matters. The image lists must exist before CreateTree and CreateToolBar assign them.
    ' CreateTree, CreateSIP and CreateMenu must run before UpdateLayout, UpdateExplorer and the
    ' tracking below, which use their fields.
    CreateImageListControls()      ' Create the image list control used by both the tree view and the toolbar.
    CreateTree()                   ' Create the tree view control.
    CreateSIP()                    ' Create the SIP control.
    CreateMenu()                   ' Create the menu control.
    CreateToolBar()                ' Create the tool bar control.
    InitializeComponent()

    ' Start the form tracker.
    FormTracker.Track(Me)          ' Start tracking this form.
    ' The context menus are tracked on their own; the Dispose override releases them before the
    ' form.
    FormTracker.Track(FolderContextMenu)     ' Track the folder context menu for disposal.
    FormTracker.Track(CardContextMenu)       ' Track the card context menu for disposal.
    FormTracker.Track(SearchContextMenu)     ' Track the search context menu for disposal.

    ' Hook the authentication changed event.
    AddHandler Authentication.AuthenticationChanged, AddressOf AuthenticationChangedHandler
    ' The first-run setup may have logged on before this form existed.
    AuthenticationChangedHandler()

    ' Hook the power on event.
    AddHandler PowerTracker.PowerOn, AddressOf PowerOnHandler

    ' Hook the time-out event.
    AddHandler TimeOutTracker.TimeOut, AddressOf TimeOutHandler

    ' Initialize settings.
    Tree.ShowLines = Settings.CurrentSettings.ShowTreeLines    ' Set the option.

    ' Finish layout of the form.
    Jalmetra.CryptoCard.SIP.Hide()        ' Hide the SIP by default.
    ' Nothing is selected yet, so this call disables the selection-dependent commands until the
    ' tree is built.
    UpdateLayout()    ' Update the size of the treeview.
    UpdateExplorer()  ' Call explorer update to reset the menus and toolbar to default.
    ' The form is shown before the home folder is checked, so the error message and the home
    ' folder dialog below have a visible owner.
    Me.Show()         ' Show the form.

    ' Ensure that the home folder is set.
    EnsureHomeFolder()

    ' Create the home explorer folder.
    CreateHomeExplorerFolder()

    ' Covers both outcomes of CreateHomeExplorerFolder. With the root selected, the folder
    ' commands are on; if the home folder could not be opened, nothing is selected and they stay
    ' off.
    UpdateExplorer()  ' Call explorer update to reset the menus and toolbar to default.
    Tree.Focus()      ' Set the focus to the tree control.

  End Sub

#End Region

#Region " Methods "

#Region " Menu Creation "

  ''' <summary>
  ''' Assigning the WithEvents fields is what attaches the Handles-clause Click handlers below. A
  ''' menu item held only in a local variable would have no handler.
  ''' </summary>
  Protected Sub CreateMenu()
    ' Create the main menu (this is the top level).
    MainMenu = New MainMenu()

    ' Create the top level menu items.
    FileMenu = New MenuItem()
    EditMenu = New MenuItem()
    ToolsMenu = New MenuItem()

    ' Create the secondary menu items.
    FileNewCardMenu = New MenuItem
    FileNewFolderMenu = New MenuItem
    FileCheckForUpdatesMenu = New MenuItem
    FileAboutMenu = New MenuItem
    FileExitMenu = New MenuItem

    EditCutMenu = New MenuItem
    EditCopyMenu = New MenuItem
    EditPasteMenu = New MenuItem
    EditDeleteMenu = New MenuItem
    EditFindMenu = New MenuItem

    ToolsSetLanguageMenu = New MenuItem
    ToolsSetHomeFolderMenu = New MenuItem
    ToolsCreateKeyCardMenu = New MenuItem
    ToolsUpgradeKeyCardMenu = New MenuItem
    ToolsChangePasswordMenu = New MenuItem
    ToolsOptionsMenu = New MenuItem

    ' Configure the menu text strings.
    FileMenu.Text = ResourceManager.GetString("Explorer.FileMenu.Text")
    EditMenu.Text = ResourceManager.GetString("Explorer.EditMenu.Text")
    ToolsMenu.Text = ResourceManager.GetString("Explorer.ToolsMenu.Text")

    FileNewCardMenu.Text = ResourceManager.GetString("Explorer.FileNewCardMenu.Text")
    FileNewFolderMenu.Text = ResourceManager.GetString("Explorer.FileNewFolderMenu.Text")
    FileCheckForUpdatesMenu.Text = ResourceManager.GetString("Explorer.FileCheckForUpdatesMenu.Text")
    FileAboutMenu.Text = ResourceManager.GetString("Explorer.FileAboutMenu.Text")
    FileExitMenu.Text = ResourceManager.GetString("Explorer.FileExitMenu.Text")

    EditCutMenu.Text = ResourceManager.GetString("Explorer.EditCutMenu.Text")
    EditCopyMenu.Text = ResourceManager.GetString("Explorer.EditCopyMenu.Text")
    EditPasteMenu.Text = ResourceManager.GetString("Explorer.EditPasteMenu.Text")
    EditDeleteMenu.Text = ResourceManager.GetString("Explorer.EditDeleteMenu.Text")
    EditFindMenu.Text = ResourceManager.GetString("Explorer.EditFindMenu.Text")

    ToolsSetLanguageMenu.Text = ResourceManager.GetString("Explorer.ToolsSetLanguageMenu.Text")
    ToolsSetHomeFolderMenu.Text = ResourceManager.GetString("Explorer.ToolsSetHomeFolderMenu.Text")
    ToolsCreateKeyCardMenu.Text = ResourceManager.GetString("Explorer.ToolsCreateKeyCardMenu.Text")
    ToolsUpgradeKeyCardMenu.Text = ResourceManager.GetString("Explorer.ToolsUpgradeKeyCardMenu.Text")
    ToolsChangePasswordMenu.Text = ResourceManager.GetString("Explorer.ToolsChangePasswordMenu.Text")
    ToolsOptionsMenu.Text = ResourceManager.GetString("Explorer.ToolsOptionsMenu.Text")

    ' Assemble the file menu.
    FileMenu.MenuItems.Add(FileNewCardMenu)
    FileMenu.MenuItems.Add(CreateSeparatorMenu)
    FileMenu.MenuItems.Add(FileNewFolderMenu)
    FileMenu.MenuItems.Add(CreateSeparatorMenu)
    FileMenu.MenuItems.Add(FileCheckForUpdatesMenu)
    FileMenu.MenuItems.Add(CreateSeparatorMenu)
    FileMenu.MenuItems.Add(FileAboutMenu)
    FileMenu.MenuItems.Add(CreateSeparatorMenu)
    FileMenu.MenuItems.Add(FileExitMenu)

    EditMenu.MenuItems.Add(EditCutMenu)
    EditMenu.MenuItems.Add(EditCopyMenu)
    EditMenu.MenuItems.Add(EditPasteMenu)
    EditMenu.MenuItems.Add(CreateSeparatorMenu)
    EditMenu.MenuItems.Add(EditDeleteMenu)
    EditMenu.MenuItems.Add(CreateSeparatorMenu)
    EditMenu.MenuItems.Add(EditFindMenu)

    ToolsMenu.MenuItems.Add(ToolsSetLanguageMenu)
    ToolsMenu.MenuItems.Add(CreateSeparatorMenu)
    ToolsMenu.MenuItems.Add(ToolsSetHomeFolderMenu)
    ToolsMenu.MenuItems.Add(CreateSeparatorMenu)
    ToolsMenu.MenuItems.Add(ToolsCreateKeyCardMenu)
    ToolsMenu.MenuItems.Add(ToolsUpgradeKeyCardMenu)
    ToolsMenu.MenuItems.Add(CreateSeparatorMenu)
    ToolsMenu.MenuItems.Add(ToolsChangePasswordMenu)
    ToolsMenu.MenuItems.Add(CreateSeparatorMenu)
    ToolsMenu.MenuItems.Add(ToolsOptionsMenu)

    ' Assemble the whole menu.
    MainMenu.MenuItems.Add(FileMenu)
    MainMenu.MenuItems.Add(EditMenu)
    MainMenu.MenuItems.Add(ToolsMenu)

    ' Set the menu.
    Menu = MainMenu

    ' Create the context menus.
    FolderContextMenu = New ContextMenu()
    CardContextMenu = New ContextMenu()
    SearchContextMenu = New ContextMenu()

    ' Create the menu items for the folder context menu.
    FolderNewCardMenu = New MenuItem
    FolderNewFolderMenu = New MenuItem
    FolderRenameMenu = New MenuItem
    FolderCutMenu = New MenuItem
    FolderPasteMenu = New MenuItem
    FolderDeleteMenu = New MenuItem

    ' Create the menu items for the card context menu.
    CardOpenMenu = New MenuItem
    CardEditMenu = New MenuItem
    CardRenameMenu = New MenuItem
    CardCutMenu = New MenuItem
    CardCopyMenu = New MenuItem
    CardDeleteMenu = New MenuItem

    ' Create the menu items for the search context menu.
    SearchCloseMenu = New MenuItem

    ' Set the text resource for the folder context menu items.
    FolderNewCardMenu.Text = ResourceManager.GetString("Explorer.FolderNewCardMenu.Text")
    FolderNewFolderMenu.Text = ResourceManager.GetString("Explorer.FolderNewFolderMenu.Text")
    FolderRenameMenu.Text = ResourceManager.GetString("Explorer.FolderRenameMenu.Text")
    FolderCutMenu.Text = ResourceManager.GetString("Explorer.FolderCutMenu.Text")
    FolderPasteMenu.Text = ResourceManager.GetString("Explorer.FolderPasteMenu.Text")
    FolderDeleteMenu.Text = ResourceManager.GetString("Explorer.FolderDeleteMenu.Text")

    ' Set the text resource for the card context menu items.
    CardOpenMenu.Text = ResourceManager.GetString("Explorer.CardOpenMenu.Text")
    CardEditMenu.Text = ResourceManager.GetString("Explorer.CardEditMenu.Text")
    CardRenameMenu.Text = ResourceManager.GetString("Explorer.CardRenameMenu.Text")
    CardCutMenu.Text = ResourceManager.GetString("Explorer.CardCutMenu.Text")
    CardCopyMenu.Text = ResourceManager.GetString("Explorer.CardCopyMenu.Text")
    CardDeleteMenu.Text = ResourceManager.GetString("Explorer.CardDeleteMenu.Text")

    ' Set the text resource for the search context menu items.
    SearchCloseMenu.Text = ResourceManager.GetString("Explorer.SearchCloseMenu.Text")

    ' Create the folder menu.
    FolderContextMenu.MenuItems.Add(FolderNewCardMenu)
    FolderContextMenu.MenuItems.Add(FolderNewFolderMenu)
    FolderContextMenu.MenuItems.Add(CreateSeparatorMenu)
    FolderContextMenu.MenuItems.Add(FolderRenameMenu)
    FolderContextMenu.MenuItems.Add(CreateSeparatorMenu)
    FolderContextMenu.MenuItems.Add(FolderCutMenu)
    FolderContextMenu.MenuItems.Add(FolderPasteMenu)
    FolderContextMenu.MenuItems.Add(CreateSeparatorMenu)
    FolderContextMenu.MenuItems.Add(FolderDeleteMenu)

    ' Create the card menu.
    CardContextMenu.MenuItems.Add(CardOpenMenu)
    CardContextMenu.MenuItems.Add(CardEditMenu)
    CardContextMenu.MenuItems.Add(CreateSeparatorMenu)
    CardContextMenu.MenuItems.Add(CardRenameMenu)
    CardContextMenu.MenuItems.Add(CreateSeparatorMenu)
    CardContextMenu.MenuItems.Add(CardCutMenu)
    CardContextMenu.MenuItems.Add(CardCopyMenu)
    CardContextMenu.MenuItems.Add(CreateSeparatorMenu)
    CardContextMenu.MenuItems.Add(CardDeleteMenu)

    ' Create the search menu.
    SearchContextMenu.MenuItems.Add(SearchCloseMenu)
  End Sub

#End Region ' End Menu Creation.

#Region " Tool Bar Creation "

  Protected Sub CreateSIP()
    ' Create the SIP; its enabled changed event is handled by SIP_EnabledChanged.
    Me.SIP = New InputPanel
  End Sub

  ''' <summary>
  ''' Text "-" makes a separator line. A new item is needed for each use, because one MenuItem
  ''' instance cannot be placed in several menus.
  ''' </summary>
  Protected Function CreateSeparatorMenu() As MenuItem
    CreateSeparatorMenu = New MenuItem With _
      {
        .Text = "-"
      }
  End Function


  ''' <summary>
  ''' Toolbar indexes 0-3 are set in CreateToolBar, and tree indexes 0-3 are the fixed icons
  ''' below. Adding or reordering images here shifts those indexes.
  ''' </summary>
  Protected Sub CreateImageListControls()
    ' Create the image list controls.
    ToolBarImageList = New ImageList
    ToolBarImageList.ImageSize = New Size(16, 16)
    TreeImageList = New ImageList
    TreeImageList.ImageSize = New Size(16, 16)

    ' Add the images we want to use on the toolbar.
    ToolBarImageList.Images.Add(ResourceManager.GetIcon("NewCard.ico"))
    ToolBarImageList.Images.Add(ResourceManager.GetIcon("Find.ico"))
    ToolBarImageList.Images.Add(ResourceManager.GetIcon("Key.ico"))
    ToolBarImageList.Images.Add(ResourceManager.GetIcon("CheckForUpdates.ico"))

    ' Add the images we want to use in the treeview.
    TreeImageList.Images.Add(ResourceManager.GetIcon("Home.ico"))          ' Index 0
    TreeImageList.Images.Add(ResourceManager.GetIcon("ClosedFolder.ico"))  ' Index 1
    TreeImageList.Images.Add(ResourceManager.GetIcon("OpenedFolder.ico"))  ' Index 2
    TreeImageList.Images.Add(ResourceManager.GetIcon("SearchResults.ico")) ' Index 3
    ' The template images are added after the fixed images.
    Dim Template As Template
    ' Templates take the indexes after the four fixed icons. Images.Count - 1 right after the
    ' add is the new index, so the first template gets 4 and the second 5.
    For Each Template In Application.TemplateBuffer.TemplateIndex
      TreeImageList.Images.Add(Template.Icon)
      Template.ImageIndex = TreeImageList.Images.Count - 1
    Next
  End Sub

  Protected Sub CreateToolBar()

    ' Create the toolbar and add it to the form.
    ToolBar = New ToolBar()
    Me.Controls.Add(ToolBar)

    ' Assign the image list to the toolbar.
    ToolBar.ImageList = ToolBarImageList

    ' Create the image controls.
    NewCardButton = New ToolBarButton
    FindButton = New ToolBarButton
    AuthenticateButton = New ToolBarButton
    CheckForUpdatesButton = New ToolBarButton

    ' Set the image controls.
    NewCardButton.ImageIndex = 0
    FindButton.ImageIndex = 1
    AuthenticateButton.ImageIndex = 2
    CheckForUpdatesButton.ImageIndex = 3

    ' Add the buttons to the toolbar.
    ToolBar.Buttons.Add(NewCardButton)
    ToolBar.Buttons.Add(FindButton)
    ToolBar.Buttons.Add(AuthenticateButton)
    ToolBar.Buttons.Add(CheckForUpdatesButton)

    ' The toolbar takes the top of the client area, so the tree starts below it.
    Tree.Top = ToolBar.Height
  End Sub

#End Region ' End tool Bar Creation.

#Region " Treeview Creation "

  Protected Sub CreateTree()
    ' Placed at the top-left of the client area; UpdateLayout sets its size.
    Tree = New TreeView With {.Location = New Point With {.X = 0, .Y = 0}}
    ApplicationStyleSheet.ApplyStyle(Tree)
    Tree.ShowRootLines = False
    Tree.ShowLines = Settings.CurrentSettings.ShowTreeLines
    Tree.ImageList = TreeImageList
    Me.Controls.Add(Tree)
  End Sub

#End Region ' End treeview Creation.

#Region " Form Resize "

  ''' <summary>
  ''' Disposing runs the Dispose override, which releases the trackers, saves the settings and
  ''' empties the system clipboard.
  ''' </summary>
  Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
    Me.Dispose()
  End Sub

  Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
    MyBase.OnResize(e)
    UpdateLayout()
  End Sub

#End Region ' End form resize code.

#Region " Menu Handlers "

  Protected Sub FileNewCardMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FileNewCardMenu.Click
    ShowCreateCardDialog()
  End Sub

  Protected Sub FileNewFolderMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FileNewFolderMenu.Click
    ' Get the selected node (this will be the parent).
    Dim selectedFolder As ExplorerFolder = CType(Tree.SelectedNode, ExplorerFolder)
    CreateFolder(selectedFolder)
  End Sub

  Protected Sub FileAboutMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileAboutMenu.Click
    ShowAboutDialog()
  End Sub

  Protected Sub FileCheckForUpdatesMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileCheckForUpdatesMenu.Click
    ShowCheckForUpdatesDialog()
  End Sub

  Protected Sub FileExitMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileExitMenu.Click
    ' Dispose runs the cleanup in the Dispose override (trackers, settings save, clipboard)
    ' before the form closes.
    Me.Dispose()
    Me.Close()
  End Sub

  Protected Sub EditCutMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCutMenu.Click
    ' Dispatches on the node type; with nothing selected, neither branch runs.
    Cut(CType(Tree.SelectedNode, ExplorerFileSystemNode))
  End Sub

  Protected Sub EditCopyMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCopyMenu.Click
    CopyFile(CType(Tree.SelectedNode, ExplorerFile))
  End Sub

  Protected Sub EditPasteMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditPasteMenu.Click
    ' Paste is enabled only while a folder is selected, so the cast holds.
    Paste(CType(Tree.SelectedNode, ExplorerFolder))
  End Sub

  Protected Sub EditDeleteMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditDeleteMenu.Click
    Delete(CType(Tree.SelectedNode, ExplorerFileSystemNode))
  End Sub

  Protected Sub EditFindMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditFindMenu.Click
    ShowFindDialog()
  End Sub

  Protected Sub ToolsSetLanguageMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolsSetLanguageMenu.Click
    ShowSetLanguageDialog()
  End Sub

  Protected Sub ToolsSetHomeFolderMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolsSetHomeFolderMenu.Click
    SetHomeFolder()
  End Sub

  Protected Sub ToolsCreateKeyCardMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolsCreateKeyCardMenu.Click
    ShowCreateKeyCardDialog()
  End Sub

  Protected Sub ToolsUpgradeKeyCardMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolsUpgradeKeyCardMenu.Click
    ShowUpgradeKeyCardDialog()
  End Sub

  Protected Sub ToolsChangePasswordMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolsChangePasswordMenu.Click
    ShowChangePasswordDialog()
  End Sub

  Protected Sub ToolsOptionsMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolsOptionsMenu.Click
    ShowOptionsDialog()
  End Sub

#End Region ' End menu handlers.

#Region " Context Menu Handlers "

  Protected Sub FolderNewCardMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderNewCardMenu.Click
    ShowCreateCardDialog()
  End Sub

  Protected Sub FolderNewFolderMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderNewFolderMenu.Click
    ' Get the selected node (this will be the parent).
    Dim selectedFolder As ExplorerFolder = CType(Tree.SelectedNode, ExplorerFolder)
    CreateFolder(selectedFolder)
  End Sub

  ''' <summary>
  ''' Folder context items are reached only through FolderContextMenu, which UpdateExplorer
  ''' attaches only while a folder is selected, so these casts hold.
  ''' </summary>
  Protected Sub FolderRenameMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderRenameMenu.Click
    Dim selectedFolder As ExplorerFolder = CType(Tree.SelectedNode, ExplorerFolder)
    RenameFolder(selectedFolder)
  End Sub

  Protected Sub FolderCutMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderCutMenu.Click
    Dim selectedFolder As ExplorerFolder = CType(Tree.SelectedNode, ExplorerFolder)
    CutFolder(selectedFolder)
  End Sub

  Protected Sub FolderPasteMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderPasteMenu.Click
    Dim selectedFolder As ExplorerFolder = CType(Tree.SelectedNode, ExplorerFolder)
    Paste(selectedFolder)
  End Sub

  Protected Sub FolderDeleteMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderDeleteMenu.Click
    Dim selectedFolder As ExplorerFolder = CType(Tree.SelectedNode, ExplorerFolder)
    DeleteFolder(selectedFolder)
  End Sub

  ''' <summary>
  ''' Card context items are reached only through CardContextMenu, which is attached only while a
  ''' card is selected.
  ''' </summary>
  Protected Sub CardOpenMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CardOpenMenu.Click
    Dim selectedFile As ExplorerFile = CType(Tree.SelectedNode, ExplorerFile)
    ReadCard(selectedFile)
  End Sub

  Protected Sub CardEditMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CardEditMenu.Click
    Dim selectedFile As ExplorerFile = CType(Tree.SelectedNode, ExplorerFile)
    EditCard(selectedFile)
  End Sub

  Protected Sub CardRenameMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CardRenameMenu.Click
    Dim selectedFile As ExplorerFile = CType(Tree.SelectedNode, ExplorerFile)
    RenameFile(selectedFile)
  End Sub

  Protected Sub CardCutMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CardCutMenu.Click
    Dim selectedFile As ExplorerFile = CType(Tree.SelectedNode, ExplorerFile)
    CutFile(selectedFile)
  End Sub

  Protected Sub CardCopyMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CardCopyMenu.Click
    Dim selectedFile As ExplorerFile = CType(Tree.SelectedNode, ExplorerFile)
    CopyFile(selectedFile)
  End Sub

  Protected Sub CardDeleteMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CardDeleteMenu.Click
    Dim selectedFile As ExplorerFile = CType(Tree.SelectedNode, ExplorerFile)
    DeleteFile(selectedFile)
  End Sub

  Protected Sub SearchCloseMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SearchCloseMenu.Click
    CloseCurrentSearch()
  End Sub

#End Region ' End context menu handlers.

#Region " SIP Handler "

  Protected Sub SIP_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SIP.EnabledChanged
    UpdateLayout()
  End Sub

#End Region  ' End SIP Handler.

#Region " Tree Handlers "

  ''' <summary>
  ''' Folders are read from disk the first time they expand. Later expansions reuse the nodes,
  ''' because PopulateFolder returns once Populated is set.
  ''' </summary>
  Protected Sub Tree_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Tree.BeforeExpand
    If TypeOf e.Node Is ExplorerFolder Then
      PopulateFolder(CType(e.Node, ExplorerFolder))
    End If
  End Sub

  Protected Sub Tree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles Tree.AfterSelect
    ' Update the explorer.
    UpdateExplorer()
  End Sub

  Protected Sub Tree_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Tree.KeyDown
    Select Case e.KeyCode
      Case Keys.Enter
        ' Enter opens only cards; on a folder or the search node it does nothing here.
        If Tree.SelectedNode Is Nothing Then Exit Select
        If Not TypeOf Tree.SelectedNode Is ExplorerFile Then Exit Select
        ' Read the card.
        ReadCard(CType(Tree.SelectedNode, ExplorerFile))
    End Select
  End Sub

#End Region ' End treeview handlers.

#Region " Toolbar Handlers "

  Protected Sub ToolBar_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar.ButtonClick
    ' Decide which button was pushed
    Dim buttonIndex As Integer = ToolBar.Buttons.IndexOf(e.Button)

    If buttonIndex = ToolBar.Buttons.IndexOf(NewCardButton) Then
      ShowCreateCardDialog()
    ElseIf buttonIndex = ToolBar.Buttons.IndexOf(FindButton) Then
      ShowFindDialog()
    ElseIf buttonIndex = ToolBar.Buttons.IndexOf(AuthenticateButton) Then
      ' Pushed mirrors the logon state (see AuthenticationChangedHandler), so a pressed button
      ' means logged on and a click logs off.
      If AuthenticateButton.Pushed Then
        ' Log-off.
        Authentication.LogOff()
      Else
        ' Authenticate.
        ShowAuthenticationDialog()
      End If
    ElseIf buttonIndex = ToolBar.Buttons.IndexOf(CheckForUpdatesButton) Then
      ShowCheckForUpdatesDialog()
    End If
  End Sub

#End Region ' End toolbar handlers.

#Region " Timer handler "

  Protected Sub AuthenticationChangedHandler()
    ' Keeps the key button in step with the logon state, whatever caused the change.
    AuthenticateButton.Pushed = Authentication.Authenticated
  End Sub

  Protected Sub TimeOutHandler()
    ' Handle a log-off event from the timer.
    Authentication.LogOff()
  End Sub

  ''' <summary>
  ''' Applies changed options immediately. The power tracker runs only while log-off on power is
  ''' switched on.
  ''' </summary>
  Protected Sub OptionsChangedHandler()
    ' Handle options changed event.
    Tree.ShowLines = Settings.CurrentSettings.ShowTreeLines

    ' Start or stop the power management tracker depending on the setting of the "Logoff on Power Off" option.
    If Settings.CurrentSettings.LogOffOnPower Then
      ' Start the power tracker.
      PowerTracker.StartTracking()
    Else
      ' Stop the power tracker.
      PowerTracker.StopTracking()
    End If
  End Sub

  ''' <summary>
  ''' Raised by the language dialog. Dispose runs the cleanup in the Dispose override before the
  ''' form closes.
  ''' </summary>
  Protected Sub RequestShutdownHandler()
    ' Shutdown the explorer.
    Me.Dispose()
    Me.Close()
  End Sub

#End Region ' End timer handler.

#Region " Power Tracker Events "

  Protected Sub PowerOnHandler()
    ' Invoke runs PowerOnEvent on the form's thread and waits for it. The log-off, and anything
    ' it updates in the UI, then happens on that thread whichever thread raised PowerOn.
    Me.Invoke(New EventHandler(AddressOf Me.PowerOnEvent))
  End Sub

  Protected Sub PowerOnEvent(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Waking the device ends the session, so encrypted cards need a new logon.
    Authentication.LogOff()
  End Sub

#End Region ' End power tracker events.

#Region " Dialogs "

  ''' <summary>
  ''' Each Show...Dialog method disposes its dialog and then returns focus to the tree.
  ''' </summary>
  Protected Sub ShowCreateKeyCardDialog()
    Dim CreateKeyCardDialog As New CreateKeyCardDialog
    CreateKeyCardDialog.ExecuteDialog(Me)
    CreateKeyCardDialog.Dispose()
    Tree.Focus()
  End Sub

  Protected Sub ShowUpgradeKeyCardDialog()
    Dim UpgradeKeyCardDialog As New UpgradeKeyCardDialog
    UpgradeKeyCardDialog.ExecuteDialog(Me)
    UpgradeKeyCardDialog.Dispose()
    Tree.Focus()
  End Sub

  Protected Sub ShowChangePasswordDialog()
    Dim ChangePasswordDialog As New ChangePasswordDialog
    ChangePasswordDialog.ExecuteDialog(Me)
    ChangePasswordDialog.Dispose()
    Tree.Focus()
  End Sub

  ''' <summary>
  ''' A cancelled dialog creates nothing. A selected folder receives the new card. With nothing
  ''' selected, neither branch below runs and no card is created.
  ''' </summary>
  Protected Sub ShowCreateCardDialog()
    Dim CreateCardDialog As New CreateCardDialog
    If Not CreateCardDialog.ExecuteDialog(Me) Then
      CreateCardDialog.Dispose()
      Tree.Focus()
      Return
    End If
    CreateCardDialog.Dispose()
    Tree.Focus()

    ' Check to see if we are creating the card in a folder or as a subnode.
    If TypeOf Tree.SelectedNode Is ExplorerFolder Then
      CreateNewCard(CType(Tree.SelectedNode, ExplorerFolder), CreateCardDialog.SelectedTemplate)
    End If
    ' With a card selected, the new card is created beside it in the card's parent folder.
    If TypeOf Tree.SelectedNode Is ExplorerFile Then
      CreateNewCard(CType(Tree.SelectedNode.Parent, ExplorerFolder), CreateCardDialog.SelectedTemplate)
    End If
  End Sub

  ''' <summary>
  ''' The folder path is handed to the editor in Creating mode. If the editor is cancelled, no
  ''' node is added.
  ''' </summary>
  Protected Sub CreateNewCard(ByVal explorerFolder As ExplorerFolder, ByVal template As Template)
    ' Create a new card with the specific template.
    Dim newCard As Card = Card.Create(template)
    Dim CardEditor As New CardEditor

    ' Edit the card.
    If Not CardEditor.ExecuteDialog(Me, CardEditor.CardEditorMode.Creating, newCard, explorerFolder.InnerFolder.FullName) Then
      CardEditor.Dispose()
      Tree.Focus()
      Return
    End If
    CardEditor.Dispose()
    Tree.Focus()

    ' Add the file.
    If explorerFolder.Populated Then
      Dim explorerFile As New ExplorerFile(New FileInfo(CardEditor.CardPath))
      explorerFolder.Nodes.Add(explorerFile)
      explorerFolder.Expand()
    Else
      explorerFolder.Expand()
    End If

  End Sub

  ''' <summary>
  ''' Opens the card in Reading mode. OpenCard has already shown any error, so a Nothing result
  ''' just returns.
  ''' </summary>
  Protected Sub ReadCard(ByVal explorerFile As ExplorerFile)
    ' Get the card.
    Dim card As Card = OpenCard(explorerFile)
    If card Is Nothing Then Return

    ' Open the card in the card editor.
    Dim cardEditor As New CardEditor

    ' Read the card.
    cardEditor.ExecuteDialog(Me, CardEditor.CardEditorMode.Reading, card, explorerFile.InnerFile.FullName)
    cardEditor.Dispose()

    ' Set the focus so that the file icon will update.
    Tree.Focus()
  End Sub

  Protected Sub EditCard(ByVal explorerFile As ExplorerFile)
    ' Get the card.
    Dim card As Card = OpenCard(explorerFile)
    If card Is Nothing Then Return

    ' Open the card in the card editor.
    Dim cardEditor As New CardEditor

    ' Edit the card.
    cardEditor.ExecuteDialog(Me, CardEditor.CardEditorMode.Editing, card, explorerFile.InnerFile.FullName)
    cardEditor.Dispose()

    ' Set the focus so that the file icon will update.
    Tree.Focus()
  End Sub

  ''' <summary>
  ''' Returns Nothing, after showing any message, when the user cancels logon or the card cannot
  ''' be opened, so callers must check for Nothing. Logon is asked for only for encrypted cards;
  ''' unencrypted ones skip the prompt.
  ''' </summary>
  Protected Function OpenCard(ByVal explorerFile As ExplorerFile) As Card
    ' Check to see if we are logged in.
    If explorerFile.InnerCardHeader.Encrypted Then
      If Not Authentication.Authenticated Then
        ' Prompt for authentication
        Dim authenticationDialog As New AuthenticationDialog
        Dim result As Boolean = authenticationDialog.ExecuteDialog(Me)
        authenticationDialog.Dispose()
        ' A cancelled logon ends the open silently, with no error message.
        If Not result Then Return Nothing
      End If
    End If

    ' Decrypt the card.  This may take a short amount of time.
    Dim card As Card
    Try
      card = Card.Open(explorerFile.InnerFile.FullName, Authentication.CurrentKeyCard)
    Catch ex As InvalidKeyCardException
      ' Cannot open the card. The key card is no longer valid. This can happen if the key card was changed 
      ' via the "Change Key Card Password" command, or the card was encrypted with a different key card.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0022", System.IO.Path.GetFileNameWithoutExtension(explorerFile.InnerFile.Name)))
      Return Nothing
    Catch ex As TemplateNotAvailableException
      ' The template was not found.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0019", ex.TemplateName, System.IO.Path.GetFileNameWithoutExtension(explorerFile.InnerFile.Name)))
      Return Nothing
    Catch ex As Exception
      ' Unknown error reading the card file.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0020", System.IO.Path.GetFileNameWithoutExtension(explorerFile.InnerFile.Name)))
      Return Nothing
    End Try

    ' Return the card.
    Return card
  End Function

  ''' <summary>
  ''' Runs before the tree is built. If the stored home folder exists, nothing is shown. Otherwise
  ''' the user is told and offered the home folder dialog.
  ''' </summary>
  Protected Sub EnsureHomeFolder()
    ' Check to see if the home folder still exists.
    If Directory.Exists(Settings.CurrentSettings.HomeFolder) Then Return

    ' The root folder doesn't exist.  Force a change of the home folder.
    Application.ShowErrorMessage(ResourceManager.GetString("Message.0017"))

    ' Configure the Home Folder.
    Dim setHomeFolderDialog As New SetHomeFolderDialog
    setHomeFolderDialog.ExecuteDialog(Me)
    setHomeFolderDialog.Dispose()
  End Sub

  Protected Sub CreateHomeExplorerFolder()
    ' Get the home folder.
    Dim homeFolder As DirectoryInfo
    ' If the setting cannot form a DirectoryInfo, the tree is left unchanged. At startup that
    ' means an empty tree with nothing selected.
    Try
      homeFolder = New DirectoryInfo(Settings.CurrentSettings.HomeFolder)
    Catch ex As Exception
      ' This should not happen because we should have already checked the directory.
      Return
    End Try

    ' Create the home explorer node.
    Dim Root As New ExplorerRoot(homeFolder)

    ' Clear removes every top-level node, the search results node included, so the next search
    ' makes a new one.
    Tree.BeginUpdate()
    ' Clear the tree
    Tree.Nodes.Clear()
    _CurrentSearchNode = Nothing

    ' Add the Root node.
    Tree.Nodes.Add(Root)

    ' Expand the root node to populate items.
    Root.Expand()
    Tree.EndUpdate()

    ' Set the selection to the root.
    Tree.SelectedNode = Root

  End Sub

  ''' <summary>
  ''' The tree is rebuilt only when the dialog is accepted. Rebuilding drops all expanded and
  ''' populated nodes and any search results.
  ''' </summary>
  Protected Sub SetHomeFolder()
    ' Configure the Home Folder.
    Dim setHomeFolderDialog As New SetHomeFolderDialog
    If Not setHomeFolderDialog.ExecuteDialog(Me) Then
      setHomeFolderDialog.Dispose()
      Tree.Focus()
      Return
    End If
    setHomeFolderDialog.Dispose()
    Tree.Focus()

    ' Create the explorer folder.
    CreateHomeExplorerFolder()

  End Sub

  ''' <summary>
  ''' Fills a folder node once: subfolders first, then *.ccd cards, each group sorted by its
  ''' comparer.
  ''' </summary>
  Protected Sub PopulateFolder(ByVal explorerFolder As ExplorerFolder)
    ' Check to see if we have already populated the folder.
    If explorerFolder.Populated Then Return

    ' Set the folder to populated.
    explorerFolder.Populated = True

    ' Get the directories from the folder.
    Dim folders() As DirectoryInfo
    Dim files() As FileInfo
    ' A folder whose listing throws keeps whatever child nodes it had and is read again at the
    ' next expand.
    Try
      folders = explorerFolder.InnerFolder.GetDirectories()
      ' Only *.ccd files are listed as cards; other files in the folder are ignored.
      files = explorerFolder.InnerFolder.GetFiles("*." & Application.CARD_EXTENSION)
    Catch ex As Exception
      explorerFolder.Populated = False
      Return
    End Try

    ' Sort the folders and files.
    Array.Sort(folders, 0, folders.Length, New FolderComparer)
    Array.Sort(files, 0, files.Length, New FileComparer)

    ' Child nodes are cleared before the rebuild, so any node added to an unpopulated folder is
    ' replaced by the listing from disk.
    Tree.BeginUpdate()

    ' Clear the child nodes.
    explorerFolder.Nodes.Clear()

    ' Add the folders.
    Dim folder As DirectoryInfo
    For Each folder In folders
      explorerFolder.Nodes.Add(New ExplorerFolder(folder))
    Next

    ' Add the cards.
    Dim file As FileInfo
    For Each file In files
      ' Each card is added in its own Try, so an unreadable card shows a message and the rest
      ' still load. A folder with several bad cards shows one message per card.
      Try
        explorerFolder.Nodes.Add(New ExplorerFile(file))
      Catch ex As TemplateNotAvailableException
        ' The template that was used to create this card is no longer available.  Display a message telling the user that
        ' the file cannot be opened right now.
        Application.ShowErrorMessage(ResourceManager.GetString("Message.0019", ex.TemplateName, System.IO.Path.GetFileNameWithoutExtension(file.Name)))
      Catch ex As Exception
        ' The file is possibly corrupted.
        Application.ShowErrorMessage(ResourceManager.GetString("Message.0020", System.IO.Path.GetFileNameWithoutExtension(file.Name)))
      End Try
    Next

    Tree.EndUpdate()

  End Sub

  Protected Sub RenameFolder(ByVal explorerFolder As ExplorerFolder)
    ' Create the rename dialog.
    Dim dialog As New RenameDialog
    dialog.Title = ResourceManager.GetString("UI.0021")
    dialog.Name = explorerFolder.InnerFolder.Name

    If Not dialog.ExecuteDialog(Me) Then
      dialog.Dispose()
      Tree.Focus()
      Return
    End If
    dialog.Dispose()
    Tree.Focus()

    ' Check the name.
    If Not Path.IsValidFileName(dialog.Name) Then Exit Sub

    ' Move the item to its new location.
    Try
      explorerFolder.InnerFolder.MoveTo(System.IO.Path.Combine(explorerFolder.InnerFolder.Parent.FullName, dialog.Name))
    Catch ex As Exception
      ' Could not move the folder.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0041"))
      Return
    End Try

    ' Rename the node.
    explorerFolder.Text = dialog.Name

    ' Child nodes still hold paths under the old folder name; relinking the renamed folder in
    ' place relinks each child of a populated folder, down to the deepest folder read.
    explorerFolder.Relink(explorerFolder.InnerFolder.Parent)
    ' The root is the home folder, so the setting follows its new name.
    If TypeOf explorerFolder Is ExplorerRoot Then Settings.CurrentSettings.HomeFolder = explorerFolder.InnerFolder.FullName

  End Sub

  Protected Sub RenameFile(ByVal explorerFile As ExplorerFile)
    ' Create the rename dialog.
    Dim dialog As New RenameDialog
    dialog.Title = ResourceManager.GetString("UI.0022")
    ' The extension is hidden from the user; it is added back after the dialog.
    dialog.Name = System.IO.Path.GetFileNameWithoutExtension(explorerFile.InnerFile.Name)

    If Not dialog.ExecuteDialog(Me) Then
      dialog.Dispose()
      Tree.Focus()
      Return
    End If
    dialog.Dispose()
    Tree.Focus()

    ' Check the name.
    If Not Path.IsValidFileName(dialog.Name) Then Exit Sub

    ' Move the item to its new location.
    Try
      ' The user edits the name without its extension, so ".ccd" is appended: "Bank" in folder D
      ' becomes D\Bank.ccd. The node text stays without the extension.
      explorerFile.InnerFile.MoveTo(System.IO.Path.Combine(explorerFile.InnerFile.Directory.FullName, dialog.Name) & "." & Application.CARD_EXTENSION)
    Catch ex As Exception
      ' Could not move the file.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0042"))
      Return
    End Try

    ' Rename the node.
    explorerFile.Text = dialog.Name
  End Sub

  ''' <summary>
  ''' The parent is populated first so the node added below joins a complete listing. Otherwise
  ''' the first expansion would run PopulateFolder, clear the children and rebuild them from disk,
  ''' replacing the node that is selected at the end.
  ''' </summary>
  Protected Sub CreateFolder(ByVal parentExplorerFolder As ExplorerFolder)
    ' Make sure that the folder is populated.
    PopulateFolder(parentExplorerFolder)

    ' Open the create folder dialog.
    Dim createFolderDialog As New CreateFolderDialog With {.ParentFolder = parentExplorerFolder.InnerFolder}

    If Not createFolderDialog.ExecuteDialog(Me) Then
      createFolderDialog.Dispose()
      Tree.Focus()
      Return
    End If
    createFolderDialog.Dispose()
    Tree.Focus()

    ' Create the folder node.
    Dim newFolderNode As New ExplorerFolder(createFolderDialog.NewFolder)

    ' Add the node.
    parentExplorerFolder.Nodes.Add(newFolderNode)

    ' Set the newly created node to the selected.
    Tree.SelectedNode = newFolderNode
  End Sub

  Protected Sub Delete(ByVal explorerFileSystemNode As ExplorerFileSystemNode)
    ' Determine what type of node this is.
    If TypeOf explorerFileSystemNode Is ExplorerFolder Then
      DeleteFolder(CType(explorerFileSystemNode, ExplorerFolder))
    End If
    If TypeOf explorerFileSystemNode Is ExplorerFile Then
      DeleteFile(CType(explorerFileSystemNode, ExplorerFile))
    End If
  End Sub

  ''' <summary>
  ''' Parent is not Nothing when the node is removed, because the root's delete commands are
  ''' disabled in UpdateExplorer.
  ''' </summary>
  Protected Sub DeleteFolder(ByVal explorerFolder As ExplorerFolder)
    ' Confirm that the user wants to delete this folder.
    If Application.ShowDialog(ResourceManager.GetString("Message.0029", explorerFolder.InnerFolder.Name), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub

    ' Delete the folder and everything beneath it.
    Try
      ' Deletes recursively, cards and subfolders included. The node is removed only after this
      ' succeeds.
      explorerFolder.InnerFolder.Delete(True)
    Catch ex As Exception
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0031", explorerFolder.InnerFolder.Name))
      Exit Sub
    End Try

    ' Remove the node.
    explorerFolder.Parent.Nodes.Remove(explorerFolder)
  End Sub

  ''' <summary>
  ''' Removes the node from whichever parent holds it. For a card in the search results, that
  ''' parent is the search node.
  ''' </summary>
  Protected Sub DeleteFile(ByVal explorerFile As ExplorerFile)
    ' Confirm that the user wants to delete this card.
    If Application.ShowDialog(ResourceManager.GetString("Message.0030", System.IO.Path.GetFileNameWithoutExtension(explorerFile.InnerFile.Name)), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub

    ' Delete the card file.
    Try
      explorerFile.InnerFile.Delete()
    Catch ex As Exception
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0032", System.IO.Path.GetFileNameWithoutExtension(explorerFile.InnerFile.Name)))
      Exit Sub
    End Try

    ' Remove the node.
    explorerFile.Parent.Nodes.Remove(explorerFile)
  End Sub

  Protected Sub Cut(ByVal explorerFileSystemNode As ExplorerFileSystemNode)
    If TypeOf explorerFileSystemNode Is ExplorerFolder Then
      CutFolder(CType(explorerFileSystemNode, ExplorerFolder))
    End If
    If TypeOf explorerFileSystemNode Is ExplorerFile Then
      CutFile(CType(explorerFileSystemNode, ExplorerFile))
    End If
  End Sub

  ''' <summary>
  ''' Cutting only records the node on the clipboard; nothing moves until Paste.
  ''' </summary>
  Protected Sub CutFolder(ByVal explorerFolder As ExplorerFolder)
    ' Begin the operation on the clipboard.
    Clipboard.BeginOperation(New Clipboard.ClipboardOperation(Clipboard.ClipboardOperation.ClipboardOperationType.Cut, explorerFolder))
  End Sub

  Protected Sub CutFile(ByVal explorerFile As ExplorerFile)
    ' Begin the operation on the clipboard.
    Clipboard.BeginOperation(New Clipboard.ClipboardOperation(Clipboard.ClipboardOperation.ClipboardOperationType.Cut, explorerFile))
  End Sub

  Protected Sub CopyFile(ByVal explorerFile As ExplorerFile)
    ' Begin the operation on the clipboard.
    Clipboard.BeginOperation(New Clipboard.ClipboardOperation(Clipboard.ClipboardOperation.ClipboardOperationType.Copy, explorerFile))
  End Sub

  Protected Sub Paste(ByVal explorerFolder As ExplorerFolder)
    ' Get the operation.
    Dim operation As Clipboard.ClipboardOperation = Clipboard.GetOperation
    ' With nothing cut or copied, Paste does nothing.
    If operation Is Nothing Then Return

    ' If the inner object is a folder, then move the directory.
    If TypeOf operation.InnerObject Is ExplorerFolder Then
      ' A folder cut is committed only when the move succeeds; on failure it stays on the
      ' clipboard. The operation type is not checked, because in this form CutFolder is the only
      ' way a folder reaches the clipboard.
      If MoveExplorerFolder(CType(operation.InnerObject, ExplorerFolder), explorerFolder) Then
        Clipboard.CommitOperation()
      End If
    End If

    ' If the inner object is a card then copy or move it.
    If TypeOf operation.InnerObject Is ExplorerFile Then
      Select Case operation.Type
        Case Clipboard.ClipboardOperation.ClipboardOperationType.Cut
          ' Perform the move. As for a folder, the cut is committed only when the move succeeds.
          If MoveExplorerFile(CType(operation.InnerObject, ExplorerFile), explorerFolder) Then
            Clipboard.CommitOperation()
          End If
        Case Clipboard.ClipboardOperation.ClipboardOperationType.Copy
          ' Perform the copy.
          CopyExplorerFile(CType(operation.InnerObject, ExplorerFile), explorerFolder)
          Clipboard.CommitOperation()
      End Select
    End If

  End Sub

  ''' <summary>
  ''' Returns False, after a message, when the move fails. The destination is populated first so
  ''' the node added below is not replaced by a later first-time PopulateFolder.
  ''' </summary>
  Protected Function MoveExplorerFolder(ByVal source As ExplorerFolder, ByVal destination As ExplorerFolder) As Boolean
    ' Make sure that the folder is populated.
    PopulateFolder(destination)

    ' Build the target directory path.
    Dim targetDirectory As String = System.IO.Path.Combine(destination.InnerFolder.FullName, source.InnerFolder.Name)

    Try
      source.InnerFolder.MoveTo(targetDirectory)
    Catch ex As Exception
      ' Could not move the folder.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0034", source.InnerFolder.Name))
      Return False
    End Try

    ' Set the new folder in the destination.
    source.Parent.Nodes.Remove(source)
    ' A new node replaces the old one, so the old node's children, which hold paths under the
    ' old location, are dropped.
    destination.Nodes.Add(New ExplorerFolder(source.InnerFolder))
    destination.Expand()
    Return True
  End Function

  ''' <summary>
  ''' A card pasted into its own folder is left in place and counts as success. The comparison is
  ''' an exact string match on the full paths. The destination is populated first for the same
  ''' reason as in CreateFolder.
  ''' </summary>
  Protected Function MoveExplorerFile(ByVal source As ExplorerFile, ByVal destination As ExplorerFolder) As Boolean
    ' Make sure that the folder is populated.
    PopulateFolder(destination)

    ' Nothing to do if the card is already in the destination folder.
    If source.InnerFile.Directory.FullName = destination.InnerFolder.FullName Then Return True

    ' Move the card.
    Try
      source.InnerFile.MoveTo(System.IO.Path.Combine(destination.InnerFolder.FullName, source.InnerFile.Name))
    Catch ex As Exception
      ' Could not move the card.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0035", System.IO.Path.GetFileNameWithoutExtension(source.InnerFile.Name)))
      Return False
    End Try

    ' Remove the old explorerfile and add a new one.
    source.Parent.Nodes.Remove(source)
    destination.Nodes.Add(New ExplorerFile(source.InnerFile))
    destination.Expand()
    Return True
  End Function

  ''' <summary>
  ''' A card copied into its own folder gets a new name, since its original name already exists
  ''' there.
  ''' </summary>
  Protected Function CopyExplorerFile(ByVal source As ExplorerFile, ByVal destination As ExplorerFolder) As Boolean
    ' Make sure that the folder is populated.
    PopulateFolder(destination)

    ' Find a card name that does not exist yet.
    Dim cardName As String = source.InnerFile.Name
    Dim copyNumber As Integer = 1

    ' Tries names until one is free in the destination: the original name, then the
    ' Constant.0009 form built from it, then the Constant.0010 form with counts 2, 3 and so on.
    ' The names are built from the full file name, .ccd included, so whether a copy is later
    ' listed depends on the result still ending in .ccd.
    Do While File.Exists(System.IO.Path.Combine(destination.InnerFolder.FullName, cardName))
      Select Case copyNumber
        Case 1
          ' First copy.
          cardName = ResourceManager.GetString("Constant.0009", source.InnerFile.Name)
        Case Else
          ' Subsequent copies.
          cardName = ResourceManager.GetString("Constant.0010", copyNumber.ToString(System.Globalization.CultureInfo.InvariantCulture), source.InnerFile.Name)
      End Select
      copyNumber += 1
    Loop

    ' Copy the card.
    Try
      source.InnerFile.CopyTo(System.IO.Path.Combine(destination.InnerFolder.FullName, cardName))
    Catch ex As Exception
      ' Could not copy the card.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0036", System.IO.Path.GetFileNameWithoutExtension(source.InnerFile.Name)))
      Return False
    End Try

    ' Add the new explorer file.
    destination.Nodes.Add(New ExplorerFile(New FileInfo(System.IO.Path.Combine(destination.InnerFolder.FullName, cardName))))
    destination.Expand()
    Return True
  End Function

  ''' <summary>
  ''' Searches the selected folder, and Find is enabled only while a folder is selected. Results
  ''' go into a single search node added after the root.
  ''' </summary>
  Protected Sub ShowFindDialog()

    Dim findDialog As New FindDialog
    If Not findDialog.ExecuteDialog(Me) Then
      findDialog.Dispose()
      Tree.Focus()
      Return
    End If
    findDialog.Dispose()
    Tree.Focus()

    ' Get the selected explorer folder.
    Dim explorerFolder As ExplorerFolder = CType(Tree.SelectedNode, ExplorerFolder)

    ' Check to see if the search node has been set to nothing.
    If _CurrentSearchNode Is Nothing Then
      ' Created on the first search, or again after the previous results node was closed.
      _CurrentSearchNode = New ExplorerSearchNode()
      Tree.Nodes.Add(_CurrentSearchNode)
    End If

    ' Clear the search node.
    _CurrentSearchNode.Nodes.Clear()
    ' Earlier results are cleared first, so the node holds only this search.
    FindRecurse(explorerFolder.InnerFolder, findDialog.FileName, findDialog.Content, findDialog.IncludeSubfolders)
    _CurrentSearchNode.Expand()

    ' Set the selection to the current search node.
    Tree.SelectedNode = _CurrentSearchNode

  End Sub

  Protected Sub FindRecurse(ByVal parentFolder As DirectoryInfo, ByVal fileName As String, ByVal content As String, ByVal includeSubfolders As Boolean)

    ' Do the file search.
    Dim searchName As String
    ' An empty name matches every card. Otherwise the text may sit anywhere before the
    ' extension: "bank" gives *bank*.ccd, which matches mybank2.ccd.
    If fileName = "" Then
      searchName = "*." & Application.CARD_EXTENSION
    Else
      searchName = "*" & fileName & "*." & Application.CARD_EXTENSION
    End If
    Dim file As FileInfo
    ' With no content to look for, cards are only listed by name and never opened, so no logon
    ' is needed.
    For Each file In parentFolder.GetFiles(searchName)

      ' Check to see if the search contains any content.
      If content = "" Then
        ' Just check for file name.
        ' Add the file to the search node.
        AddFileToSearchNode(file)
      Else
        ' Check the content.
        Dim card As Card = Nothing
        ' Retries the same card for as long as the user agrees to log on after a key card error;
        ' answering No skips the card. Template and other errors show a message and skip the
        ' card without a retry.
        While True

          Try
            card = Card.Open(file.FullName, Authentication.CurrentKeyCard)
          Catch ex As InvalidKeyCardException
            ' The key card is invalid.
            If Application.ShowDialog(ResourceManager.GetString("Message.0040", System.IO.Path.GetFileNameWithoutExtension(file.Name)), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
              ShowAuthenticationDialog()
            Else
              Exit While
            End If
            Continue While
          Catch ex As TemplateNotAvailableException
            ' The template was not found.
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0019", ex.TemplateName, System.IO.Path.GetFileNameWithoutExtension(file.Name)))
          Catch ex As KeyCardRequiredException
            ' The key card is not available.
            If Application.ShowDialog(ResourceManager.GetString("Message.0039", System.IO.Path.GetFileNameWithoutExtension(file.Name)), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
              ShowAuthenticationDialog()
            Else
              Exit While
            End If
            Continue While
          Catch ex As Exception
            ' Unknown error reading the card file.
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0020", System.IO.Path.GetFileNameWithoutExtension(file.Name)))
          End Try
          Exit While
        End While
        ' card is still Nothing when the card was skipped, so it is left out of the results.
        If Not card Is Nothing Then
          Dim field As CardField
          For Each field In card.Fields
            ' Case-insensitive substring match on each field value: "pin" matches "My PIN 1234".
            If field.Value.ToLower.IndexOf(content.ToLower) <> -1 Then
              ' Add the file.
              AddFileToSearchNode(file)
              ' Stops at the first matching field, so a card is listed once however many of its
              ' fields match.
              Exit For
            End If
          Next
        End If
      End If
    Next

    ' Recurse for the subfolders.
    If includeSubfolders Then
      Dim directory As DirectoryInfo
      ' Depth-first, with one call per subfolder level.
      For Each directory In parentFolder.GetDirectories()
        FindRecurse(directory, fileName, content, includeSubfolders)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Building an ExplorerFile can throw for a card whose template is missing or whose file cannot
  ''' be read. The card is then left out, with a message.
  ''' </summary>
  Protected Sub AddFileToSearchNode(ByVal file As FileInfo)
    ' Add the card.
    Try
      _CurrentSearchNode.Nodes.Add(New ExplorerFile(file))
    Catch ex As TemplateNotAvailableException
      ' The template that was used to create this card is no longer available.  Display a message telling the user that
      ' the file cannot be opened right now.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0019", ex.TemplateName, System.IO.Path.GetFileNameWithoutExtension(file.Name)))
    Catch ex As Exception
      ' The file is possibly corrupted.
      Application.ShowErrorMessage(ResourceManager.GetString("Message.0020", System.IO.Path.GetFileNameWithoutExtension(file.Name)))
    End Try
  End Sub

  Protected Sub CloseCurrentSearch()
    ' Remove the item from the tree.
    Tree.Nodes.Remove(_CurrentSearchNode)
    ' Reset so that the next find creates and adds a fresh results node.
    _CurrentSearchNode = Nothing
  End Sub

  Protected Sub ShowAuthenticationDialog()
    Dim authenticationDialog As New AuthenticationDialog()
    authenticationDialog.ExecuteDialog(Me)
    authenticationDialog.Dispose()
    Tree.Focus()
  End Sub

  Protected Sub ShowOptionsDialog()
    Dim optionsDialog As New OptionsDialog()
    AddHandler optionsDialog.OptionsChanged, AddressOf OptionsChangedHandler
    optionsDialog.ExecuteDialog(Me)
    optionsDialog.Dispose()
    Tree.Focus()
  End Sub

  Protected Sub ShowSetLanguageDialog()
    Dim setLanguageDialog As New SetLanguageDialog
    ' The language dialog can ask the explorer to shut down; RequestShutdownHandler disposes and
    ' closes the form.
    AddHandler setLanguageDialog.RequestShutdown, AddressOf RequestShutdownHandler
    setLanguageDialog.ExecuteDialog(Me)
    setLanguageDialog.Dispose()
    Tree.Focus()
  End Sub

  Protected Sub ShowCheckForUpdatesDialog()
    Dim checkForUpdatesDialog As New CheckForUpdatesDialog()
    checkForUpdatesDialog.ExecuteDialog(Me)
    checkForUpdatesDialog.Dispose()
    Tree.Focus()
  End Sub

  Protected Sub ShowAboutDialog()
    Dim AboutDialog As New AboutDialog
    AboutDialog.ShowDialog()
    AboutDialog.Dispose()
    Tree.Focus()
  End Sub

#End Region ' End dialogs.

#Region " Layout "

  ''' <summary>
  ''' Fills the client area with the tree, minus the SIP height while the SIP is up. A 240x268
  ''' client area with an 80-pixel SIP gives a 240x188 tree. Called on resize and whenever the SIP
  ''' is shown or hidden.
  ''' </summary>
  Protected Sub UpdateLayout()
    ' Check to see if the InputPanel is enabled.
    If SIP.Enabled Then
      ' Adjust the size of the treeview based on the location of the SIP.
      Tree.Size = New Size(ClientSize.Width, ClientSize.Height - Tree.Top - SIP.Bounds.Height)
    Else
      ' Set the size of the treeview to fill the form.
      Tree.Size = New Size(ClientSize.Width, ClientSize.Height - Tree.Top)
    End If
  End Sub

#End Region ' End layout.

#Region " Update explorer "

  ''' <summary>
  ''' Enables commands to match the type of the selected node. Folders can be pasted into but not
  ''' copied. The root cannot be cut or deleted. Cards cannot be pasted onto, and Find needs a
  ''' folder. The search node only offers closing it.
  ''' </summary>
  Protected Sub UpdateExplorer()
    ' Make a decision based on what is selected.
    ' If nothing is selected then disable most functions.
    If Tree.SelectedNode Is Nothing Then
      ' Format the menus.
      FileNewCardMenu.Enabled = False
      FileNewFolderMenu.Enabled = False
      EditCutMenu.Enabled = False
      EditCopyMenu.Enabled = False
      EditPasteMenu.Enabled = False
      EditDeleteMenu.Enabled = False
      EditFindMenu.Enabled = False

      ' Format the toolbar.
      NewCardButton.Enabled = False
      FindButton.Enabled = False

      ' Set the context menu to nothing.
      Tree.ContextMenu = Nothing

      Exit Sub
    End If

    ' Check to see if the type of the selected node is a folder.
    If TypeOf Tree.SelectedNode Is ExplorerFolder Then

      ' Format the menus.
      FileNewCardMenu.Enabled = True

      FileNewFolderMenu.Enabled = True
      ' Folders can only be moved, never copied, so Copy stays off.
      EditCopyMenu.Enabled = False
      EditPasteMenu.Enabled = True
      EditFindMenu.Enabled = True

      ' Format the toolbar.
      NewCardButton.Enabled = True
      FindButton.Enabled = True

      ' The root folder cannot be cut or deleted.
      If TypeOf Tree.SelectedNode Is ExplorerRoot Then
        EditCutMenu.Enabled = False
        EditDeleteMenu.Enabled = False

        ' The folder context menu follows the same root rule as the Edit menu.
        FolderCutMenu.Enabled = False
        FolderDeleteMenu.Enabled = False
      Else
        EditCutMenu.Enabled = True
        EditDeleteMenu.Enabled = True

        FolderCutMenu.Enabled = True
        FolderDeleteMenu.Enabled = True
      End If

      ' Set the context menu.
      Tree.ContextMenu = FolderContextMenu

    End If

    ' Check to see if the type of the selected node is a card.
    If TypeOf Tree.SelectedNode Is ExplorerFile Then
      ' Format the menus.
      ' New Card stays on for a card in a folder, because ShowCreateCardDialog then uses the
      ' card's parent folder; a card among the search results has no folder node to add to.
      FileNewCardMenu.Enabled = TypeOf Tree.SelectedNode.Parent Is ExplorerFolder
      FileNewFolderMenu.Enabled = False

      EditCutMenu.Enabled = True
      EditCopyMenu.Enabled = True
      EditPasteMenu.Enabled = False
      EditDeleteMenu.Enabled = True
      EditFindMenu.Enabled = False

      ' Format the toolbar.
      NewCardButton.Enabled = FileNewCardMenu.Enabled
      FindButton.Enabled = False

      ' Set the context menu.
      Tree.ContextMenu = CardContextMenu

    End If

    ' Check to see if the type of the selected node is a search node.
    If TypeOf Tree.SelectedNode Is ExplorerSearchNode Then

      ' Format the menus.
      FileNewCardMenu.Enabled = False
      FileNewFolderMenu.Enabled = False

      EditCutMenu.Enabled = False
      EditCopyMenu.Enabled = False
      EditPasteMenu.Enabled = False
      EditDeleteMenu.Enabled = False
      EditFindMenu.Enabled = False

      ' Format the toolbar.
      NewCardButton.Enabled = False
      FindButton.Enabled = False

      ' Set the context menu.
      Tree.ContextMenu = SearchContextMenu

    End If
  End Sub

#End Region ' End update explorer.

#End Region ' End methods.

End Class
