Option Strict On
Option Explicit On

''' <summary>
''' TabControl for smart device
''' </summary>
Public Class TabControl
    Inherits ContainerControl

    ''' <summary>
    ''' This is the height of the header strip and also the top offset of the page area. The
    ''' page and the scroll bar both start at this y.
    ''' </summary>
    Protected Const HEADER_HEIGHT As Integer = 22
    Protected Const SCROLLBAR_SMALL_CHANGE As Integer = 8
    ''' <summary>
    ''' This value is part of the Maximum formula in UpdateLayout, so changing it shifts Maximum
    ''' along with it.
    ''' </summary>
    Protected Const SCROLLBAR_LARGE_CHANGE As Integer = 24

    Protected _Header As Header
    Protected _ScrollBar As VScrollBar
    Protected _ScrollBarWidth As Integer = 13

    ''' <summary>
    ''' Nothing until a page is chosen. While it is Nothing, SetCurrentPage hides every page.
    ''' </summary>
    Protected _CurrentPage As TabPage = Nothing
    Protected _SuspendLayout As Boolean = False

    Public Sub New()
        '' set up header
        _Header = New Header(Me)
        _Header.Location = New Point(0, 0)
        ' ClientSize may not be final at construction, so OnResize repeats this sizing through
        ' UpdateLayout.
        _Header.Size = New Size(ClientSize.Width, HEADER_HEIGHT)
        _Header.Visible = True
        Me.Controls.Add(_Header)

        '' set up scroll bar
        _ScrollBar = New VScrollBar()
        _ScrollBar.Location = New Point(ClientSize.Width - _ScrollBarWidth, HEADER_HEIGHT)
        _ScrollBar.Size = New Size(_ScrollBarWidth, ClientSize.Height - HEADER_HEIGHT)
        _ScrollBar.Visible = False
        Me.Controls.Add(_ScrollBar)
        _ScrollBar.Minimum = 0
        ' The range stays empty until a page taller than the visible area makes UpdateLayout
        ' set a real Maximum.
        _ScrollBar.Maximum = 0
        _ScrollBar.Value = 0
        _ScrollBar.SmallChange = SCROLLBAR_SMALL_CHANGE
        _ScrollBar.LargeChange = SCROLLBAR_LARGE_CHANGE
        AddHandler _ScrollBar.ValueChanged, AddressOf ScrollBarValueChangedHandler

    End Sub

