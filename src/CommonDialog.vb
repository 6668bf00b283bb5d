' Wraps an existing Form and gives it a painted header strip holding a title, an optional icon and
' a row of icon buttons on the right, and turns the form's closing into an accept or cancel
' result. The constructor hooks the form's Load, MouseDown, Paint, Closing and Closed events. Load
' walks the control tree to apply the style sheet, Enter-key handling and text box menus. Paint
' lays out each visible button from right to left and stores its rectangle, which MouseDown later
' hit-tests. A close with an OK result raises AcceptingDialog, which may veto it, and then
' DialogAccepted.
Imports Microsoft.WindowsCE.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class CommonDialog

#Region " Protected Fields "
    ''' <summary>
    ''' Layout sizes in pixels for the header strip; icon, title and buttons are each centred
    ''' vertically inside HEADER_HEIGHT, e.g. a 16-pixel icon is drawn at y = (24 - 16) \ 2 = 4.
    ''' </summary>
    Protected Const HEADER_HEIGHT As Integer = 24
    Protected Const BORDER_WIDTH As Integer = 0
    Protected Const BORDER_PADDING As Integer = 4
    Protected Const ICON_SPACING As Integer = 4
    ''' <summary>
    ''' Each button slot moves the layout left by BUTTON_WIDTH + BUTTON_SPACING = 20 pixels,
    ''' whatever the width of the button's icon.
    ''' </summary>
    Protected Const BUTTON_WIDTH As Integer = 16
    Protected Const BUTTON_SPACING As Integer = 4

    ''' <summary>
    ''' The decorated form; every handler below reads or changes it.
    ''' </summary>
    Protected _InnerForm As Form = Nothing
    ''' <summary>
    ''' Defaults come from ApplicationStyleSheet when the object is built; later changes show on the
    ''' next paint.
    ''' </summary>
    Protected _BackColor As Color = ApplicationStyleSheet.CommonDialogBackColor
    Protected _DrawHeader As Boolean = True
    Protected _ApplyStyleSheet As Boolean = True
    ''' <summary>
    ''' When True, UpdateControl hooks KeyDown on the controls it visits so that Enter sets an OK
    ''' result.
    ''' </summary>
    Protected _CaptureAction As Boolean = True

    Protected _HeaderText As String = ""
    Protected _HeaderIcon As Icon = Nothing
    Protected _HeaderFont As Font = ApplicationStyleSheet.CommonDialogFont
    Protected _HeaderBackColor As Color = ApplicationStyleSheet.CommonDialogHeaderBackColor
    Protected _HeaderForeColor As Color = ApplicationStyleSheet.CommonDialogHeaderForeColor

    Protected _CancelButton As CommonDialogButton

    ''' <summary>
    ''' WithEvents lets ButtonAdded and ButtonRemoved reach the handlers below, which keep the
    ''' ButtonUpdated subscriptions in step with the collection's contents.
    ''' </summary>
    Protected WithEvents _Buttons As New CommonDialogButtonCollection
    ''' <summary>
    ''' Rebuilt by the colour setters and by DrawHeader, and released in Dispose.
    ''' </summary>
    Protected _HeaderBackBrush As SolidBrush
    Protected _HeaderForeBrush As SolidBrush
