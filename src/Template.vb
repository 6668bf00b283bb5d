' Reads a binary template file into a Template with its pages and fields, and orders templates by
' title. Open checks a version number and a header tag, then reads the template's own strings and
' icon. After that it reads tagged records until the stream ends: a Page record starts a new page,
' and a Field record is appended to the most recent page. Any error is rethrown to the caller
' after the Finally has closed the reader and stream.
Imports System.IO

Public Class Template
  Implements System.IComparable

  Protected _Name As String = Nothing
  Protected _Title As String = Nothing
  Protected _DefaultCardName As String = Nothing
  Protected _Icon As Icon = Nothing
  Protected _ImageIndex As Integer
  Protected _Pages As New TemplatePageCollection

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

  Public Property DefaultCardName() As String
    Get
      Return _DefaultCardName
    End Get
    Set(ByVal Value As String)
      _DefaultCardName = Value
    End Set
  End Property

  Public Property Icon() As Icon
    Get
      Return _Icon
    End Get
    Set(ByVal Value As Icon)
      _Icon = Value
    End Set
  End Property

  Public Property ImageIndex() As Integer
    Get
      Return _ImageIndex
    End Get
    Set(ByVal Value As Integer)
      _ImageIndex = Value
    End Set
  End Property

  Public ReadOnly Property Pages() As TemplatePageCollection
    Get
      Return _Pages
    End Get
  End Property


  Public Shared Function Open(ByVal path As String) As Template

    Dim reader As BinaryReader = Nothing
    Dim templateStream As FileStream = Nothing

    Dim result As New Template

    Try

      templateStream = New FileStream(path, FileMode.Open, FileAccess.Read)
      reader = New BinaryReader(templateStream)

      ' The file starts with a 32-bit version number, and any value other than Version3 raises
      ' TemplateVersionException before anything else is read.
      Dim fileVersion As Jalmetra.CryptoCard.TemplateVersion = CType(reader.ReadInt32(), Jalmetra.CryptoCard.TemplateVersion)

      If fileVersion <> TemplateVersion.Version3 Then
        Throw New TemplateVersionException
      End If

      Dim tag As TemplateFileTag = CType(reader.ReadInt32(), TemplateFileTag)

      If tag <> TemplateFileTag.Header Then
        Throw New InvalidTemplateException
      End If

      ' These reads must follow the order in which the file was written, since any change shifts
      ' every later read.
      result._Name = reader.ReadString()
      result._Title = reader.ReadLocalizedString()
      result._DefaultCardName = reader.ReadString()
      result._Icon = reader.ReadIcon()

      Dim page As TemplatePage = Nothing
      Dim field As TemplateField

      ' Records run to the end of the file. A record cut short makes a read throw, and that
      ' exception reaches the caller.
      Do While templateStream.Position <> templateStream.Length

        tag = CType(reader.ReadInt32(), TemplateFileTag)

        ' A tag that is neither Page nor Field consumes only its four bytes, and the loop reads
        ' the next value as a tag.
        Select Case tag

          Case TemplateFileTag.Page

            page = New TemplatePage

            page.Name = reader.ReadString()
            page.Title = reader.ReadLocalizedString()

            result._Pages.Add(page)

          Case TemplateFileTag.Field

            field = New TemplateField

            field.Name = reader.ReadString()
            field.ImportExpression = reader.ReadString()
            field.Caption = reader.ReadLocalizedString()
            field.BorderStyle = CType(reader.ReadInt32(), TemplateField.BorderStyleEnum)
            field.Type = CType(reader.ReadInt32(), TemplateField.FieldType)
            field.DefaultValue = reader.ReadString()
            field.Protected = reader.ReadBoolean()
            field.List = reader.ReadString()
            field.Multiline = reader.ReadBoolean()

            ' A field that appears before any Page record is still read, so the stream stays
            ' aligned, but it is then dropped.
            If Not (page Is Nothing) Then
              page.Fields.Add(field)
            End If

        End Select

      Loop

      Return result

    Catch ex As Exception

      Throw ex

    Finally

      If Not (reader Is Nothing) Then
        reader.Close()
      End If

      If Not (templateStream Is Nothing) Then
        templateStream.Close()
      End If

    End Try

  End Function

  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

    Dim compare As Template = CType(obj, Template)

    ' Titles are compared with String.CompareTo, which uses the current culture. An argument that
    ' is not a Template throws InvalidCastException.
    Return Me.Title.CompareTo(compare.Title)

  End Function
End Class
