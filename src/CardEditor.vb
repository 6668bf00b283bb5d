Imports System.IO

Public Partial Class CardEditor
    Inherits System.Windows.Forms.Form


#Region " Constants "

    ''' <summary>
    ''' Height in pixels of the header bar. The tab control is placed at this y offset, and
    ''' UpdateLayout subtracts it from the client height.
    ''' </summary>
    Protected Const HEADER_HEIGHT As Integer = 24

#End Region

#Region " Enums "

    Enum CardEditorMode
        Creating = 0
        Reading = 1
        Editing = 2
    End Enum

#End Region

#Region " Fields "

    ''' <summary>
    ''' Decides whether pages are built editable, which header buttons show, and whether accepting
    ''' the dialog saves the card.
    ''' </summary>
    Protected _Mode As CardEditorMode

    Protected _Card As Card

    ''' <summary>
    ''' In Creating mode this is the folder the new card is saved into. In Editing mode it is the
    ''' card file itself. After a successful save it always holds the full file path.
    ''' </summary>
    Protected _CardPath As String

    Protected _EncryptedButton As CommonDialogButton
    Protected _EditButton As CommonDialogButton
    Protected _AddDynamicFieldButton As CommonDialogButton
    Protected _EditDynamicFieldsButton As CommonDialogButton

    Protected _Tab As TabControl

    ''' <summary>
    ''' Starts True so that resizes during construction do nothing. ExecuteDialog clears it once the
    ''' tab exists, and OnClosing sets it again.
    ''' </summary>
    Protected _SuspendLayout As Boolean = True
    ''' <summary>
    ''' Starts True so the first layout pass after ExecuteDialog clears _SuspendLayout is skipped.
    ''' </summary>
    Protected _SkipNextLayout As Boolean = True

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.new()

        ' We handle the dialog completion 
        Me.DialogResult = DialogResult.OK

        ' First of all, we don't need an applied stylesheet 
        ' here.
        Me._CommonDialog.ApplyStyleSheet = False

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Create the header bar.
        Me.CreateHeaderBar()

        ' Localize the form
        Me.LocalizeForm()

    End Sub

#End Region

#Region " Localization "

    Protected Sub CreateHeaderBar()
        Me._EncryptedButton = New CommonDialogButton
        Me._EncryptedButton.Style = CommonDialogButton.ButtonStyle.ToggleButton
        Me._EncryptedButton.Icon = ResourceManager.GetIcon("OpenedPadlock.ico")
        Me._EncryptedButton.PushedIcon = ResourceManager.GetIcon("ClosedPadlock.ico")
        Me._EditButton = New CommonDialogButton
        Me._EditButton.Icon = ResourceManager.GetIcon("Edit.ico")
        Me._AddDynamicFieldButton = New CommonDialogButton
        Me._AddDynamicFieldButton.Icon = ResourceManager.GetIcon("AddField.ico")
        Me._EditDynamicFieldsButton = New CommonDialogButton
        Me._EditDynamicFieldsButton.Icon = ResourceManager.GetIcon("EditFields.ico")
        ' Note that order is extremely important here.  From right to left we want a 
        ' padlock, an edit button, an add field button, and an edit fields button.
        Me._CommonDialog.Buttons.Add(Me._EditDynamicFieldsButton)
        ' The click handler tells buttons apart by their index in this collection, so every button
        ' must be added exactly once.
        Me._CommonDialog.Buttons.Add(Me._AddDynamicFieldButton)
        Me._CommonDialog.Buttons.Add(Me._EditButton)
        Me._CommonDialog.Buttons.Add(Me._EncryptedButton)
    End Sub

    Protected Sub LocalizeForm()
        Me._CommonDialog.HeaderText = ResourceManager.GetString("CardEditor.HeaderText")
    End Sub

#End Region

#Region " Properties "

    ReadOnly Property CardPath() As String
        Get
            Return Me._CardPath
        End Get
    End Property

#End Region

#Region " Framework "

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Me.UpdateLayout()
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        ' Stops UpdateLayout from resizing the tab while the form is closing.
        Me._SuspendLayout = True
    End Sub

    Protected Sub _CommonDialog_ButtonClick(ByVal sender As Object, ByVal e As CommonDialog.ButtonClickEventArgs) Handles _CommonDialog.ButtonClick
        ' The encrypted toggle has no case here. Its pushed state is only read when the card is
        ' populated before saving.
        Select Case Me._CommonDialog.Buttons.IndexOf(e.Button)
            Case Me._CommonDialog.Buttons.IndexOf(Me._EditButton)
                ' The SwitchToEdit method traps all the edit button cases.
                Me.SwitchToEdit()
            Case Me._CommonDialog.Buttons.IndexOf(Me._AddDynamicFieldButton)
                Me.AddDynamicField()
            Case Me._CommonDialog.Buttons.IndexOf(Me._EditDynamicFieldsButton)
                Me.EditDynamicFields()
        End Select
    End Sub

    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
        ' Setting e.Accept to False keeps the dialog open after a failed or declined save. Reading
        ' mode saves nothing and always accepts.
        Select Case Me._Mode
            Case CardEditorMode.Creating
                Me.PopulateCurrentCard()
                ' For example, folder "\Cards" and default name "Bank" give "\Cards\Bank.ccd".
                Dim path As String = System.IO.Path.Combine(Me._CardPath, Me._Card.GetDefaultName) & "." & Application.CARD_EXTENSION
                If Not Me.SaveCurrentCard(path) Then
                    e.Accept = False
                End If
            Case CardEditorMode.Editing
                Me.PopulateCurrentCard()
                If Not Me.SaveCurrentCard(Me._CardPath) Then
                    e.Accept = False
                End If
        End Select
    End Sub

    Public Function ExecuteDialog(ByVal owner As Form, ByVal mode As CardEditorMode, ByVal card As Card, ByVal path As String) As Boolean
        ' These must be set before CreateTab, which builds pages from _Card.Template and uses
        ' _Mode.
        Me._Mode = mode
        Me._Card = card
        Me._CardPath = path

        ' Copy the header info from the template over to the dialog.
        Me._CommonDialog.HeaderText = Me._Card.Template.Title
        Me._CommonDialog.HeaderIcon = Me._Card.Template.Icon

        ' Synchronize the lock button with the encrypted state.
        Me._EncryptedButton.Pushed = Me._Card.Encrypted

        Select Case mode
            Case CardEditorMode.Creating, CardEditorMode.Editing
                ' We want to display the menu item.
                Me.Menu = New MainMenu
                Me._EncryptedButton.Enabled = True
                Me._EditButton.Visible = False
                Me._AddDynamicFieldButton.Visible = True
                Me._EditDynamicFieldsButton.Visible = True
                Global.Jalmetra.CryptoCard.SIP.Show()
            Case CardEditorMode.Reading
                Me._EncryptedButton.Enabled = False
                Me._EditButton.Visible = True
                Me._AddDynamicFieldButton.Visible = False
                Me._EditDynamicFieldsButton.Visible = False
                Global.Jalmetra.CryptoCard.SIP.Hide()
        End Select

        ' Prepare the tab pages.
        Me.CreateTab()

        ' A new event handler is given whether or not
        ' we're reading or editing.
        Me._SuspendLayout = False
        Me._SkipNextLayout = False
        Me.UpdateLayout()

        FormTracker.Track(Me)
        ' Dispose removes this handler. Without that, a disposed editor would still receive
        ' authentication changes.
        AddHandler Authentication.AuthenticationChanged, AddressOf Me.AuthenticationChangedHandler

        Return Me._CommonDialog.ExecuteDialog(owner)
    End Function

    Protected Sub SwitchToEdit()
        ' The mode must change before RebuildEditor, which reads it to make the pages editable.
        Me._Mode = CardEditorMode.Editing

        ' Show the main menu.
        Me.Menu = New MainMenu

        ' Only show the appropriate buttons
        Me._EditButton.Visible = False
        Me._AddDynamicFieldButton.Visible = True
        Me._EditDynamicFieldsButton.Visible = True

        ' We also want to allow the user to encrypt the card at this
        ' point if they so choose.
        Me._EncryptedButton.Enabled = True

        ' Redo the buttons.
        Me.RebuildEditor()
        Global.Jalmetra.CryptoCard.SIP.Show()
    End Sub

    Protected Sub CreateTab()
        Me._Tab = New TabControl
        Me._Tab.SuspendLayout = True
        Me._Tab.Location = New Point(0, HEADER_HEIGHT)
        Me._Tab.BackColor = ApplicationStyleSheet.CardBackColor
        ' Page.Build draws through a handle of its own, which must sit under the tab's handle.
        Me._Tab.CreateControl()
        ' Page.Build sizes the values from the page's width, so the tab and each page have their
        ' size before it runs: Mono leaves a value built 0 wide unmapped.
        Me._Tab.Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height - HEADER_HEIGHT)

        ' Set up the pages.
        Dim page As Page
        Dim templatePage As TemplatePage
        For Each templatePage In Me._Card.Template.Pages
            page = New Page(Me._Card, templatePage)
            Select Case Me._Mode
                Case CardEditorMode.Creating, CardEditorMode.Editing
                    page.Editable = True
                Case CardEditorMode.Reading
                    page.Editable = False
            End Select
            ' Layout is held off while the page is added to the tab, then re-enabled before Build
            ' lays out its fields.
            page.SuspendLayout = True
            page.Size = New Size(Me._Tab.ClientSize.Width, Me._Tab.TabPageHeight)
            Me._Tab.Controls.Add(page)
            page.SuspendLayout = False
            page.Build()
        Next

        ' And add the tab strip to the form.
        Me.Controls.Add(Me._Tab)
        Me._Tab.SuspendLayout = False
        Me._Tab.UpdateLayout()
        Me._Tab.FocusFirstPage()
        Me.FocusFirstField()
    End Sub

    ''' <summary>
    ''' Rebuilds the existing pages in place to match the current mode and the card's fields.
    ''' </summary>
    Protected Sub RebuildEditor()
        Dim ctl As Windows.Forms.Control
        For Each ctl In Me._Tab.Controls
            If TypeOf ctl Is Page Then
                Dim page As Page = CType(ctl, Page)
                Select Case Me._Mode
                    Case CardEditorMode.Creating, CardEditorMode.Editing
                        page.Editable = True
                    Case CardEditorMode.Reading
                        page.Editable = False
                End Select
                page.Build()
            End If
        Next
        ' Set focus to the first item on the top page so that 
        ' the user can begin editing immediately.
        Me.FocusFirstField()

        Me._CommonDialog.Update()
    End Sub

    ''' <summary>
    ''' Focuses the first field of the current page. A template with no pages, or a page with no
    ''' fields, leaves nothing to focus.
    ''' </summary>
    Protected Sub FocusFirstField()
        If Me._Tab.CurrentPage IsNot Nothing AndAlso CType(Me._Tab.CurrentPage, Page).FirstField IsNot Nothing Then
            CType(Me._Tab.CurrentPage, Page).FirstField.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Copies what the user has typed into _Card. It runs before any rebuild so that edits survive
    ''' pages being rebuilt, and before saving.
    ''' </summary>
    Protected Sub PopulateCurrentCard()
        Me._Card.Encrypted = Me._EncryptedButton.Pushed

        Dim ctl As Windows.Forms.Control
        For Each ctl In Me._Tab.Controls
            If TypeOf ctl Is Page Then
                Dim page As Page = CType(ctl, Page)
                page.PopulateCard()
            End If
        Next
    End Sub

    Protected Function SaveCurrentCard(ByVal path As String) As Boolean
        ' Get the card version.
        Dim version As CardHeader.CardVersion
        ' Callers receive False to keep the dialog open. _CardPath changes only when the save
        ' succeeds.
        version = Me._Card.Version

        ' Handle the special case for CryptoCard 1
        If version = CardHeader.CardVersion.CryptoCard1 AndAlso Application.ShowDialog(ResourceManager.GetString("Message.0037"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            Return False
        End If

        ' If the card is unencrypted, ask the user if they
        ' want it encrypted at this time.
        If Not Me._Card.Encrypted Then
            ' A No answer encrypts the card, Yes leaves it unencrypted, and Cancel aborts the
            ' save. No is the default button.
            Select Case Application.ShowDialog(ResourceManager.GetString("Message.0027"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                Case DialogResult.No
                    Me._Card.Encrypted = True

                Case DialogResult.Cancel
                    Return False
            End Select
        End If

        ' Check to see if the card is encrypted. If it is,
        ' then we want to make a final check to be sure that 
        ' the key entry is current before we save.
        If Me._Card.Encrypted AndAlso Not Authentication.Authenticated Then
            Dim dialog As New AuthenticationDialog
            If Not dialog.ExecuteDialog(Me) Then
                dialog.Dispose()
                Application.ShowErrorMessage(ResourceManager.GetString("Message.0025"))
                Return False
            End If
            dialog.Dispose()
        End If

        ' Now, try to save the card.
        Try
            ' Any exception from Save is reported to the user and treated as a failed save. The
            ' Encrypted flag set above is not reverted.
            Me._Card.Save(path, Authentication.CurrentKeyCard)
        Catch ex As Exception
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0026"))
            Return False
        End Try

        ' Save the new path
        Me._CardPath = path

        ' And allow the dialog to exit.
        Return True
    End Function

#End Region

#Region " Layout "

    Protected Sub UpdateLayout()
        If Me._SuspendLayout Then
            ' Do nothing.
        ElseIf Me._SkipNextLayout Then
            ' SkipNextLayout is used by the ExecuteDialog framework 
            ' to suppress multiple calls to the resize method.
            Me._SkipNextLayout = False
        ElseIf Me.SIP.Enabled Then
            ' When the input panel is up, the tab also gives up its height. For example, a client
            ' height of 268 and a panel of 80 leave 268 - 24 - 80 = 164.
            Me._Tab.Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height - HEADER_HEIGHT - Me.SIP.Bounds.Height)
        Else
            Me._Tab.Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height - HEADER_HEIGHT)
        End If
    End Sub

#End Region

#Region " Dynamic fields "

    Protected Sub AddDynamicField()
        ' The purpose of this method is to add a new dynamic
        ' field to the card.
        Me.PopulateCurrentCard()
        ' If no page is current there is nowhere to place the field, so nothing is added.
        Dim page As Page = CType(Me._Tab.CurrentPage, Page)
        If page Is Nothing Then
            Return
        End If

        Dim field As New DynamicField
        field.Page = page.TemplatePage.Name
        ' A random name gives the new field an identity distinct from existing fields.
        field.Name = CryptoGuid.CreateRandom.ToString

        Dim editor As New DynamicFieldEditor
        editor.HeaderText = ResourceManager.GetString("UI.0016")
        editor.Template = Me._Card.Template
        editor.DynamicField = field
        If Not editor.ExecuteDialog(Me) Then
            editor.Dispose()
            Return
        End If
        editor.Dispose()

        ' Follow the dialog exit by actually adding the field
        ' to the card.
        Me._Card.Fields.Add(field)
        Me.RebuildEditor()
    End Sub

    Protected Sub EditDynamicFields()
        Me.PopulateCurrentCard()
        Dim explorer As New DynamicFieldExplorer
        explorer.Card = Me._Card
        explorer.ExecuteDialog(Me)

        ' Now account for any possible changes.
        explorer.Dispose()
        ' The explorer's result is ignored and the editor is always rebuilt, because the explorer
        ' works directly on _Card's fields.
        Me.RebuildEditor()
    End Sub

#End Region

#Region " Miscellaneous "

    Protected Sub SIP_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SIP.EnabledChanged
        ' Showing or hiding the input panel changes the height available to the tab.
        Me.UpdateLayout()

    End Sub

    Protected Sub AuthenticationChangedHandler()
        ' If we undo the key after having opened the card, we no longer
        ' have the ability to edit or manage the card, and it cannot
        ' be saved.  Therefore, we need to close the card to avoid
        ' issues with checking the key validity.
        If Not Authentication.Authenticated And Me._Card.Encrypted Then
            ' The editor closes as a cancel, so nothing is saved. Closing runs OnClosing, which
            ' suspends further layout.
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

#End Region

End Class