#End Region
#Region " Constructor/Destructor "
    ''' <summary>
    ''' The cancel button is created before any caller can add buttons, so it is first in the
    ''' collection and PaintHandler draws it rightmost.
    ''' </summary>
    Public Sub New(ByVal form As Form)
        _InnerForm = form
        _InnerForm.DialogResult = DialogResult.OK

        Me.CreateCancelButton()
        Me._InnerForm.Icon = ResourceManager.GetIcon("CryptoCard.ico")
        Me._InnerForm.Text = Application.ProductName

        Me._HeaderBackBrush = New SolidBrush(Me._HeaderBackColor)
        Me._HeaderForeBrush = New SolidBrush(Me._HeaderForeColor)

        ' Paint and MouseDown share state through each button's Rect: Paint writes it and
        ' MouseDown reads it.
        AddHandler Me._InnerForm.Load, New EventHandler(AddressOf LoadHandler)
        AddHandler Me._InnerForm.MouseDown, New MouseEventHandler(AddressOf MouseDownHandler)
        AddHandler Me._InnerForm.Paint, New PaintEventHandler(AddressOf PaintHandler)
        AddHandler Me._InnerForm.Closing, New CancelEventHandler(AddressOf ClosingHandler)
        AddHandler Me._InnerForm.Closed, New EventHandler(AddressOf ClosedHandler)
    End Sub

    Private _Disposed As Boolean = False
    ''' <summary>
    ''' Releases only the two header brushes; the wrapped form is left to its owner.
    ''' </summary>
    Public Sub Dispose()
        If Not Me._Disposed Then
            ' Dispose Here
            Me._HeaderBackBrush.Dispose()
            Me._HeaderForeBrush.Dispose()
        End If
    End Sub

#End Region
#Region " Common Public Properties "

    Property BackColor() As Color
        Get
            Return Me._BackColor
        End Get
        Set(ByVal Value As Color)
            Me._BackColor = Value
        End Set
    End Property

    Property DrawHeader() As Boolean
        Get
            Return Me._DrawHeader
        End Get
        Set(ByVal Value As Boolean)
            ' Turning the header on replaces both brushes with new ones in the current colours;
            ' turning it off releases them, and PaintHandler returns before touching them while
            ' the header is off.
            Me._DrawHeader = Value
            If Me._DrawHeader Then
                Me._HeaderBackBrush.Dispose()
                Me._HeaderForeBrush.Dispose()
                Me._HeaderBackBrush = New SolidBrush(Me._HeaderBackColor)
                Me._HeaderForeBrush = New SolidBrush(Me._HeaderForeColor)
            Else
                Me._HeaderBackBrush.Dispose()
                Me._HeaderForeBrush.Dispose()
            End If
        End Set
    End Property

    Property ApplyStyleSheet() As Boolean
        Get
            Return Me._ApplyStyleSheet
        End Get
        Set(ByVal Value As Boolean)
            Me._ApplyStyleSheet = Value
        End Set
    End Property

    Property CaptureAction() As Boolean
        Get
            Return Me._CaptureAction
        End Get
        Set(ByVal Value As Boolean)
            Me._CaptureAction = Value
        End Set
    End Property

    Property HeaderText() As String
        Get
            Return Me._HeaderText
        End Get
        Set(ByVal Value As String)
            Me._HeaderText = Value
        End Set
    End Property

    Property HeaderIcon() As Icon
        Get
            Return Me._HeaderIcon
        End Get
        Set(ByVal Value As Icon)
            Me._HeaderIcon = Value
        End Set
    End Property

    Property HeaderFont() As Font
        Get
            Return Me._HeaderFont
        End Get
        Set(ByVal Value As Font)
            Me._HeaderFont = Value
        End Set
    End Property

    Property HeaderBackColor() As Color
        Get
            Return Me._HeaderBackColor
        End Get
        Set(ByVal Value As Color)
            Me._HeaderBackColor = Value
            ' The old brush is released before its replacement is made; the form is not
            ' invalidated here, so the new colour appears on the next paint.
            Me._HeaderBackBrush.Dispose()
            Me._HeaderBackBrush = New SolidBrush(Me._HeaderBackColor)
        End Set
    End Property

    Property HeaderForeColor() As Color
        Get
            Return Me._HeaderForeColor
        End Get
        Set(ByVal Value As Color)
            Me._HeaderForeColor = Value
            Me._HeaderForeBrush.Dispose()
            Me._HeaderForeBrush = New SolidBrush(Me._HeaderForeColor)
        End Set
    End Property

    Public ReadOnly Property CancelButton() As CommonDialogButton
        Get
            Return Me._CancelButton
        End Get
    End Property

    Public ReadOnly Property Buttons() As CommonDialogButtonCollection
        Get
            Return Me._Buttons
        End Get
    End Property
#End Region
#Region " Common Public Methods "
    Public Event InitializeDialog()

    ''' <summary>
    ''' Raises InitializeDialog so listeners can fill the form, then shows it modally; only a Cancel
    ''' result gives False, so any other result gives True.
    ''' </summary>
    Public Function ExecuteDialog() As Boolean
        Me.OnInitializeDialog()
        If Me._InnerForm.ShowDialog = DialogResult.Cancel Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Follows the same flow as the overload above.
    ''' </summary>
    Public Function ExecuteDialog(ByVal owner As Form) As Boolean
        Me.OnInitializeDialog()
        If Me._InnerForm.ShowDialog = DialogResult.Cancel Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs the Load-time pass again over the whole control tree: style, Enter-key hooks and text
    ''' box menus.
    ''' </summary>
    Public Sub Update()
        Me.UpdateControl(Me._InnerForm)
    End Sub

    ''' <summary>
    ''' The cancel button is an ordinary collection member, drawn with the rest; MouseDown tells it
    ''' apart by reference.
    ''' </summary>
    Protected Sub CreateCancelButton()
        Me._CancelButton = New CommonDialogButton
        Me._CancelButton.Icon = ResourceManager.GetIcon("Cancel.ico")
        Me._Buttons.Add(Me._CancelButton)
    End Sub
