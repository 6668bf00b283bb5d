''' <summary>
''' Turns user activity in forms and menus into one shared, parameterless IncomingMessage event.
''' Start must be called first; until then Track and Release do nothing, so windows passed earlier
''' are never hooked. Track walks a form's menu, its controls, their context menus and every nested
''' child, adding the same shared handlers, and Release walks the same tree removing them. All state
''' is shared: one tracking flag and one event for the whole process.
''' </summary>
Public Class FormTracker
	Public Delegate Sub IncomingMessageEventHandler()

	Public Shared Event IncomingMessage As IncomingMessageEventHandler
	''' <summary>
	''' Set once by Start and never cleared in this class; it gates both Track and Release.
	''' </summary>
	Protected Shared _Tracking As Boolean = False

	Public Shared Sub Start()
		_Tracking = True
	End Sub

	''' <summary>
	''' Tracking the same form twice adds each handler twice, so every action would raise
	''' IncomingMessage twice until Release is called as many times.
	''' </summary>
	Public Shared Sub Track(ByVal form As System.Windows.Forms.Form)
		If _Tracking Then
			AttachForm(form)
		End If
	End Sub

	Public Shared Sub Release(ByVal form As System.Windows.Forms.Form)
		If _Tracking Then
			DetachForm(form)
		End If
	End Sub

	Public Shared Sub Track(ByVal contextMenu As System.Windows.Forms.ContextMenu)
		If _Tracking Then
			AttachMenu(contextMenu)
		End If
	End Sub

	Public Shared Sub Release(ByVal contextMenu As System.Windows.Forms.ContextMenu)
		If _Tracking Then
			DetachMenu(contextMenu)
		End If
	End Sub

	Protected Shared Sub AttachForm(ByVal form As System.Windows.Forms.Form)
		AddHandler form.Activated, AddressOf ActivatedHandler
		AddHandler form.Closed, AddressOf ClosedHandler

		If Not form.Menu Is Nothing Then
			AttachMenu(form.Menu)
		End If

		' The form is itself a control, so this hooks the form and then recurses into all controls
		' it holds at this moment; controls added later are not hooked.
		AttachControl(form)
	End Sub

	Protected Shared Sub AttachMenu(ByVal menu As System.Windows.Forms.Menu)
		Dim MenuItemChild As System.Windows.Forms.MenuItem
		' A MenuItem is itself a Menu, so the recursive call descends into submenus of any depth.
		For Each MenuItemChild In menu.MenuItems
			AddHandler MenuItemChild.Click, AddressOf ClickHandler
			AddHandler MenuItemChild.Popup, AddressOf PopupHandler
			AttachMenu(MenuItemChild)
		Next
	End Sub

	Protected Shared Sub AttachControl(ByVal control As System.Windows.Forms.Control)
		If IsCommonControl(control) Then
			AddHandler control.Click, AddressOf ClickHandler
			AddHandler control.GotFocus, AddressOf GotFocusHandler
			AddHandler control.KeyDown, AddressOf KeyDownHandler
			AddHandler control.MouseDown, AddressOf MouseDownHandler
		End If

		' ToolBar button presses are reported through the ButtonClick event, which needs a handler
		' with its own argument type.
		If TypeOf control Is System.Windows.Forms.ToolBar Then
			AddHandler CType(control, System.Windows.Forms.ToolBar).ButtonClick, AddressOf ButtonClickHandler
		End If

		If Not control.ContextMenu Is Nothing Then
			AttachMenu(control.ContextMenu)
		End If

		Dim ControlChild As System.Windows.Forms.Control
		For Each ControlChild In control.Controls
			AttachControl(ControlChild)
		Next
	End Sub

	Protected Shared Sub DetachForm(ByVal form As System.Windows.Forms.Form)
		' Removal mirrors AttachForm step for step; a form that was never tracked loses nothing,
		' since removing an unregistered handler has no effect.
		RemoveHandler form.Closed, AddressOf ClosedHandler
		RemoveHandler form.Activated, AddressOf ActivatedHandler

		If Not form.Menu Is Nothing Then
			DetachMenu(form.Menu)
		End If

		DetachControl(form)
	End Sub

	Protected Shared Sub DetachMenu(ByVal menu As System.Windows.Forms.Menu)
		Dim MenuItemChild As System.Windows.Forms.MenuItem
		For Each MenuItemChild In menu.MenuItems
			RemoveHandler MenuItemChild.Click, AddressOf ClickHandler
			RemoveHandler MenuItemChild.Popup, AddressOf PopupHandler
			DetachMenu(MenuItemChild)
		Next
	End Sub

	Protected Shared Sub DetachControl(ByVal control As System.Windows.Forms.Control)
		If IsCommonControl(control) Then
			RemoveHandler control.Click, AddressOf ClickHandler
			RemoveHandler control.GotFocus, AddressOf GotFocusHandler
			RemoveHandler control.KeyDown, AddressOf KeyDownHandler
			RemoveHandler control.MouseDown, AddressOf MouseDownHandler
		End If

		If TypeOf control Is System.Windows.Forms.ToolBar Then
			RemoveHandler CType(control, System.Windows.Forms.ToolBar).ButtonClick, AddressOf ButtonClickHandler
		End If

		If Not control.ContextMenu Is Nothing Then
			DetachMenu(control.ContextMenu)
		End If

		Dim ControlChild As System.Windows.Forms.Control
		For Each ControlChild In control.Controls
			DetachControl(ControlChild)
		Next
	End Sub

	''' <summary>
	''' The type tests run in order and the first match returns True; only controls for which this
	''' returns True get the Click, GotFocus, KeyDown and MouseDown handlers.
	''' </summary>
	Protected Shared Function IsCommonControl(ByVal control As System.Windows.Forms.Control) As Boolean
		If TypeOf control Is System.Windows.Forms.ToolBar Then
			Return True
		ElseIf TypeOf control Is System.Windows.Forms.TreeView Then
			Return True
		ElseIf TypeOf control Is System.Windows.Forms.ListView Then
			Return True
		ElseIf TypeOf control Is System.Windows.Forms.ButtonBase Then
			Return True
		ElseIf TypeOf control Is System.Windows.Forms.TextBoxBase Then
			Return True
		ElseIf TypeOf control Is Control Then
			Return True
		ElseIf TypeOf control Is TabControl Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Every handler below discards its sender and arguments, so a listener learns only that some
	''' activity happened, not where.
	''' </summary>
	Protected Shared Sub ActivatedHandler(ByVal sender As Object, ByVal e As System.EventArgs)
		RaiseEvent IncomingMessage()
	End Sub

	Protected Shared Sub ClosedHandler(ByVal sender As Object, ByVal e As System.EventArgs)
		RaiseEvent IncomingMessage()
	End Sub

	Protected Shared Sub ClickHandler(ByVal sender As Object, ByVal e As System.EventArgs)
		RaiseEvent IncomingMessage()
	End Sub

	Protected Shared Sub PopupHandler(ByVal sender As Object, ByVal e As System.EventArgs)
		RaiseEvent IncomingMessage()
	End Sub

	Protected Shared Sub GotFocusHandler(ByVal sender As Object, ByVal e As System.EventArgs)
		RaiseEvent IncomingMessage()
	End Sub

	Protected Shared Sub KeyDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
		RaiseEvent IncomingMessage()
	End Sub

	Protected Shared Sub MouseDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		RaiseEvent IncomingMessage()
	End Sub

	Protected Shared Sub ButtonClickHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)
		RaiseEvent IncomingMessage()
	End Sub


End Class
