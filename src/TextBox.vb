' Editing commands for a TextBox, such as cut, copy, paste, delete, backspace, insert and caret
' moves, written only in terms of its SelectionStart, SelectionLength, SelectedText and Text, plus
' a right-click style menu that exposes them. TextBoxSupport holds the shared logic.
' TextBoxContextMenu keeps one TextBox and routes each menu click to the matching TextBoxSupport
' call, so menu and other callers edit text the same way.
Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms

Public Class TextBoxSupport

    ''' <summary>
    ''' Copies the selection to SystemClipboard first and only then clears it, so the text is saved
    ''' before it leaves the box.
    ''' </summary>
    Public Shared Sub TextBoxCut(ByVal textBox As TextBox)
        SystemClipboard.SetText(textBox.SelectedText)
        textBox.SelectedText = ""
    End Sub

    Public Shared Sub TextBoxCopy(ByVal textBox As TextBox)
        SystemClipboard.SetText(textBox.SelectedText)
    End Sub

    ''' <summary>
    ''' Pasting is an insert of the clipboard text, so it follows the same caret and selection rules
    ''' as TextBoxInsert.
    ''' </summary>
    Public Shared Sub TextBoxPaste(ByVal textBox As TextBox)
        TextBoxInsert(textBox, SystemClipboard.GetText())
    End Sub

    ''' <summary>
    ''' Replaces the selection with an empty string, so with nothing selected the text is left
    ''' unchanged.
    ''' </summary>
    Public Shared Sub TextBoxDelete(ByVal textBox As TextBox)
        textBox.SelectedText = ""
    End Sub

    ''' <summary>
    ''' With no selection the whole Text is rebuilt, and the caret is then placed after the inserted
    ''' value. For example, "abc" with the caret at 1 and value "XY" gives "aXYbc" with the caret at
    ''' 3. With a selection, the value simply replaces the selected text.
    ''' </summary>
    Public Shared Sub TextBoxInsert(ByVal textBox As TextBox, ByVal value As String)
        Dim selectionStart As Integer = textBox.SelectionStart

        If textBox.SelectionLength = 0 Then
            textBox.Text = textBox.Text.Insert(selectionStart, value)
            textBox.SelectionStart = selectionStart + value.Length
        Else
            textBox.SelectedText = value
        End If
    End Sub

    ''' <summary>
    ''' At position 0 with no selection there is nothing to delete. Otherwise the character before
    ''' the caret is removed and the caret steps back one: "abc" with the caret at 2 becomes "ac"
    ''' with the caret at 1. A selection is removed as a whole, and the caret stays at its start.
    ''' </summary>
    Public Shared Sub TextBoxBackSpace(ByVal textBox As TextBox)
        Dim selectionStart As Integer = textBox.SelectionStart
        If textBox.SelectionLength = 0 Then
            If textBox.SelectionStart = 0 Then
                Exit Sub
            Else
                textBox.Text = textBox.Text.Remove(selectionStart - 1, 1)
                textBox.SelectionStart = selectionStart - 1
            End If
        Else
            textBox.Text = textBox.Text.Remove(textBox.SelectionStart, textBox.SelectionLength)
            textBox.SelectionStart = selectionStart
        End If
    End Sub

    Public Shared Sub TextBoxLeft(ByVal textBox As TextBox)
        If textBox.SelectionStart = 0 Then Exit Sub
        textBox.SelectionStart = textBox.SelectionStart - 1
    End Sub

    Public Shared Sub TextBoxRight(ByVal textBox As TextBox)
        ' The caret may sit at Text.Length, just after the last character, but not beyond it.
        If textBox.SelectionStart = textBox.Text.Length Then Exit Sub
        textBox.SelectionStart = textBox.SelectionStart + 1
    End Sub

    Public Shared Sub TextBoxHome(ByVal textBox As TextBox)
        textBox.SelectionStart = 0
    End Sub

    Public Shared Sub TextBoxEnd(ByVal textBox As TextBox)
        textBox.SelectionStart = textBox.Text.Length
    End Sub