#End Region
#Region " Protected Methods "

    Protected Sub LoadHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.UpdateControl(Me._InnerForm)
    End Sub

    ''' <summary>
    ''' Depth-first recursion, so nested containers and all their children get the same treatment.
    ''' </summary>
    Protected Sub UpdateControl(ByVal control As Windows.Forms.Control)
        If Me._ApplyStyleSheet Then
            ApplicationStyleSheet.ApplyStyle(control)
        End If

        If Me._CaptureAction Then
            ' Multi-line text boxes get no hook, so Enter there does not set the OK result.
            If TypeOf (control) Is TextBox Then
                If Not CType(control, TextBox).Multiline Then
                    AddHandler control.KeyDown, New KeyEventHandler(AddressOf KeyDownHandler)
                End If
            Else
                AddHandler control.KeyDown, New KeyEventHandler(AddressOf KeyDownHandler)
            End If
        End If

        ' Each TextBox gets its own TextBoxContextMenu bound to it, replacing whatever menu it
        ' had.
        If (TypeOf control Is TextBox) Then
            control.ContextMenu = New TextBoxContextMenu(CType(control, TextBox))
        End If

        Dim childControl As Windows.Forms.Control
        For Each childControl In control.Controls
            Me.UpdateControl(childControl)
        Next

    End Sub

    ''' <summary>
    ''' Only Enter is acted on; setting the result on the modal form ends it, and the close passes
    ''' through ClosingHandler's validation.
    ''' </summary>
    Protected Sub KeyDownHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                Me._InnerForm.DialogResult = DialogResult.OK
        End Select
    End Sub

    ''' <summary>
    ''' Only OK closes are validated: a listener that clears Accept cancels the close and keeps the
    ''' form open, otherwise DialogAccepted follows. Cancel closes skip both events.
    ''' </summary>
    Protected Sub ClosingHandler(ByVal sender As Object, ByVal e As CancelEventArgs)
        If Me._InnerForm.DialogResult = DialogResult.OK Then
            Dim args As New CommonDialog.AcceptingDialogEventArgs
            Me.OnAcceptingDialog(args)
            If Not args.Accept Then
                e.Cancel = True
            Else
                Me.OnDialogAccepted()
            End If
        End If
    End Sub

    Protected Sub ClosedHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs after every close, whether accepted or cancelled.
        SIP.Hide()
    End Sub

    ''' <summary>
    ''' Only left clicks are tested against the rectangles PaintHandler stored; disabled or hidden
    ''' buttons are skipped and the first match in collection order wins.
    ''' </summary>
    Protected Sub MouseDownHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
        Select Case e.Button
            Case MouseButtons.Left
                Dim button As CommonDialogButton
                For Each button In Me._Buttons
                    If (button.Enabled And button.Visible) Then
                        Dim buttonRectangle As Rectangle = button.Rect
                        If buttonRectangle.Contains(e.X, e.Y) Then
                            ' The cancel button sets a Cancel result, which closes the form
                            ' without raising ButtonClick or AcceptingDialog.
                            If Object.ReferenceEquals(button, Me._CancelButton) Then
                                Me._InnerForm.DialogResult = DialogResult.Cancel
                            Else
                                ' The toggle flips before ButtonClick is raised, so handlers see
                                ' the new state.
                                If button.Style = CommonDialogButton.ButtonStyle.ToggleButton Then
                                    button.Pushed = Not button.Pushed
                                    Me._InnerForm.Invalidate()
                                End If
                                Me._InnerForm.Capture = False
                                Me.OnButtonClick(New CommonDialog.ButtonClickEventArgs(button))
                            End If

                            Exit For
                        End If
                    End If
                Next

            Case MouseButtons.Middle
                ' Empty On Purpose

            Case MouseButtons.Right
                ' Empty On Purpose

        End Select
    End Sub

    Protected Sub PaintHandler(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' The whole client area is cleared on every paint, even when no header is drawn.
        e.Graphics.Clear(_BackColor)

        If Not Me._DrawHeader Then Exit Sub

        ' With BORDER_WIDTH at 0 the strip spans the full client width and is 24 pixels tall.
        Dim headerArea As New Rectangle(0, 0, Me._InnerForm.ClientSize.Width - BORDER_WIDTH, HEADER_HEIGHT)

        ' Measure Text
        Dim textSize As SizeF = e.Graphics.MeasureString(Me._HeaderText, Me._HeaderFont)

        ' Draw Background Rectangle
        e.Graphics.FillRectangle(Me._HeaderBackBrush, headerArea)

        ' Draw Icon
        Dim textArea As RectangleF
        ' The integer division gives a whole-pixel offset, e.g. a 14-pixel-high title sits at y =
        ' (24 - 14) \ 2 = 5.
        If Me._HeaderIcon Is Nothing Then
            textArea = New RectangleF(BORDER_PADDING, _
                                      BORDER_WIDTH + (HEADER_HEIGHT - textSize.Height) \ 2, _
                                      textSize.Width, _
                                      textSize.Height)
        Else
            e.Graphics.DrawIcon(Me._HeaderIcon, _
                                BORDER_PADDING, _
                                BORDER_WIDTH + (HEADER_HEIGHT - Me._HeaderIcon.Height) \ 2)

            ' With an icon the title moves right by padding, icon width and spacing, e.g. a
            ' 16-pixel icon puts it at x = 4 + 16 + 4 = 24.
            textArea = New RectangleF(BORDER_PADDING + Me._HeaderIcon.Width + ICON_SPACING, _
                                      BORDER_WIDTH + (HEADER_HEIGHT - textSize.Height) \ 2, _
                                      textSize.Width, _
                                      textSize.Height)
        End If

        ' Draw String
        e.Graphics.DrawString(Me._HeaderText, Me._HeaderFont, Me._HeaderForeBrush, textArea)

        ' Draw Buttons
        Dim buttonStartX As Integer = Me._InnerForm.ClientSize.Width - BORDER_PADDING - BORDER_WIDTH
        ' Buttons are placed right to left: on a 240-pixel-wide form buttonStartX begins at 236,
        ' so the first visible button sits at x = 220, the next at 200, and so on.
        Dim button As CommonDialogButton
        For Each button In Me._Buttons
            If button.Visible Then
                ' Every visible button needs an Icon; its size sets the button's hit rectangle.
                Dim buttonArea As New Rectangle(buttonStartX - BUTTON_WIDTH, _
                                        (HEADER_HEIGHT - button.Icon.Height) \ 2, _
                                        button.Icon.Width, _
                                        button.Icon.Height)

                ' This stored rectangle is what MouseDown tests; a hidden button keeps its last
                ' one, but MouseDown skips it through the Visible check.
                button.Rect = buttonArea

                Select Case button.Style
                    Case CommonDialogButton.ButtonStyle.PushButton
                        e.Graphics.DrawIcon(button.Icon, buttonArea.X, buttonArea.Y)

                    ' A toggle button shows PushedIcon while pushed and Icon otherwise.
                    Case CommonDialogButton.ButtonStyle.ToggleButton
                        If button.Pushed Then
                            e.Graphics.DrawIcon(button.PushedIcon, buttonArea.X, buttonArea.Y)
                        Else
                            e.Graphics.DrawIcon(button.Icon, buttonArea.X, buttonArea.Y)
                        End If

                End Select

                buttonStartX = buttonStartX - BUTTON_WIDTH - BUTTON_SPACING
            End If
        Next

    End Sub

    ''' <summary>
    ''' Every button entering the collection, the cancel button included, has its changes forwarded
    ''' to a repaint.
    ''' </summary>
    Protected Sub _Buttons_ButtonAdded(ByVal button As CommonDialogButton) Handles _Buttons.ButtonAdded
        AddHandler button.ButtonUpdated, New CommonDialogButton.ButtonUpdatedEventHandler(AddressOf Me.ButtonUpdatedHandler)
    End Sub

    Protected Sub _Buttons_ButtonRemoved(ByVal button As CommonDialogButton) Handles _Buttons.ButtonRemoved
        ' A new delegate to the same method on the same target matches the one added, so the
        ' subscription is removed.
        RemoveHandler button.ButtonUpdated, New CommonDialogButton.ButtonUpdatedEventHandler(AddressOf Me.ButtonUpdatedHandler)
    End Sub

    ''' <summary>
    ''' Any button change that raises ButtonUpdated repaints the whole form.
    ''' </summary>
    Protected Sub ButtonUpdatedHandler(ByVal button As CommonDialogButton)
        Me._InnerForm.Invalidate()
    End Sub

