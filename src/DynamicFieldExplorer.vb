' Shows the non-static fields of a Card as rows in the View list, each with its page, its caption
' and a localized type label, and lets the user add, edit or delete them from the toolbar or the
' list's context menu. The constructor builds the context menu, the image lists, the toolbar and
' the localized texts, all of which need the controls made by InitializeComponent. Card must be
' set before ExecuteDialog, because the InitializeDialog handler reads _Card.Fields to fill the
' list. Add and edit go through a DynamicFieldEditor. Each change is applied to the Card's Fields
' collection and to the matching row together.
Option Strict On
Option Explicit On

'
' Dialog for modifing dynamic fields.
'
Public Class DynamicFieldExplorer
    Inherits Form

    '
    ' Protected Types
    '

    '
    ' DynamicFieldItem - Adds the DynamicField property to the ListViewItem class.
    '
    Protected Class DynamicFieldItem
        Inherits ListViewItem

        '
        ' Public Methods
        '
        Sub Update()
            ' Resynchronize the DynamicFieldItem with the associated DynamicField.
            Text = DynamicField.Page
            ' SubItems(1) and SubItems(2) are the caption and type cells the constructor added in
            ' that order, so Update rewrites them in place rather than adding new ones.
            SubItems(1).Text = DynamicField.Caption
            ' Only the Text and Link types are mapped to a resource string for the type column.
            Select Case DynamicField.Type
                Case DynamicField.DynamicFieldType.Text
                    SubItems(2).Text = ResourceManager.GetString("UI.0013")
                Case DynamicField.DynamicFieldType.Link
                    SubItems(2).Text = ResourceManager.GetString("UI.0014")
            End Select
        End Sub

        '
        ' Public Properties
        '
        ReadOnly Property DynamicField() As DynamicField
            Get
                Return _DynamicField
            End Get
        End Property

        '
        ' Protected Instance Variables
        '
        Protected _DynamicField As DynamicField

        '
        ' Constructor
        '
        Sub New(ByVal dynamicField As DynamicField)
            MyBase.New()
            ' Keeps the Card's own field object, so later edits, Update and Card.Fields.Remove all
            ' act on that same instance.
            _DynamicField = dynamicField
            Text = dynamicField.Page
            SubItems.Add(dynamicField.Caption)
            Select Case dynamicField.Type
                Case DynamicField.DynamicFieldType.Text
                    SubItems.Add(ResourceManager.GetString("UI.0013"))
                Case DynamicField.DynamicFieldType.Link
                    SubItems.Add(ResourceManager.GetString("UI.0014"))
            End Select
            ' Index 0 is the single icon that CreateViewImageList puts into View.SmallImageList.
            ImageIndex = 0
        End Sub

    End Class

    '
    ' Protected Variables
    '
    Protected _Card As Card
    Protected WithEvents ToolBar As ToolBar
    Protected WithEvents ViewDeleteFieldMenu As MenuItem
    ''' <summary>
    ''' Created as a field initializer with Me as owner, so it already exists when the constructor
    ''' body hides its CancelButton and when LocalizeForm sets its HeaderText.
    ''' </summary>
    Protected WithEvents _CommonDialog As CommonDialog = New CommonDialog(Me)
    Protected WithEvents ViewEditFieldMenu As MenuItem
    Protected WithEvents ViewContextMenu As ContextMenu

    Protected AddDynamicFieldButton As ToolBarButton
    Protected EditDynamicFieldButton As ToolBarButton
    Protected DeleteDynamicFieldButton As ToolBarButton

    '
    ' Public Instance Methods
    '
    Sub New()
        MyBase.New()
        ' The dialog result starts as OK; CloseMenu_Click is the only code here that changes it,
        ' to Cancel.
        DialogResult = DialogResult.OK

        InitializeComponent()
        FormTracker.Track(Me)

        ' Modify the _CommonDialog object.
        _CommonDialog.CancelButton.Visible = False

        ' Create the list menus.
        CreateViewContextMenu()
        FormTracker.Track(ViewContextMenu)

        ' Create the view image list.
        CreateViewImageList()

        ' Create the toolbar. 
        CreateToolBar()

        ' Load form strings.               
        LocalizeForm()
    End Sub

    ''' <summary>
    ''' Must run after InitializeComponent, because it attaches the menu to View, which that call
    ''' creates.
    ''' </summary>
    Protected Sub CreateViewContextMenu()
        ' Create the view context menu.
        Me.ViewContextMenu = New ContextMenu
        Me.ViewEditFieldMenu = New MenuItem
        Me.ViewDeleteFieldMenu = New MenuItem
        Me.ViewEditFieldMenu.Text = ResourceManager.GetString("DynamicFieldExplorer.ViewEditFieldMenu.Text")
        Me.ViewDeleteFieldMenu.Text = ResourceManager.GetString("DynamicFieldExplorer.ViewDeleteFieldMenu.Text")
        Me.ViewContextMenu.MenuItems.Add(Me.ViewEditFieldMenu)
        Me.ViewContextMenu.MenuItems.Add(Me.ViewDeleteFieldMenu)
        Me.View.ContextMenu = Me.ViewContextMenu
    End Sub

    Protected Sub CreateViewImageList()
        ' Create the View image list.
        Dim images As ImageList = New ImageList
        images.ImageSize = New Size(16, 16)
        images.Images.Add(ResourceManager.GetIcon("DynamicField.ico"))
        View.SmallImageList = images
    End Sub

    Protected Sub CreateToolBar()
        ' Create the ToolBar images.
        Dim images As ImageList = New ImageList
        images.ImageSize = New Size(16, 16)
        images.Images.Add(ResourceManager.GetIcon("AddField.ico"))
        images.Images.Add(ResourceManager.GetIcon("EditField.ico"))
        images.Images.Add(ResourceManager.GetIcon("DeleteField.ico"))

        ' Create the ToolBar.
        ToolBar = New ToolBar
        Me.Controls.Add(ToolBar)
        ToolBar.ImageList = images

        ' Create the ToolBar buttons.
        AddDynamicFieldButton = New ToolBarButton
        EditDynamicFieldButton = New ToolBarButton
        DeleteDynamicFieldButton = New ToolBarButton
        ' These indexes follow the order in which the three icons were added above: add is 0, edit
        ' is 1 and delete is 2.
        AddDynamicFieldButton.ImageIndex = 0
        EditDynamicFieldButton.ImageIndex = 1
        DeleteDynamicFieldButton.ImageIndex = 2

        ' Add the Toolbar buttons.
        ToolBar.Buttons.Add(AddDynamicFieldButton)
        ToolBar.Buttons.Add(EditDynamicFieldButton)
        ToolBar.Buttons.Add(DeleteDynamicFieldButton)
    End Sub

    ''' <summary>
    ''' Uses the column headers created by InitializeComponent, so it has to run after that call.
    ''' </summary>
    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("DynamicFieldExplorer.HeaderText")
        PageColumn.Text = ResourceManager.GetString("DynamicFieldExplorer.PageColumn.Text")
        CaptionColumn.Text = ResourceManager.GetString("DynamicFieldExplorer.CaptionColumn.Text")
        TypeColumn.Text = ResourceManager.GetString("DynamicFieldExplorer.TypeColumn.Text")
    End Sub

    Protected Sub CloseMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Close the dialog.
        DialogResult = DialogResult.Cancel
    End Sub

    Protected Sub ViewContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles ViewContextMenu.Popup
        ' Edit and Delete both act on SelectedIndices(0), so they are disabled when nothing is
        ' selected, which keeps their Click handlers from indexing an empty collection.
        ViewEditFieldMenu.Enabled = View.SelectedIndices.Count <> 0
        ViewDeleteFieldMenu.Enabled = View.SelectedIndices.Count <> 0
    End Sub

    Protected Sub ViewEditFieldMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ViewEditFieldMenu.Click
        ' With several rows selected, only the first selected row is edited.
        EditField(DirectCast(View.Items(View.SelectedIndices(0)), DynamicFieldItem))
    End Sub

    Protected Sub ViewDeleteFieldMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ViewDeleteFieldMenu.Click
        DeleteField(DirectCast(View.Items(View.SelectedIndices(0)), DynamicFieldItem))
    End Sub

    Protected Sub ToolBar_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar.ButtonClick
        ' The toolbar button clicked.
        Select Case Me.ToolBar.Buttons.IndexOf(e.Button)
            ' Each case compares the clicked button's position with that button's current
            ' position. For example, clicking the delete button gives IndexOf = 2, which matches
            ' only the third case.
            Case ToolBar.Buttons.IndexOf(AddDynamicFieldButton) : AddField()
            Case ToolBar.Buttons.IndexOf(EditDynamicFieldButton)
                ' The toolbar buttons are never disabled, so the empty-selection check has to
                ' happen here instead.
                If View.SelectedIndices.Count = 0 Then Exit Select
                EditField(DirectCast(View.Items(View.SelectedIndices(0)), DynamicFieldItem))
            Case ToolBar.Buttons.IndexOf(DeleteDynamicFieldButton)
                If View.SelectedIndices.Count = 0 Then Exit Select
                DeleteField(DirectCast(View.Items(View.SelectedIndices(0)), DynamicFieldItem))
        End Select
    End Sub

    ''' <summary>
    ''' Must be assigned before ExecuteDialog, since _CommonDialog_InitializeDialog dereferences
    ''' _Card.
    ''' </summary>
    Property Card() As Card
        Get
            Return _Card
        End Get
        Set(ByVal Value As Card)
            _Card = Value
        End Set
    End Property

    Function ExecuteDialog(ByVal owner As Form) As Boolean
        ' Execute the dialog.
        Return _CommonDialog.ExecuteDialog(owner)
    End Function

    '
    ' Protected Instance Methods
    '
    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        ' Hide the SIP
        SIP.Hide()

        ' Clearing first means that showing the dialog again does not duplicate the rows.
        View.Items.Clear()

        ' Populate the view with the current dynamic field information.
        Dim field As CardField
        For Each field In _Card.Fields
            ' Static fields are skipped. Each non-static CardField must actually be a
            ' DynamicField, or DirectCast throws.
            If Not field.IsStatic Then View.Items.Add(New DynamicFieldItem(DirectCast(field, DynamicField)))
        Next
        View.Focus()
    End Sub

    Protected Sub AddField()
        ' Prevent failures.
        If _Card.Template.Pages.Count = 0 Then Exit Sub

        ' Create a temp dynamic field to edit.
        Dim dynamicField As New DynamicField
        ' The new field defaults to the first template page; the Pages.Count check above
        ' guarantees that Pages(0) exists.
        dynamicField.Page = _Card.Template.Pages(0).Name
        ' The field gets a generated name from CryptoGuid.CreateRandom instead of one typed by the
        ' user.
        dynamicField.Name = CryptoGuid.CreateRandom.ToString

        ' Create the editor.
        Dim editor As New DynamicFieldEditor
        editor.HeaderText = ResourceManager.GetString("UI.0016")
        editor.Template = _Card.Template
        editor.DynamicField = dynamicField
        ' The editor is disposed on both paths. On cancel, the temporary field is dropped and
        ' never reaches the Card or the list.
        If Not editor.ExecuteDialog(Me) Then
            editor.Dispose()
            Exit Sub
        End If
        editor.Dispose()

        ' Add the field to the card.
        _Card.Fields.Add(dynamicField)

        ' Add a new view item.
        View.Items.Add(New DynamicFieldItem(dynamicField))
    End Sub

    ''' <summary>
    ''' The editor receives the same object the row and the Card hold, so after a confirmed edit
    ''' Update reads the values back into the row's cells.
    ''' </summary>
    Protected Sub EditField(ByVal dynamicFieldItem As DynamicFieldItem)
        ' Create the editor.
        Dim editor As New DynamicFieldEditor
        editor.HeaderText = ResourceManager.GetString("UI.0017")
        editor.Template = _Card.Template
        editor.DynamicField = dynamicFieldItem.DynamicField
        If Not editor.ExecuteDialog(Me) Then
            editor.Dispose()
            Exit Sub
        End If
        editor.Dispose()

        ' Modify the view item with the update values.
        dynamicFieldItem.Update()
    End Sub

    ''' <summary>
    ''' Removes the field from the Card and its row from the list, using the reference stored in the
    ''' item for the Card removal.
    ''' </summary>
    Protected Sub DeleteField(ByVal dynamicFieldItem As DynamicFieldItem)
        ' Delete the dynamic field.
        _Card.Fields.Remove(dynamicFieldItem.DynamicField)

        ' Delete the DynamicFieldItem.
        View.Items.Remove(dynamicFieldItem)
    End Sub

End Class
