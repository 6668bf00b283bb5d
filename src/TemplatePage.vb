''' <summary>
''' Holds one page of a template: its name, its title and its fields, which Template.Open adds in
''' file order. The collection below indexes pages by position, and an index out of range throws
''' from the underlying list.
''' </summary>
Public Class TemplatePage

  Protected _Name As String = Nothing
  Protected _Title As String = Nothing
  Protected _Fields As New TemplateFieldCollection

  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal Value As String)
      _Name = Value
    End Set
  End Property

  Public Property Title() As String
    Get
      Return _Title
    End Get
    Set(ByVal Value As String)
      _Title = Value
    End Set
  End Property

  Public ReadOnly Property Fields() As TemplateFieldCollection
    Get
      Return _Fields
    End Get
  End Property

End Class

''' <summary>
''' The pages of a template, in file order.
''' </summary>
Public Class TemplatePageCollection
  Inherits CollectionBase

  Public Sub Add(ByVal page As TemplatePage)
    Me.InnerList.Add(page)
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Integer) As TemplatePage
    Get
      Return CType(Me.InnerList(index), TemplatePage)
    End Get
  End Property

End Class
