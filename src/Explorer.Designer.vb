Imports Microsoft.WindowsCE.Forms

Partial Class Explorer
  Inherits System.Windows.Forms.Form

  ' Override the form dispose method to insert the tracker releases before the form is disposed.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Check to see if Dispose has already been called.
    If disposing Then
      ' Stop the context menu tracking.
      FormTracker.Release(SearchContextMenu)     ' Stop tracking the search context menu.
      FormTracker.Release(CardContextMenu)       ' Stop tracking the card context menu.
      FormTracker.Release(FolderContextMenu)     ' Stop tracking the folder context menu.
      FormTracker.Release(Me)      ' Stop tracking this form.

      ' Unhook the authentication changed event.
      RemoveHandler Authentication.AuthenticationChanged, AddressOf AuthenticationChangedHandler
      RemoveHandler TimeOutTracker.TimeOut, AddressOf TimeOutHandler
      RemoveHandler PowerTracker.PowerOn, AddressOf PowerOnHandler

      ' Stop the power tracker.
      PowerTracker.StopTracking()

      ' Save the settings file before exiting.
      Settings.Save()

      ' Clear the clipboard.
      SystemClipboard.SetText("")
    End If
    MyBase.Dispose(disposing)
  End Sub

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
  End Sub

  Protected WithEvents ToolBar As System.Windows.Forms.ToolBar
  Protected WithEvents FileExitMenu As System.Windows.Forms.MenuItem
  Protected WithEvents EditCutMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FileCheckForUpdatesMenu As System.Windows.Forms.MenuItem
  Protected WithEvents EditCopyMenu As System.Windows.Forms.MenuItem
  Protected WithEvents EditPasteMenu As System.Windows.Forms.MenuItem
  Protected WithEvents SIP As Microsoft.WindowsCE.Forms.InputPanel
  Protected WithEvents FileNewFolderMenu As System.Windows.Forms.MenuItem
  Protected WithEvents EditDeleteMenu As System.Windows.Forms.MenuItem
  Protected WithEvents EditFindMenu As System.Windows.Forms.MenuItem
  Protected WithEvents ToolsSetLanguageMenu As System.Windows.Forms.MenuItem
  Protected WithEvents ToolsSetHomeFolderMenu As System.Windows.Forms.MenuItem
  Protected WithEvents ToolsCreateKeyCardMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FileNewCardMenu As System.Windows.Forms.MenuItem
  Protected WithEvents ToolsUpgradeKeyCardMenu As System.Windows.Forms.MenuItem
  Protected WithEvents ToolsChangePasswordMenu As System.Windows.Forms.MenuItem
  Protected WithEvents Tree As System.Windows.Forms.TreeView
  Protected WithEvents ToolsOptionsMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FolderContextMenu As System.Windows.Forms.ContextMenu
  Protected WithEvents CardContextMenu As System.Windows.Forms.ContextMenu
  Protected WithEvents SearchContextMenu As System.Windows.Forms.ContextMenu
  Protected WithEvents FolderNewCardMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FolderNewFolderMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FolderRenameMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FolderCutMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FolderPasteMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FolderDeleteMenu As System.Windows.Forms.MenuItem
  Protected WithEvents CardOpenMenu As System.Windows.Forms.MenuItem
  Protected WithEvents FileAboutMenu As System.Windows.Forms.MenuItem
  Protected WithEvents CardEditMenu As System.Windows.Forms.MenuItem
  Protected WithEvents CardRenameMenu As System.Windows.Forms.MenuItem
  Protected WithEvents CardCutMenu As System.Windows.Forms.MenuItem
  Protected WithEvents CardCopyMenu As System.Windows.Forms.MenuItem
  Protected WithEvents CardDeleteMenu As System.Windows.Forms.MenuItem
  Protected WithEvents SearchCloseMenu As System.Windows.Forms.MenuItem
  Protected MainMenu As System.Windows.Forms.MainMenu
  Protected FileMenu As System.Windows.Forms.MenuItem
  Protected EditMenu As System.Windows.Forms.MenuItem
  Protected ToolsMenu As System.Windows.Forms.MenuItem
  Protected NewCardButton As System.Windows.Forms.ToolBarButton
  Protected FindButton As System.Windows.Forms.ToolBarButton
  Protected AuthenticateButton As System.Windows.Forms.ToolBarButton
  Protected CheckForUpdatesButton As System.Windows.Forms.ToolBarButton
  Protected ToolBarImageList As System.Windows.Forms.ImageList
  Protected TreeImageList As System.Windows.Forms.ImageList

End Class
