''' <summary>
''' The loaded templates, found by their Name, which cards store in their header.
''' </summary>
Public Class TemplateIndex
    Inherits CollectionBase

    Public Sub Add(ByVal template As Template)
        Me.InnerList.Add(template)
    End Sub

    ''' <summary>
    ''' Nothing when no loaded template has this name.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As Template
        Get
            For Each template As Template In Me.InnerList
                If template.Name = name Then Return template
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Orders the templates by Template.CompareTo, that is by title.
    ''' </summary>
    Public Sub Sort()
        Me.InnerList.Sort()
    End Sub

End Class