#Region " Dispose "

    Private _Disposed As Boolean = False

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not _Disposed Then
            ' The header is also a child control. Its own _Disposed flag makes any second
            ' Dispose call through the base class have no effect.
            If disposing AndAlso _Header IsNot Nothing Then
                _Header.Dispose()
            End If
            _Disposed = True
            MyBase.Dispose(disposing)
        End If
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' For convenience only, set or get _Header.HeaderFont
    ''' </summary>
    ''' 
    Public Property HeaderFont() As Font
        Get
            Return _Header.HeaderFont
        End Get
        Set(ByVal Value As Font)
            _Header.HeaderFont = Value
        End Set
    End Property

    ''' <summary>
    ''' For convenience only, set or get _Header.HighlightFont
    ''' </summary>
    ''' 
    Public Property HighlightFont() As Font
        Get
            Return _Header.HighlightFont
        End Get
        Set(ByVal Value As Font)
            _Header.HighlightFont = Value
        End Set
    End Property

    ''' <summary>
    ''' For convenience only, set or get _Header.HeaderBackColor
    ''' </summary>
    ''' 
    Public Property HeaderBackColor() As Color
        Get
            Return _Header.HeaderBackColor
        End Get
        Set(ByVal Value As Color)
            _Header.HeaderBackColor = Value
        End Set
    End Property

    ''' <summary>
    ''' For convenience only, set or get _Header.HeaderForeColor
    ''' </summary>
    ''' 
    Public Property HeaderForeColor() As Color
        Get
            Return _Header.HeaderForeColor
        End Get
        Set(ByVal Value As Color)
            _Header.HeaderForeColor = Value
        End Set
    End Property

    ''' <summary>
    ''' For convenience only, set or get _Header.HighlightBackColor
    ''' </summary>
    ''' 
    Public Property HighlightBackColor() As Color
        Get
            Return _Header.HighlightBackColor
        End Get
        Set(ByVal Value As Color)
            _Header.HighlightBackColor = Value
        End Set
    End Property

    ''' <summary>
    ''' For convenience only, set or get _Header.HighlightForeColor
    ''' </summary>
    ''' 
    Public Property HighlightForeColor() As Color
        Get
            Return _Header.HighlightForeColor
        End Get
        Set(ByVal Value As Color)
            _Header.HighlightForeColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Set current page to be activated (visible) and reset the layout
    ''' </summary>
    ''' 
    Public Property CurrentPage() As TabPage
        Get
            Return _CurrentPage
        End Get
        Set(ByVal Value As TabPage)
            ' Assigning a page that is not a child of this control hides all child pages.
            _CurrentPage = Value
            SetCurrentPage()
        End Set
    End Property

    ''' <summary>
    ''' Total height for client area of tab page
    ''' </summary>
    Public ReadOnly Property TabPageHeight() As Integer
        Get
            ' This is the visible height below the header strip. It is the limit
            ' PreferredHeight is compared against to decide whether scrolling is needed.
            Return ClientSize.Height - HEADER_HEIGHT
        End Get
    End Property

    ''' <summary>
    ''' Indicate whether UpdateLayout() is suspended
    ''' </summary>
    ''' 
    Public Property SuspendLayout() As Boolean
        Get
            Return _SuspendLayout
        End Get
        Set(ByVal Value As Boolean)
            _SuspendLayout = Value
        End Set
    End Property

#End Region

#Region " Layout"

    ''' <summary>
    ''' Set focus to first tab page
    ''' </summary>
    ''' 
    Public Sub FocusFirstPage()
        Dim c As Windows.Forms.Control
        Dim page As TabPage

        ' The first TabPage in Controls order is chosen. If there are none, _CurrentPage keeps
        ' its previous value.
        For Each c In Me.Controls
            If (TypeOf (c) Is TabPage) Then
                page = CType(c, TabPage)
                _CurrentPage = page
                Exit For
            End If
        Next

        SetCurrentPage()
    End Sub

    ''' <summary>
    ''' Scroll to show control
    ''' </summary>
    ''' <param name="control">the control to be show</param>
    ''' 
    Public Sub EnsureVisible(ByVal control As Windows.Forms.Control)
        ' -(_CurrentPage.Top - HEADER_HEIGHT) is the current scroll offset, and control
        ' coordinates are taken relative to the current page. For example, a page Top of -28
        ' means an offset of 50, so a control with Top 30 scrolls to 30. _CurrentPage must be
        ' set before this is called.
        If (control.Top < (0 - (_CurrentPage.Top - HEADER_HEIGHT))) Then
            _ScrollBar.Value = control.Top
        End If

        ' This scrolls so the control's bottom lines up with the bottom of the visible area.
        ' For example, with a visible height of 200 and control Bottom 260, the value becomes
        ' 60. Each assignment re-lays out the page through ValueChanged.
        If (control.Bottom > (0 - (_CurrentPage.Top - HEADER_HEIGHT) + (ClientSize.Height - HEADER_HEIGHT))) Then
            _ScrollBar.Value = control.Bottom - (ClientSize.Height - HEADER_HEIGHT)
        End If
    End Sub

    ''' <summary>
    ''' Activate the current page and make it the only visible page.
    ''' </summary>
    ''' 
    Protected Sub SetCurrentPage()
        Dim c As Windows.Forms.Control
        Dim page As TabPage
        '' Make current page visible and all other invisible
        For Each c In Me.Controls
            If (TypeOf (c) Is TabPage) Then
                page = CType(c, TabPage)
                ' At most one page is visible at a time. Every other TabPage child is hidden,
                ' even if it was shown before.
                page.Visible = (page Is _CurrentPage)
            End If
        Next

        '' Relayout
        UpdateLayout()
    End Sub

    ''' <summary>
    ''' Raised when scroll bar value is changed. Used to obtain new scroll bar position for positioning TabPage.
    ''' </summary>
    ''' <param name="sender">the sender object</param>
    ''' <param name="e">EventArgs instance containing event data</param>
    ''' 
    Protected Sub ScrollBarValueChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
        UpdateLayout()
    End Sub

    ''' <summary>
    ''' Update layout of _ScrollBar and _CurrentPage
    ''' </summary>
    ''' <param name="e">EventArgs instance containing the event data</param>
    ''' 
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)

        UpdateLayout()
    End Sub

    ''' <summary>
    ''' Update layout of _ScrollBar and _CurrentPage
    ''' </summary>
    ''' 
    Public Sub UpdateLayout()
        ' While suspended, nothing is laid out, not even the header or scroll bar. Clearing
        ' the flag does not relayout, so the caller must call UpdateLayout afterwards.
        If (_SuspendLayout) Then
            Exit Sub
        End If

        '' update layout of _Header
        _Header.Location = New Point(0, 0)
        _Header.Size = New Size(ClientSize.Width, HEADER_HEIGHT)

        '' update layout of _ScrollBar
        _ScrollBar.Location = New Point(ClientSize.Width - _ScrollBarWidth, HEADER_HEIGHT)
        _ScrollBar.Size = New Size(_ScrollBarWidth, ClientSize.Height - HEADER_HEIGHT)

        ' With no current page, only the header and scroll bar are positioned. Any visible
        ' scroll bar keeps its old state.
        If (_CurrentPage Is Nothing) Then
            Exit Sub
        End If

        '' update layout of current page
        Dim scrollBarValue As Integer = _ScrollBar.Value

        ' The offset is clamped so the bottom of the page never rises above the bottom of the
        ' visible area, such as after the control grows taller. For example, with value 150,
        ' PreferredHeight 400 and a new visible height of 300, the offset becomes 100.
        If (scrollBarValue > (_CurrentPage.PreferredHeight - (ClientSize.Height - HEADER_HEIGHT))) Then
            scrollBarValue = _CurrentPage.PreferredHeight - (ClientSize.Height - HEADER_HEIGHT)
        End If
        ' A page whose PreferredHeight is still the default of 0 always takes this branch, so
        ' it gets no scroll bar.
        If (_CurrentPage.PreferredHeight <= (ClientSize.Height - HEADER_HEIGHT)) Then
            '' if current page can be viewed fully at the size of client area (without scroll bar),
            '' do not activate scroll bar and reset layout of current page
            Me._ScrollBar.Visible = False
            ' Resetting a non-zero value raises ValueChanged, which re-enters UpdateLayout
            ' through the handler. On re-entry the value is already 0, so it does not recurse
            ' again.
            Me._ScrollBar.Value = 0

            '' _CurrentPage.SuspendLayout is set to prevent repeated invocation of self sizing,
            '' which may be quite time consuming
            '' 
            _CurrentPage.SuspendLayout = True
            _CurrentPage.Location = New Point(0, HEADER_HEIGHT)
            _CurrentPage.Size = New Size(ClientSize.Width, ClientSize.Height - HEADER_HEIGHT)
            _CurrentPage.SuspendLayout = False
            _CurrentPage.UpdateLayout()
        Else
            '' if current page needs more space than the client area can provide, 
            '' activate scroll bar and reset layout of current page
            Me._ScrollBar.Visible = True
            Me._ScrollBar.Minimum = 0
            ' Windows scroll bars only reach Maximum - LargeChange + 1, so LargeChange - 1 is
            ' added back to let the value reach the full overflow. For example, with
            ' PreferredHeight 400 and a visible height of 200, the overflow is 200 and Maximum
            ' is 223, which makes the highest reachable value 223 - 24 + 1 = 200.
            Me._ScrollBar.Maximum = _CurrentPage.PreferredHeight - (ClientSize.Height - HEADER_HEIGHT) + SCROLLBAR_LARGE_CHANGE - 1
            Me._ScrollBar.SmallChange = SCROLLBAR_SMALL_CHANGE
            Me._ScrollBar.LargeChange = SCROLLBAR_LARGE_CHANGE

            '' _CurrentPage.SuspendLayout is set to prevent repeated invocation of self sizing,
            '' which may be quite time consuming
            '' 
            _CurrentPage.SuspendLayout = True
            ' The page is moved up by the scroll offset and slides under the header. For
            ' example, with offset 50 the page Top is 22 - 50 = -28.
            _CurrentPage.Location = New Point(0, HEADER_HEIGHT - scrollBarValue)
            ' Width leaves room for the scroll bar, and height is the page's full
            ' PreferredHeight rather than the visible height.
            _CurrentPage.Size = New System.Drawing.Size(ClientSize.Width - _ScrollBarWidth, _CurrentPage.PreferredHeight)
            _CurrentPage.SuspendLayout = False
            _CurrentPage.UpdateLayout()
        End If
    End Sub

#End Region

#Region " TabPage "

    Public Class TabPage
        Inherits ContainerControl

        Protected _Title As String = ""
        ''' <summary>
        ''' This value drives the scroll range in TabControl.UpdateLayout. A change takes effect
        ''' only at the next UpdateLayout.
        ''' </summary>
        Protected _PreferredHeight As Integer = 0
        ''' <summary>
        ''' The Header assigns this during each paint, and clicks are hit-tested against the
        ''' rectangles from the last paint. It stays empty until the first paint.
        ''' </summary>
        Protected _TabRect As Rectangle
        Protected _SuspendLayout As Boolean = False

        Protected _ParentTabControl As TabControl

        Public Sub New()
            '' do nothing here
        End Sub


        ''' <summary>
        ''' Get and set tab page title, which will be shown on the _Header
        ''' </summary>
        ''' 
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
            End Set
        End Property

        ''' <summary>
        ''' Get and set the preferred height of tab page
        ''' </summary>
        ''' 
        Public Property PreferredHeight() As Integer
            Get
                Return _PreferredHeight
            End Get
            Set(ByVal value As Integer)
                _PreferredHeight = value
            End Set
        End Property

        ''' <summary>
        ''' Get and set the rectangle of the tab
        ''' </summary>
        ''' 
        Public Property TabRect() As Rectangle
            Get
                Return _TabRect
            End Get
            Set(ByVal value As Rectangle)
                _TabRect = value
            End Set
        End Property

        ''' <summary>
        ''' Indicate whether UpdateLayout() is suspended
        ''' </summary>
        ''' 
        Public Property SuspendLayout() As Boolean
            Get
                Return _SuspendLayout
            End Get
            Set(ByVal Value As Boolean)
                _SuspendLayout = Value
            End Set
        End Property

        ''' <summary>
        ''' Return parent control (should be a TabControl) cast to TabControl
        ''' </summary>
        '''
        Public ReadOnly Property ParentTabControl() As TabControl
            Get
                ' This returns Nothing when the page has no parent. CType throws
                ' InvalidCastException when the parent is some other control type.
                Return CType(Me.Parent, TabControl)
            End Get
        End Property

        ''' <summary>
        ''' TabControl calls this once after each reposition, after clearing SuspendLayout, so
        ''' an override sees the final Location and Size.
        ''' </summary>
        Public Overridable Sub UpdateLayout()
            '' do nothing here
        End Sub

    End Class

#End Region

#Region " Header "

    Protected Class Header
        Inherits Control

        Protected Const LABEL_PADDING As Integer = 4
        Protected Const HIGHLIGHT_PADDING As Integer = 2
        Protected Const CONTEXT_MENU_ICON_WIDTH As Integer = 16
        Protected Const CONTEXT_MENU_ICON_HEIGHT As Integer = 16

        Protected _TabControl As TabControl

        Protected _HeaderFont As Font = ApplicationStyleSheet.TabHeaderFont
        Protected _HighlightFont As Font = ApplicationStyleSheet.TabHighlightFont
        Protected _HeaderBackColor As Color = ApplicationStyleSheet.TabHeaderBackColor
        Protected _HeaderForeColor As Color = ApplicationStyleSheet.TabHeaderForeColor
        Protected _HighlightBackColor As Color = ApplicationStyleSheet.TabHighlightBackColor
        Protected _HighlightForeColor As Color = ApplicationStyleSheet.TabHighlightForeColor

        Protected _HeaderBackBrush As SolidBrush
        Protected _HeaderForeBrush As SolidBrush
        Protected _HighlightBackBrush As SolidBrush
        Protected _HighlightForeBrush As SolidBrush

        Protected _ContextMenu As New ContextMenu()

        ''' <summary>
        ''' The brushes are built from the style sheet colours here. The colour setters replace
        ''' them, since a SolidBrush keeps the colour it was created with.
        ''' </summary>
        Public Sub New(ByVal owner As TabControl)
            _TabControl = owner

            _HeaderBackBrush = New SolidBrush(_HeaderBackColor)
            _HeaderForeBrush = New SolidBrush(_HeaderForeColor)
            _HighlightBackBrush = New SolidBrush(_HighlightBackColor)
            _HighlightForeBrush = New SolidBrush(_HighlightForeColor)
        End Sub

#Region " Dispose"

        Private _Disposed As Boolean = False

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not _Disposed Then
                If disposing Then
                    _HeaderBackBrush.Dispose()
                    _HeaderForeBrush.Dispose()
                    _HighlightBackBrush.Dispose()
                    _HighlightForeBrush.Dispose()
                End If
                _Disposed = True
                MyBase.Dispose(disposing)
            End If
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Get and set the header font
        ''' </summary>
        ''' 
        Public Property HeaderFont() As Font
            Get
                Return _HeaderFont
            End Get
            Set(ByVal Value As Font)
                _HeaderFont = Value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Get and set the highlight font
        ''' </summary>
        ''' 
        Public Property HighlightFont() As Font
            Get
                Return _HighlightFont
            End Get
            Set(ByVal Value As Font)
                _HighlightFont = Value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Get and set the header background color
        ''' </summary>
        '''
        Public Property HeaderBackColor() As Color
            Get
                Return _HeaderBackColor
            End Get
            Set(ByVal Value As Color)
                _HeaderBackColor = Value
                _HeaderBackBrush.Dispose()
                _HeaderBackBrush = New SolidBrush(_HeaderBackColor)
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Get and set the header foreground color
        ''' </summary>
        ''' 
        Public Property HeaderForeColor() As Color
            Get
                Return _HeaderForeColor
            End Get
            Set(ByVal Value As Color)
                _HeaderForeColor = Value
                ' The old brush is disposed before being replaced, so only one brush per
                ' colour is held at a time.
                _HeaderForeBrush.Dispose()
                _HeaderForeBrush = New SolidBrush(_HeaderForeColor)
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Get and set the highlight background color
        ''' </summary>
        ''' 
        Public Property HighlightBackColor() As Color
            Get
                Return _HighlightBackColor
            End Get
            Set(ByVal Value As Color)
                _HighlightBackColor = Value
                _HighlightBackBrush.Dispose()
                _HighlightBackBrush = New SolidBrush(_HighlightBackColor)
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Get and set the highlight foreground color
        ''' </summary>
        ''' 
        Public Property HighlightForeColor() As Color
            Get
                Return _HighlightForeColor
            End Get
            Set(ByVal Value As Color)
                _HighlightForeColor = Value
                _HighlightForeBrush.Dispose()
                _HighlightForeBrush = New SolidBrush(_HighlightForeColor)
                Invalidate()
            End Set
        End Property

#End Region

#Region " Layout"

        ''' <summary>
        ''' Handle mouse down event
        ''' </summary>
        ''' 
        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)

            Select Case e.Button
                Case (MouseButtons.Left)
                    ' The rightmost icon strip is checked before any tab rectangle, so clicks
                    ' there always open the menu even if a tab rectangle overlaps it.
                    If (e.X > (ClientSize.Width - CONTEXT_MENU_ICON_WIDTH)) Then
                        _ContextMenu.Show(Me, New System.Drawing.Point(e.X, e.Y))
                    Else
                        Dim c As Windows.Forms.Control
                        Dim page As TabPage
                        Dim tabRect As Rectangle
                        For Each c In _TabControl.Controls
                            If (TypeOf (c) Is TabPage) Then
                                page = CType(c, TabPage)
                                tabRect = page.TabRect
                                If (tabRect.Contains(e.X, e.Y)) Then
                                    Invalidate()
                                    ' The field is set directly and then SetCurrentPage is
                                    ' called, which matches what the CurrentPage property
                                    ' does.
                                    _TabControl._CurrentPage = page
                                    _TabControl.SetCurrentPage()

                                    ' The click selects only the first page whose rectangle
                                    ' contains the point.
                                    Exit Sub

                                End If
                            End If
                        Next
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' OnPaint override
        ''' </summary>
        ''' <param name="e">PaintEventArgs instance containing the event data</param>
        ''' 
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            ' The strip is cleared with the colour value itself, not the back brush.
            e.Graphics.Clear(_HeaderBackColor)

            Dim tabLeft As Integer = 0

            ' The menu is rebuilt on every paint, so it always lists the current pages and
            ' titles, including tabs too far right to be drawn.
            _ContextMenu.MenuItems.Clear()

            Dim c As Windows.Forms.Control
            Dim menuItem As TabMenuItem
            Dim page As TabPage
            For Each c In _TabControl.Controls
                If (TypeOf (c) Is TabPage) Then
                    page = CType(c, TabPage)
                    ' The highlighted tab is measured with the highlight font, and its width
                    ' is the text width plus LABEL_PADDING on each side. For example, text 40
                    ' wide gives a TabRect 48 wide, and the whole header height is clickable.
                    If (page Is _TabControl._CurrentPage) Then
                        '' draw highlighted label

                        '' get the size of the label
                        Dim tabSize As SizeF = e.Graphics.MeasureString(page.Title, _HighlightFont)

                        '' set the rectangle of the tab
                        page.TabRect = New Rectangle(tabLeft, 0, CInt(LABEL_PADDING * 2 + tabSize.Width), ClientSize.Height)

                        '' check if the tab is within the visible area.
                        If (page.TabRect.Right + CONTEXT_MENU_ICON_WIDTH <= ClientSize.Width) Then

                            '' draw the highlight background
                            Dim tabHighlightRect As New Rectangle(page.TabRect.X + HIGHLIGHT_PADDING, _
                                page.TabRect.Y + HIGHLIGHT_PADDING, _
                                page.TabRect.Width - HIGHLIGHT_PADDING * 2, _
                                page.TabRect.Height - HIGHLIGHT_PADDING * 2)
                            ' The highlight is inset by HIGHLIGHT_PADDING on every side. For
                            ' example, a 48 by 22 tab gets a 44 by 18 fill.
                            e.Graphics.FillRectangle(_HighlightBackBrush, tabHighlightRect)

                            '' draw the highlight text
                            e.Graphics.DrawString(page.Title, _
                                _HighlightFont, _
                                _HighlightForeBrush, _
                                page.TabRect.X + LABEL_PADDING, _
                                CLng(ClientSize.Height - tabSize.Height) \ 2)

                        End If
                    Else

                        '' draw non-highlighted tab head

                        '' get the size of the label
                        Dim tabSize As SizeF = e.Graphics.MeasureString(page.Title, _HeaderFont)
                        '' set the rectangle of the tab
                        page.TabRect = New Rectangle(tabLeft, 0, CInt(LABEL_PADDING * 2 + tabSize.Width), ClientSize.Height)

                        '' check if the tab is within the visible area.
                        If (page.TabRect.Right + CONTEXT_MENU_ICON_WIDTH <= ClientSize.Width) Then
                            '' draw the non-highlight label
                            e.Graphics.DrawString(page.Title, _
                                _HeaderFont, _
                                _HeaderForeBrush, _
                                page.TabRect.X + LABEL_PADDING, _
                                CLng(ClientSize.Height - tabSize.Height) \ 2)

                        End If

                    End If

                    ' Tabs are laid out left to right. The next tab starts where this one
                    ' ends, even when this one was not drawn.
                    tabLeft += page.TabRect.Width

                    '' define the context menu
                    menuItem = New TabMenuItem(page)
                    ' Each paint creates new menu items with their own handler, since the
                    ' previous items were cleared.
                    AddHandler menuItem.Click, AddressOf TabMenuItemClickHandler
                    _ContextMenu.MenuItems.Add(menuItem)
                End If
            Next

            ''  draw the context menu icon
            e.Graphics.FillRectangle(_HeaderBackBrush, ClientSize.Width - CONTEXT_MENU_ICON_WIDTH, 0, CONTEXT_MENU_ICON_WIDTH, ClientSize.Height)
            ' The icon area is filled first so that any tab text reaching under it is covered.
            ' The icon is then centred vertically in the strip.
            e.Graphics.DrawIcon(ResourceManager.GetIcon("ContextMenu.ico"), ClientSize.Width - CONTEXT_MENU_ICON_WIDTH, (ClientSize.Height - CONTEXT_MENU_ICON_HEIGHT) \ 2)
        End Sub

        ''' <summary>
        ''' Raised when context menu is selected and tab page changed accordingly
        ''' </summary>
        ''' <param name="sender">tab menu item object</param>
        ''' <param name="e">EventArgs instance containing event data </param>
        ''' 
        Protected Sub TabMenuItemClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            Dim menuItem As TabMenuItem
            menuItem = CType(sender, TabMenuItem)

            Invalidate()
            _TabControl._CurrentPage = menuItem.InnerTabPage
            _TabControl.SetCurrentPage()
        End Sub

#End Region

#Region " TabMenuItem"

        ''' <summary>
        ''' Each menu item keeps a reference to its page, so a menu selection switches directly
        ''' to that page.
        ''' </summary>
        Protected Class TabMenuItem
            Inherits MenuItem

            Protected _InnerTabPage As TabPage

            Public Sub New(ByVal page As TabPage)
                MyBase.New()

                ' The title is copied at construction. A changed title appears in the menu
                ' after the next header paint.
                Me.Text = page.Title
                _InnerTabPage = page
            End Sub

            ''' <summary>
            ''' Easy access to internal tab page
            ''' </summary>
            ''' 
            Public ReadOnly Property InnerTabPage() As TabPage
                Get
                    Return _InnerTabPage
                End Get
            End Property

        End Class

#End Region

    End Class

#End Region

End Class
