' Editable counterparts of the read-only controls, each a thin subclass of the Windows Forms
' TextBox or ComboBox. The multi-line box accepts Enter, wraps words and shows a vertical scroll
' bar. The combo box is filled from a string array.
Namespace EditControls
#Region "TextControl"
	Public Class TextControl
		Inherits System.Windows.Forms.TextBox

		Public Sub New()
			MyBase.New()
		End Sub
	End Class
#End Region

#Region "Dialog Specific"
	Public Class TextBox
		Inherits TextControl

		Public Sub New()
			MyBase.New()
		End Sub
	End Class

	Public Class ScrollableTextBox
		Inherits TextControl

		Public Sub New()
			MyBase.New()
			AcceptsReturn = True
			Multiline = True
			WordWrap = True
			ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		End Sub
	End Class

	Public Class Link
		Inherits TextControl

		Public Sub New()
			MyBase.New()
		End Sub

	End Class

	Public Class ComboBox
		Inherits System.Windows.Forms.ComboBox

		Public Sub New()
			MyBase.New()
			' DropDownList style restricts the user to the items added through Populate, with no
			' free typing.
			DropDownStyle = ComboBoxStyle.DropDownList
		End Sub

		Public Sub Populate(ByVal list() As String)
			For Each Item As String In list
				Items.Add(Item)
			Next
		End Sub

	End Class
#End Region
End Namespace
