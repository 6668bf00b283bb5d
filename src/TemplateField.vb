''' <summary>
''' Holds one field's settings as Template.Open reads them from a template file, together with the
''' collection a page keeps its fields in. Open fills every property in a fixed stream order and
''' casts two 32-bit values to the enums below. Because of that cast, the enum numbers are the
''' values stored in files, and renumbering them would change how existing files read. A property
''' that is never set keeps its default: a text box with the default border, not protected,
''' single-line, and with Nothing strings.
''' </summary>
Public Class TemplateField

  Public Enum BorderStyleEnum
    [Default] = 0
    Underline = 1
    Box = 2
    None = 3
  End Enum

  Public Enum FieldType
    TextBox = 0
    ComboBox = 1
    Link = 2
  End Enum

  Protected _Name As String = Nothing
  Protected _ImportExpression As String = Nothing
  Protected _Caption As String = Nothing
  Protected _BorderStyle As BorderStyleEnum = BorderStyleEnum.Default
  Protected _Type As FieldType = FieldType.TextBox
  Protected _DefaultValue As String = Nothing
  Protected _Protected As Boolean = False
  Protected _List As String = Nothing
  Protected _Multiline As Boolean = False

  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal Value As String)
      _Name = Value
    End Set
  End Property

  Public Property ImportExpression() As String
    Get
      Return _ImportExpression
    End Get
    Set(ByVal Value As String)
      _ImportExpression = Value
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

  Public Property BorderStyle() As BorderStyleEnum
    Get
      Return _BorderStyle
    End Get
    Set(ByVal Value As BorderStyleEnum)
      _BorderStyle = Value
    End Set
  End Property

  Public Property Type() As FieldType
    Get
      Return _Type
    End Get
    Set(ByVal Value As FieldType)
      _Type = Value
    End Set
  End Property

  Public Property DefaultValue() As String
    Get
      Return _DefaultValue
    End Get
    Set(ByVal Value As String)
      _DefaultValue = Value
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

  Public Property List() As String
    Get
      Return _List
    End Get
    Set(ByVal Value As String)
      _List = Value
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

End Class

''' <summary>
''' The fields of a template page, found by their Name.
''' </summary>
Public Class TemplateFieldCollection
  Inherits CollectionBase

  Public Sub Add(ByVal field As TemplateField)
    Me.InnerList.Add(field)
  End Sub

  ''' <summary>
  ''' Nothing when the page has no field of this name.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal name As String) As TemplateField
    Get
      ' The scan runs in insertion order, so when two fields share a name the first one added is
      ' returned.
      For Each field As TemplateField In Me.InnerList
        If field.Name = name Then Return field
      Next
      Return Nothing
    End Get
  End Property

End Class
