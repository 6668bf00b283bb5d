' Owner-drawn, read-only display controls for card fields. The base control paints its text
' vertically centred. When unfocused it draws an optional underline or box border, and when
' focused it fills with a focus colour and draws a rectangle. Protected content shows a fixed mask
' and a closed or opened switch icon, toggled by a left click or Space. ScrollableTextBox paints
' through an off-screen bitmap and scrolls by vertical drag, and Link opens its text as a URI. The
' brushes and pens are rebuilt when their colours change and released in Dispose.
Namespace ReadOnlyControls
	Public Class TextControl
		Inherits Control

#Region "Members"
		Public Enum BorderStyleEnum
			None
			Underline
			Box
		End Enum

		Protected Const BORDER_PADDING As Integer = 2
		Protected Const BORDER_WIDTH As Integer = 1
		''' <summary>
		''' Drawn instead of the text while hidden. It is the same mask for every text, so its width
		''' does not follow the text's length.
		''' </summary>
		Protected Const PROTECTED_STRING As String = "**********"

		Protected _Protected As Boolean = False
		Protected _BorderColor As Color = Color.Black
		Protected _BorderStyle As BorderStyleEnum = BorderStyleEnum.None
		Protected _FocusColor As Color = Color.White
		''' <summary>
		''' Starts True, so protected content is masked until the user toggles it. The flag keeps
		''' its value if Protected is later switched off and on.
		''' </summary>
		Protected _Hidden As Boolean = True
		Protected _ForeBrush As SolidBrush
		Protected _BorderPen As Pen
		Protected _FocusPen As Pen
		Private _Disposed As Boolean = False

		''' <summary>
		''' Shared by every instance and loaded once, which is why Dispose does not release them.
		''' </summary>
		Protected Shared _ClosedSwitchIcon As Icon = ResourceManager.GetIcon("ClosedSwitch.ico")
		Protected Shared _OpenedSwitchIcon As Icon = ResourceManager.GetIcon("OpenedSwitch.ico")
#End Region

#Region "Public methods"
		Public Sub New()
			MyBase.New()
			_ForeBrush = New SolidBrush(ForeColor)
			_BorderPen = New Pen(_BorderColor)
			' The focus rectangle is drawn in the border colour too. FocusColor only fills the
			' focused background.
			_FocusPen = New Pen(_BorderColor)
			ContextMenu = New ContextMenu
			AddHandler ContextMenu.Popup, AddressOf ContextMenuPopupHandler
			' BuildContextMenu is overridable and runs from this constructor, so an override runs
			' before the subclass's own constructor body and must not depend on fields that body
			' sets.
			BuildContextMenu()
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			' The flag makes a second Dispose call do nothing, so the brush and pens are not
			' released twice.
			If (Not _Disposed) Then
				If (disposing) Then
					' Release the managed resources.
					_ForeBrush.Dispose()
					_BorderPen.Dispose()
					_FocusPen.Dispose()
				End If
				_Disposed = True
				' Release the unmanaged resources.
				MyBase.Dispose(disposing) ' Release the base class.
			End If
		End Sub

		Public Overrides Property Text() As String
			Get
				Return MyBase.Text
			End Get
			Set(ByVal Value As String)
				MyBase.Text = Value
				Invalidate()
			End Set
		End Property

		Public Property [Protected]() As Boolean
			Get
				Return _Protected
			End Get
			Set(ByVal Value As Boolean)
				_Protected = Value
				Invalidate()
			End Set
		End Property

		Public Overrides Property Font() As Font
			Get
				Return MyBase.Font
			End Get
			Set(ByVal Value As Font)
				MyBase.Font = Value
				Invalidate()
			End Set
		End Property

		Public Overrides Property ForeColor() As Color
			Get
				Return MyBase.ForeColor
			End Get
			Set(ByVal Value As Color)
				MyBase.ForeColor = Value
				' The old brush is released before its replacement is created. Both OnPaint
				' methods draw only with _ForeBrush.
				_ForeBrush.Dispose()
				_ForeBrush = New SolidBrush(MyBase.ForeColor)
				Invalidate()
			End Set
		End Property

		Public Property BorderColor() As Color
			Get
				Return _BorderColor
			End Get
			Set(ByVal Value As Color)
				_BorderColor = Value
				' Both pens take the new border colour, so the focus rectangle follows BorderColor
				' as well.
				_BorderPen.Dispose()
				_BorderPen = New Pen(_BorderColor)
				_FocusPen.Dispose()
				_FocusPen = New Pen(_BorderColor)
				Invalidate()
			End Set
		End Property

		Public Property BorderStyle() As BorderStyleEnum
			Get
				Return _BorderStyle
			End Get
			Set(ByVal Value As BorderStyleEnum)
				_BorderStyle = Value
				Invalidate()
			End Set
		End Property

		Public Property FocusColor() As Color
			Get
				Return _FocusColor
			End Get
			Set(ByVal Value As Color)
				_FocusColor = Value
				Invalidate()
			End Set
		End Property
#End Region

#Region "Protected methods"
		Protected Overridable Sub BuildContextMenu()
			Dim CopyMenuItem As New MenuItem
			CopyMenuItem.Text = ResourceManager.GetString("UI.0006")
			AddHandler CopyMenuItem.Click, AddressOf CopyContextMenuClick
			ContextMenu.MenuItems.Add(CopyMenuItem)
		End Sub

		Protected Sub ContextMenuPopupHandler(ByVal sender As Object, ByVal e As EventArgs)
			If (Not Me.Focused) Then
				' Focusing on popup makes the control repaint in its focused style while its menu
				' is open.
				Focus()
			End If
		End Sub

		Protected Sub CopyContextMenuClick(ByVal sender As Object, ByVal e As EventArgs)
			' Copies the real Text even while a protected value is shown masked.
			SystemClipboard.SetText(Text)
		End Sub
#End Region

#Region "OnEvent methods"
		Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
			MyBase.OnMouseDown(e)

			' Every button press focuses the control first, so even a right-click repaints it as
			' focused.
			Focus()

			Select Case e.Button
				Case MouseButtons.Right

				Case MouseButtons.Left
					' A left click anywhere in the control toggles the mask, not only a click on
					' the switch icon.
					If ([Protected]) Then
						_Hidden = Not _Hidden
						Invalidate()
					End If

				Case MouseButtons.Middle

			End Select
		End Sub

		Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
			MyBase.OnKeyDown(e)

			Select Case e.KeyCode
				Case Keys.Space
					If ([Protected]) Then
						_Hidden = Not _Hidden
						Invalidate()
					End If
			End Select
		End Sub

		Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
			MyBase.OnGotFocus(e)
			' The background depends on Focused, so gaining or losing focus must trigger a
			' repaint.
			Invalidate()
		End Sub

		Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
			MyBase.OnLostFocus(e)
			Invalidate()
		End Sub

		Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
			' The protected branches reserve the icon's width at the right edge. For example, with
			' a width of 100 and a 16-pixel icon, the text box starts at x = 2 and is 100 - 16 - 4
			' = 80 wide. With a height of 20 and text 13 high, it starts at y = 3.5.
			If ([Protected]) Then
				If (_Hidden) Then
					Dim StringMeasure As SizeF = e.Graphics.MeasureString(PROTECTED_STRING, Font)	   'Measure string
					Dim textRect As New RectangleF(BORDER_PADDING, (ClientSize.Height - StringMeasure.Height) / 2, ClientSize.Width - _ClosedSwitchIcon.Width - BORDER_PADDING * 2, StringMeasure.Height) 	' Text location

					' The icon sits flush against the right edge and is vertically centred with
					' integer division.
					e.Graphics.DrawIcon(_ClosedSwitchIcon, ClientSize.Width - _ClosedSwitchIcon.Width, (ClientSize.Height - _ClosedSwitchIcon.Height) \ 2)
					e.Graphics.DrawString(PROTECTED_STRING, Font, _ForeBrush, textRect)
				Else
					Dim StringMeasure As SizeF = e.Graphics.MeasureString(Text, Font)	   'Measure string
					Dim textRect As New RectangleF(BORDER_PADDING, (ClientSize.Height - StringMeasure.Height) / 2, ClientSize.Width - _OpenedSwitchIcon.Width - BORDER_PADDING * 2, StringMeasure.Height) 	' Text location

					e.Graphics.DrawIcon(_OpenedSwitchIcon, ClientSize.Width - _OpenedSwitchIcon.Width, (ClientSize.Height - _OpenedSwitchIcon.Height) \ 2)
					e.Graphics.DrawString(Text, Font, _ForeBrush, textRect)
				End If
			Else
				Dim StringMeasure As SizeF = e.Graphics.MeasureString(Text, Font)	   'Measure string
				Dim textRect As New RectangleF(BORDER_PADDING, (ClientSize.Height - StringMeasure.Height) / 2, ClientSize.Width - BORDER_PADDING * 2, StringMeasure.Height) 	' Text location

				e.Graphics.DrawString(Text, Font, _ForeBrush, textRect)
			End If
		End Sub

		Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
			' A focused control skips the base background and the border style and draws only the
			' focus fill and rectangle.
			If (Focused) Then
				e.Graphics.Clear(_FocusColor)
				e.Graphics.DrawRectangle(_FocusPen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
			Else
				MyBase.OnPaintBackground(e)
				Select Case _BorderStyle
					Case BorderStyleEnum.Underline
						' The last visible pixel row and column are Height - 1 and Width - 1, so
						' the lines sit on the control's edge.
						e.Graphics.DrawLine(_BorderPen, 0, ClientSize.Height - 1, ClientSize.Width - 1, ClientSize.Height - 1)
					Case BorderStyleEnum.Box
						e.Graphics.DrawRectangle(_BorderPen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
				End Select
			End If
		End Sub
#End Region
	End Class

#Region "TextBox"
	Public Class TextBox
		Inherits ReadOnlyControls.TextControl
	End Class
#End Region

#Region "ScrollableTextBox"
	Public Class ScrollableTextBox
		Inherits TextControl

#Region "Members"
		Protected Const MOUSE_WHEEL_STEP_LENGTH As Integer = 10

		''' <summary>
		''' Committed scroll offset of the text. It is zero or negative, and a more negative value
		''' moves the text further up.
		''' </summary>
		Protected _CurrentScroll As Integer = 0
		Protected _DragStartPoint As Integer = 0
		''' <summary>
		''' Offset of a drag still in progress. Painting adds it to _CurrentScroll until mouse up
		''' commits it.
		''' </summary>
		Protected _DragDelta As Integer = 0

		Protected Shared _ScrollableControlIcon As Icon = ResourceManager.GetIcon("ScrollableControl.ico")
#End Region

#Region "OnEvent methods"
		Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
			Select Case e.Button
				Case MouseButtons.Left
					' This rectangle matches where OnPaint draws the switch icon. A left press
					' outside it starts a drag and reaches the base as a button-less event, so the
					' base only focuses and does not toggle the mask. A press on the icon still
					' toggles.
					Dim IconRectangle As New Rectangle(ClientSize.Width - _ClosedSwitchIcon.Width - BORDER_PADDING, BORDER_PADDING, _ClosedSwitchIcon.Width, _ClosedSwitchIcon.Height)	 ' Pin location
					If (Not IconRectangle.Contains(e.X, e.Y)) Then
						_DragStartPoint = e.Y
						_DragDelta = 0
						e = New MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, e.X, e.Y, 0)
					End If
				Case MouseButtons.Right

				Case MouseButtons.Middle

			End Select
			MyBase.OnMouseDown(e)
		End Sub

		Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
			MyBase.OnMouseMove(e)
			Dim IconRectangle As New Rectangle(ClientSize.Width - _ClosedSwitchIcon.Width - BORDER_PADDING, BORDER_PADDING, _ClosedSwitchIcon.Width, _ClosedSwitchIcon.Height)	 ' Pin location
			If (IconRectangle.Contains(e.X, e.Y)) Then Return

			Select Case e.Button
				Case MouseButtons.Right

				Case MouseButtons.Left
					_DragDelta = e.Y - _DragStartPoint
					' Keeps the total offset at 0 or below, so text cannot be dragged down past
					' its top. For example, with a scroll of -30 and a drag of +50, the sum is 20,
					' so the delta becomes 30 and the total is 0. There is no lower bound.
					If (_CurrentScroll + _DragDelta > 0) Then _DragDelta = -_CurrentScroll

					Invalidate()
				Case MouseButtons.Middle

			End Select
		End Sub

		Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
			MyBase.OnMouseUp(e)
			Dim IconRectangle As New Rectangle(ClientSize.Width - _ClosedSwitchIcon.Width - BORDER_PADDING, BORDER_PADDING, _ClosedSwitchIcon.Width, _ClosedSwitchIcon.Height)	 ' Pin location
			' A drag released over the icon is still committed.
			If (IconRectangle.Contains(e.X, e.Y)) AndAlso _DragDelta = 0 Then Return

			Select Case e.Button
				Case MouseButtons.Left
					' Commits the raw drag distance and then applies the same upper clamp. For
					' example, -30 + 50 = 20 becomes 0, matching what the drag displayed.
					_CurrentScroll += e.Y - _DragStartPoint

					If (_CurrentScroll > 0) Then _CurrentScroll = 0
					_DragDelta = 0
					Invalidate()
				Case MouseButtons.Right

				Case MouseButtons.Middle

			End Select
		End Sub

		Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
			' The buffer bitmap excludes the padding on both sides, so an area no larger than the
			' padding would give a bitmap of zero or negative size.
			If (ClientSize.Width <= BORDER_PADDING * 2) OrElse _
				(ClientSize.Height <= BORDER_PADDING * 2) Then Return

			Dim BufferBitmap As New Bitmap(ClientSize.Width - BORDER_PADDING * 2, ClientSize.Height - BORDER_PADDING * 2)
			Dim BufferGraphicsSurface As Graphics = Graphics.FromImage(BufferBitmap)
			' The rectangle starts at the scroll offset and grows by the same amount, so its
			' bottom stays at the buffer's bottom. For example, with a 100-pixel buffer and an
			' offset of -40, y = -40 and height = 140, and the bitmap clips the part above its
			' top.
			Dim TextRect As New RectangleF(0, _CurrentScroll + _DragDelta, ClientSize.Width - BORDER_PADDING * 2, -(_CurrentScroll + _DragDelta) + ClientSize.Height - BORDER_PADDING * 2) ' Text location

			Dim BufferText As String
			If (Me.Protected And _Hidden) Then
				BufferText = PROTECTED_STRING
			Else
				BufferText = Text
			End If

			' The buffer covers everything inside the padding. Only the 2-pixel margin keeps what
			' OnPaintBackground drew, including the border.
			If (Focused) Then
				BufferGraphicsSurface.Clear(_FocusColor)
			Else
				BufferGraphicsSurface.Clear(BackColor)
			End If
			BufferGraphicsSurface.DrawString(BufferText, MyBase.Font, _ForeBrush, TextRect)
			e.Graphics.DrawImage(BufferBitmap, BORDER_PADDING, BORDER_PADDING)

			If ([Protected]) Then
				' An icon is drawn only when it fits the control's height together with the top
				' and bottom padding.
				If (_ClosedSwitchIcon.Height + BORDER_PADDING * 2) <= ClientSize.Height Then
					If (_Hidden) Then
						e.Graphics.DrawIcon(_ClosedSwitchIcon, ClientSize.Width - _ClosedSwitchIcon.Width - BORDER_PADDING, BORDER_PADDING)
					Else
						e.Graphics.DrawIcon(_OpenedSwitchIcon, ClientSize.Width - _OpenedSwitchIcon.Width - BORDER_PADDING, BORDER_PADDING)
					End If
				End If
			ElseIf (Focused) Then
				If (_ScrollableControlIcon.Height + BORDER_PADDING * 2) <= ClientSize.Height Then
					e.Graphics.DrawIcon(_ScrollableControlIcon, ClientSize.Width - _ScrollableControlIcon.Width - BORDER_PADDING, BORDER_PADDING)
				End If
			End If

			BufferGraphicsSurface.Dispose()
			BufferBitmap.Dispose()
		End Sub
#End Region
	End Class
#End Region

#Region "Link"
	Public Class Link
		Inherits ReadOnlyControls.TextControl

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Replaces the base menu and runs from the base constructor. In a WinForms menu, a "-"
		''' item is drawn as a separator.
		''' </summary>
		Protected Overrides Sub BuildContextMenu()
			Dim OpenLinkMenuItem As New MenuItem
			Dim SeparatorMenuItem As New MenuItem
			Dim CopyMenuItem As New MenuItem

			OpenLinkMenuItem.Text = ResourceManager.GetString("UI.0011")
			SeparatorMenuItem.Text = "-"
			CopyMenuItem.Text = ResourceManager.GetString("UI.0006")

			AddHandler OpenLinkMenuItem.Click, AddressOf OpenLinkContextMenuClick
			AddHandler CopyMenuItem.Click, AddressOf CopyContextMenuClick

			ContextMenu.MenuItems.Add(OpenLinkMenuItem)
			ContextMenu.MenuItems.Add(SeparatorMenuItem)
			ContextMenu.MenuItems.Add(CopyMenuItem)
		End Sub

#Region "Protected Methods"
		Protected Sub OpenLinkContextMenuClick(ByVal sender As Object, ByVal e As EventArgs)
			OpenLink()
		End Sub

		Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
			MyBase.OnMouseUp(e)

			Select Case e.Button
				Case MouseButtons.Left
					' The link opens only when the release happens inside the control. A protected
					' link never opens on click, because its left press toggles the mask in the
					' base class instead.
					If (ClientRectangle.Contains(e.X, e.Y)) AndAlso (Not [Protected]) Then
						OpenLink()
					End If
			End Select
		End Sub

		Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
			MyBase.OnKeyDown(e)

			Select Case e.KeyCode
				Case Keys.Space
					' For a protected link, the base class has already used Space to toggle the
					' mask, so the link is not opened.
					If ([Protected]) Then Return

					OpenLink()
			End Select
		End Sub

		Protected Sub OpenLink()
			' UriBuilder adds a default http scheme to text that has none. Text that makes no link,
			' such as a host name with spaces, opens nothing.
			Try
				Dim Uri As New UriBuilder(Text)
				Shell.Execute(Uri.Uri.AbsoluteUri)
			Catch ex As UriFormatException
			End Try
		End Sub
#End Region
	End Class
#End Region

#Region "ComboBox"
	Public Class ComboBox
		Inherits TextControl

	End Class
#End Region
End Namespace
