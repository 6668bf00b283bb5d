''' <summary>
''' Models the fields of a card. A base field holds a name, a page and a value and reports itself as
''' static. A subclass adds a display type (text or link), a caption, and multiline and protected
''' flags, and reports itself as not static. Callers can tell the two kinds apart through IsStatic
''' without type checks. Both kinds go into one typed list that keeps them in the order they are
''' added and casts them back to CardField on read.
''' </summary>
Public Class CardField

#Region "Members"
	Protected _Name As String
	''' <summary>
	''' Page starts as Nothing, while Value starts as an empty string, so Value reads as text until
	''' a caller stores Nothing in it.
	''' </summary>
	Protected _Page As String = Nothing
	Protected _Value As String = ""
#End Region

#Region "Public methods"
	Public Property Name() As String
		Get
			Return _Name
		End Get
		Set(ByVal Value As String)
			_Name = Value
		End Set
	End Property

	Public Property Page() As String
		Get
			Return _Page
		End Get
		Set(ByVal Value As String)
			_Page = Value
		End Set
	End Property

	Public Property Value() As String
		Get
			Return _Value
		End Get
		Set(ByVal Value As String)
			_Value = Value
		End Set
	End Property

	Public Overridable ReadOnly Property IsStatic() As Boolean
		Get
			Return True
		End Get
	End Property
#End Region
End Class

Public Class DynamicField
	Inherits CardField

#Region "Enums"
	Public Enum DynamicFieldType
		Text
		Link
	End Enum
#End Region

#Region "Members"
	Protected _Type As DynamicFieldType = DynamicFieldType.Text
	Protected _Caption As String = Nothing
	Protected _Multiline As Boolean = False
	Protected _Protected As Boolean = False
#End Region

#Region "Public methods"
	Public Property Type() As DynamicFieldType
		Get
			Return _Type
		End Get
		Set(ByVal Value As DynamicFieldType)
			_Type = Value
		End Set
	End Property

	Public Property Caption() As String
		Get
			Return _Caption
		End Get
		Set(ByVal Value As String)
			_Caption = Value
		End Set
	End Property

	Public Property Multiline() As Boolean
		Get
			Return _Multiline
		End Get
		Set(ByVal Value As Boolean)
			_Multiline = Value
		End Set
	End Property

	Public Property [Protected]() As Boolean
		Get
			Return _Protected
		End Get
		Set(ByVal Value As Boolean)
			_Protected = Value
		End Set
	End Property

	Public Overrides ReadOnly Property IsStatic() As Boolean
		Get
			Return False
		End Get
	End Property
#End Region
End Class

''' <summary>
''' The static and dynamic fields of a card, in the order they are saved.
''' </summary>
Public Class CardFieldCollection
	Inherits CollectionBase

	Public Sub Add(ByVal field As CardField)
		Me.InnerList.Add(field)
	End Sub

	Public Sub Remove(ByVal field As CardField)
		' The underlying ArrayList removes the first element equal to the field. A field that is
		' not in the list is ignored without error.
		Me.InnerList.Remove(field)
	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As CardField
		Get
			' The cast cannot fail, because Add is the only way items enter the list and it
			' accepts only CardField. An index outside 0 to Count - 1 throws from the inner list.
			Return CType(Me.InnerList(index), CardField)
		End Get
	End Property

End Class
