' Adds a movable cursor, CurrentNode, to the standard XmlDocument for walking child and sibling
' nodes by name. LocateRoot puts the cursor on the document element, LocateNode steps down to a
' matching child, and LocateNext steps across to the next matching sibling. BeginSearch and
' EndSearch save and restore the cursor on a stack, so a nested lookup can return to where it
' began; the calls must pair up, because EndSearch on an empty stack makes Stack.Pop throw.
Option Explicit On 
Option Strict On

Namespace Xml

    ''' <summary>
    ''' Extension of XmlDocument class providing some utilities to simplify
    ''' working with xml files.
    ''' </summary>

    Public Class XmlDocument
        Inherits System.Xml.XmlDocument

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function CloneNode(ByVal deep As Boolean) As System.Xml.XmlNode
            Return MyBase.CloneNode(deep)
        End Function

        Public Overrides Sub WriteContentTo(ByVal w As System.Xml.XmlWriter)
            MyBase.WriteContentTo(w)
        End Sub

        Public Overrides Sub WriteTo(ByVal w As System.Xml.XmlWriter)
            MyBase.WriteTo(w)
        End Sub

#Region "Internal search pattern functions"

        Protected _CurrentNodeStack As Stack = New Stack()
        Protected _CurrentNode As System.Xml.XmlNode = Nothing

        Public ReadOnly Property CurrentNode() As System.Xml.XmlNode
            Get
                Return _CurrentNode
            End Get
        End Property

        Public Sub BeginSearch()
            _CurrentNodeStack.Push(_CurrentNode)
        End Sub

        Public Sub EndSearch()
            _CurrentNode = CType(_CurrentNodeStack.Pop, System.Xml.XmlNode)
        End Sub

        Public Sub LocateRoot()
            _CurrentNode = Me.DocumentElement
        End Sub

        ''' <summary>
        ''' The cursor must be set first, since ChildNodes is read from it. StrComp under the
        ''' default binary compare is case-sensitive; the first match wins, and on no match the
        ''' cursor stays put.
        ''' </summary>
        Public Function LocateNode(ByVal name As String) As Boolean
            For Each node As System.Xml.XmlNode In _CurrentNode.ChildNodes
                If StrComp(node.Name, name) = 0 Then
                    _CurrentNode = node
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' A child whose name fits but which lacks the attribute, or holds another value, is
        ''' skipped and the search goes on with later children.
        ''' </summary>
        Public Function LocateNode(ByVal name As String, ByVal attributeName As String, ByVal attributeValue As String) As Boolean
            For Each node As System.Xml.XmlNode In _CurrentNode.ChildNodes
                If StrComp(node.Name, name) = 0 Then
                    If Not node.Attributes(attributeName) Is Nothing _
                        AndAlso StrComp(node.Attributes(attributeName).Value, attributeValue) = 0 Then
                        _CurrentNode = node
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Unlike LocateNode, a failed search leaves the cursor at Nothing, so a caller who needs
        ''' the old position wraps the loop in BeginSearch and EndSearch.
        ''' </summary>
        Public Function LocateNext(ByVal name As String) As Boolean
            _CurrentNode = _CurrentNode.NextSibling
            While Not _CurrentNode Is Nothing
                If StrComp(_CurrentNode.Name, name) = 0 Then
                    Return True
                Else
                    _CurrentNode = _CurrentNode.NextSibling
                End If
            End While
            _CurrentNode = Nothing
            Return False
        End Function

#End Region

    End Class

End Namespace