End Class

Public Class TextBoxContextMenu
    Inherits ContextMenu

    ''' <summary>
    ''' The TextBox that every menu command acts on, set once by the constructor.
    ''' </summary>
    Protected _ParentTextBox As TextBox
    Protected _CutMenu As New MenuItem()
    Protected _CopyMenu As New MenuItem()
    Protected _PasteMenu As New MenuItem()
    Protected _DeleteMenu As New MenuItem()
    Protected _SelectAllMenu As New MenuItem()

    Public Sub New(ByVal textBox As TextBox)
        _ParentTextBox = textBox
        CreateMenu()
    End Sub

    ''' <summary>
    ''' Labels come from resource keys. The order of the Add calls sets the order of the menu, with
    ''' the separator between Delete and Select All.
    ''' </summary>
    Protected Sub CreateMenu()
        _CutMenu.Text = ResourceManager.GetString("UI.0023")
        _CopyMenu.Text = ResourceManager.GetString("UI.0024")
        _PasteMenu.Text = ResourceManager.GetString("UI.0025")
        _DeleteMenu.Text = ResourceManager.GetString("UI.0026")
        _SelectAllMenu.Text = ResourceManager.GetString("UI.0027")

        MyBase.MenuItems.Add(_CutMenu)
        MyBase.MenuItems.Add(_CopyMenu)
        MyBase.MenuItems.Add(_PasteMenu)
        MyBase.MenuItems.Add(_DeleteMenu)
        MyBase.MenuItems.Add(CreateSeparatorMenu)
        MyBase.MenuItems.Add(_SelectAllMenu)

        AddHandler _CutMenu.Click, AddressOf CutMenuClickHandler
        AddHandler _CopyMenu.Click, AddressOf CopyMenuClickHandler
        AddHandler _PasteMenu.Click, AddressOf PasteMenuClickHandler
        AddHandler _DeleteMenu.Click, AddressOf DeleteMenuClickHandler
        AddHandler _SelectAllMenu.Click, AddressOf SelectAllMenuClickHandler
    End Sub

    Protected Function CreateSeparatorMenu() As MenuItem
        Dim item As New MenuItem()
        ' A MenuItem whose text is "-" is drawn as a separator line, not as a clickable command.
        item.Text = "-"

        Return item
    End Function

    ''' <summary>
    ''' Focuses the box before the menu shows. Cut, Paste and Delete are enabled only when the box
    ''' is not ReadOnly, while Copy and Select All keep their state.
    ''' </summary>
    Protected Overrides Sub OnPopup(ByVal e As System.EventArgs)
        MyBase.OnPopup(e)

        _ParentTextBox.Focus()
        _CutMenu.Enabled = Not _ParentTextBox.ReadOnly
        _PasteMenu.Enabled = Not _ParentTextBox.ReadOnly
        _DeleteMenu.Enabled = Not _ParentTextBox.ReadOnly
    End Sub

    Protected Sub CutMenuClickHandler(ByVal sender As Object, ByVal e As EventArgs)
        TextBoxSupport.TextBoxCut(_ParentTextBox)
    End Sub

    Protected Sub CopyMenuClickHandler(ByVal sender As Object, ByVal e As EventArgs)
        TextBoxSupport.TextBoxCopy(_ParentTextBox)
    End Sub

    Protected Sub PasteMenuClickHandler(ByVal sender As Object, ByVal e As EventArgs)
        TextBoxSupport.TextBoxPaste(_ParentTextBox)
    End Sub

    Protected Sub DeleteMenuClickHandler(ByVal sender As Object, ByVal e As EventArgs)
        TextBoxSupport.TextBoxDelete(_ParentTextBox)
    End Sub

    Protected Sub SelectAllMenuClickHandler(ByVal sender As Object, ByVal e As EventArgs)
        _ParentTextBox.SelectAll()
    End Sub

End Class