#End Region
#Region " Input/Output Events "
    ''' <summary>
    ''' Raised for every button except the cancel button.
    ''' </summary>
    Event ButtonClick(ByVal sender As Object, ByVal e As ButtonClickEventArgs)
    Public Class ButtonClickEventArgs
        Inherits EventArgs
        Protected _Button As CommonDialogButton
        Public Sub New(ByVal button As CommonDialogButton)
            Me._Button = button
        End Sub
        Public ReadOnly Property Button() As CommonDialogButton
            Get
                Return Me._Button
            End Get
        End Property
    End Class

    ' Dialog Accepted
    Event DialogAccepted()

    ' Dialog Is Validating Event
    Event AcceptingDialog(ByVal sender As Object, ByVal e As AcceptingDialogEventArgs)
    ''' <summary>
    ''' Accept starts as True; all listeners share one instance, so the last one to set it decides.
    ''' </summary>
    Public Class AcceptingDialogEventArgs
        Inherits EventArgs
        Public Accept As Boolean = True
    End Class
#End Region
#Region " Event Creators "
    ''' <summary>
    ''' Overridable so a derived dialog can act before, instead of, or after the event is raised.
    ''' </summary>
    Protected Overridable Sub OnInitializeDialog()
        RaiseEvent InitializeDialog()
    End Sub

    Protected Overridable Sub OnAcceptingDialog(ByVal e As CommonDialog.AcceptingDialogEventArgs)
        RaiseEvent AcceptingDialog(Me, e)
    End Sub

    Protected Overridable Sub OnDialogAccepted()
        RaiseEvent DialogAccepted()
    End Sub

    Protected Overridable Sub OnButtonClick(ByVal e As CommonDialog.ButtonClickEventArgs)
        RaiseEvent ButtonClick(Me, e)
    End Sub
#End Region
End Class
