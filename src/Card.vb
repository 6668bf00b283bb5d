' Represents a card whose fields come from a template, and can be created from that template,
' loaded from a file and saved to one. Open reads the header written by SerializeHeader through
' the inherited DeserializeHeader. If the card is encrypted, it decrypts the rest of the file into
' memory before DeserializeBody parses it. Version 1 bodies are loose name/value pairs that are
' mapped onto template fields through each field's import expression. Version 2 bodies are typed
' field records, and template fields missing from them are filled in empty. Save always writes
' version 2, so saving a loaded version 1 card converts it.
Imports System
Imports System.IO
Imports System.Text
Imports System.Collections

Public Class Card
Inherits CardHeader

#Region "Nested classes"
  ''' <summary>
  ''' The numeric values are written as the Int32 tag in front of each version 2 field record and
  ''' cast back on reading, so they are part of the file format and must not change.
  ''' </summary>
  Protected Enum CardFieldType
    [Static] = 0
    Dynamic = 1
  End Enum

  ''' <summary>
  ''' Holds one raw pair read from a version 1 body, before it is matched against template import
  ''' expressions.
  ''' </summary>
  Public Class NameValueEntry    
    Public Name  As String = Nothing
    Public Value As String = Nothing
    
    Public Sub New(ByVal name As String, ByVal value As String)
      Me.Name = name
      Me.Value = value
    End Sub
  End Class

  Public Class NameValueCollection
  Inherits CollectionBase

    Public Function Add(ByVal nameValueEntry As NameValueEntry) As Integer
      Return Me.InnerList.Add(nameValueEntry)
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As NameValueEntry
      Get
        Return CType(Me.InnerList(index), NameValueEntry)
      End Get
    End Property
  End Class
#End Region

#Region "Properties"  
  ''' <summary>
  ''' Every load path appends to this list, and SerializeBody writes it back in the same order.
  ''' </summary>
  Protected _Fields As New CardFieldCollection()

#End Region

#Region "Constructor"
  Public Sub New()
    MyBase.New()
  End Sub

#End Region

#Region "Accessors"
  Public ReadOnly Property Fields() As CardFieldCollection    
    Get
      Return Me._Fields
    End Get
  End Property
#End Region


#Region "Factory method"
  ''' <summary>
  ''' New cards are always marked encrypted, so Save will demand a key card. Fields are added page
  ''' by page in template order, each starting from the template field's default value.
  ''' </summary>
  Public Shared Function Create(ByVal template As Template) As Card
    Dim newCard As New Card()

    ' create a new encrypted card
    newCard._Encrypted = True
    newCard._Template = template
    
    ' assign default fields of template to new card
    Dim page As TemplatePage 
    Dim field As CardField
    Dim sourceField As TemplateField

    For Each page In newCard._Template.Pages
      For Each sourceField In page.Fields
        field = New CardField()
        field.Name = sourceField.Name
        field.Page = page.Name
        field.Value = sourceField.DefaultValue        
        newCard._Fields.Add(field)
      Next
    Next

    Return newCard
  End Function
  
  ''' <summary>
  ''' Throws KeyCardRequiredException for an encrypted card opened without a key card. A version 2
  ''' card also needs the key card whose Id matches the stored one. A version 1 card is not checked
  ''' by Id, so a wrong key only shows up during decryption or parsing.
  ''' </summary>
  Public Shared Function Open(ByVal path As String, ByVal keyCard As KeyCard) As Card
    Dim streamMemory As MemoryStream  
    Dim crypto As CryptoService
    
    Dim streamFile As FileStream

    Try 
      ' open card file
      Dim newCard As New Card()
      
      streamFile = New FileStream(path, FileMode.Open)
      newCard.DeserializeHeader(streamFile)      
      
      If newCard._Encrypted Then
        If keyCard Is Nothing Then          
          Throw New KeyCardRequiredException()        
        End If
        
        Select Case newCard._Version
          Case CardVersion.CryptoCard2
            If Not newCard._KeyCardId.Equals(keyCard.Id) Then
              Throw New InvalidKeyCardException()
            End If     
        End Select
      End If

      If newCard._Encrypted Then 
        streamMemory = New MemoryStream()
      
        crypto = New CryptoService(keyCard.Key)
        ' Decrypts from the file's current position, just past the header, because the header is
        ' stored unencrypted.
        crypto.Decrypt(streamFile, streamMemory)
        ' Decrypt leaves the buffer positioned at its end. Without this rewind, DeserializeBody
        ' would see Position equal to Length and read no fields.
        streamMemory.Seek(0, SeekOrigin.Begin)   
       
        newCard.DeserializeBody(streamMemory) 
      Else
        newCard.DeserializeBody(streamFile) 
      End If
      
      Return newCard
    Catch exc As Exception                                    
      Throw exc
    Finally
      ' The cleanup runs whether loading succeeded or threw, so the returned card keeps no open
      ' stream.
      If Not crypto Is Nothing Then
        crypto.Dispose() 
      End If
      If Not streamMemory Is Nothing Then
        streamMemory.Close() 
      End If      
      If Not streamFile Is Nothing Then
        streamFile.Close()              
      End If
    End Try    
  End Function
#End Region

#Region "Serialization"
  ''' <summary>
  ''' Reads until Position reaches Length, so the stream must be seekable and hold nothing after the
  ''' body.
  ''' </summary>
  Protected Sub DeserializeBody(ByVal stream As Stream)    
    Dim binary As New BinaryReader(stream)
    Select Case Me._Version
      Case CardVersion.CryptoCard1
        Dim entries As New NameValueCollection()

        ' read in name / value fields
        While stream.Position <> stream.Length 
          ' Arguments are evaluated left to right, so the first string read is the name and the
          ' second is the value.
          entries.Add( _
          New NameValueEntry(binary.ReadString(), binary.ReadString()))                                    
        End While

        ' update template and create new cards for version 2 compat

        ' assign once loaded fields to template page
        Dim page As TemplatePage
        Dim field As CardField
        Dim sourceField As TemplateField
        Dim importBuilder As StringBuilder
        For Each page In _Template.Pages          
          For Each sourceField In page.Fields
            ' Each [Name] token is replaced by the matching entry value. For example, the
            ' expression "[User]@[Host]" with entries User=x and Host=y yields "x@y".
            importBuilder = New StringBuilder(sourceField.ImportExpression)
            Dim imported As Boolean = False
            ' test if importexpression references other fields
            For Each entry As NameValueEntry In entries
              If sourceField.ImportExpression.IndexOf("[" & entry.Name & "]") <> -1 Then             
                imported = True
                importBuilder.Replace("[" & entry.Name & "]", entry.Value)                        
              End If                  
            Next

            field = New CardField()                  
            field.Name = sourceField.Name
            field.Page = page.Name

            ' If no entry name occurs in the expression, the field is left empty, even when the
            ' expression holds literal text.
            If imported Then              
              field.Value = importBuilder.ToString()                      
            Else                                    
              field.Value = ""  
            End If
            Me._Fields.Add(field)          
          Next
        Next
        
      ' Each record is an Int32 tag followed by name, page and value strings. Dynamic records add
      ' an Int32 type, a caption and two Booleans. This order must match SerializeBody exactly.
      Case CardVersion.CryptoCard2
        While stream.Position <> stream.Length          
          
          Dim type As CardFieldType = CType(binary.ReadInt32(), CardFieldType)
          Select Case type
            Case CardFieldType.Static
              Dim staticCardField As New CardField()
              staticCardField.Name = binary.ReadString()
              staticCardField.Page = binary.ReadString()
              staticCardField.Value = binary.ReadString()
              
              Me._Fields.Add(staticCardField)

            Case CardFieldType.Dynamic              
              Dim dynField As New DynamicField()
              dynField.Name = binary.ReadString()
              dynField.Page = binary.ReadString()
              dynField.Value = binary.ReadString()
              dynField.Type = CType(binary.ReadInt32(), DynamicField.DynamicFieldType)
              dynField.Caption = binary.ReadString()
              dynField.Multiline = binary.ReadBoolean()
              dynField.Protected = binary.ReadBoolean()

              Me._Fields.Add(dynField)

          End Select
        End While

        ' assign once loaded fields to template page
        Dim pageItem As TemplatePage
        Dim templateField As TemplateField
        ' Adds an empty field for each template field with no card field of the same name, so a
        ' template that gained fields after the card was saved is still fully covered. Names are
        ' compared across all pages, and card fields no longer in the template are kept.
        For Each pageItem In Me._Template.Pages
          For Each templateField In pageItem.Fields
            Dim found As Boolean = False          
            Dim field As CardField
            For Each field In Me._Fields
              If field.Name = templateField.Name Then
                found = True 
              End If
            Next
            
            If Not found Then
              Dim templateCardField As New CardField()
              templateCardField.Name = templateField.Name
              templateCardField.Page = pageItem.Name
              templateCardField.Value = ""
              Me._Fields.Add(templateCardField) 
            End If
          Next
        Next
    End Select
  End Sub

  ''' <summary>
  ''' Encrypted cards require a key card and store its Id. Unencrypted cards get a new CryptoGuid as
  ''' their key card Id, and any key card passed in is ignored.
  ''' </summary>
  Public Sub Save(ByVal path As String, ByVal keyCard As KeyCard)                
    Me._Version = CardVersion.CryptoCard2
    
    If Me._Encrypted Then
      If keyCard Is Nothing Then
        Throw New KeyCardRequiredException()
      Else
        Me._KeyCardId = keyCard.Id
      End If
    Else
      Me._KeyCardId = New CryptoGuid()
    End If

    Dim streamMemory As MemoryStream        
    Dim crypto As CryptoService    
    Dim streamFile As FileStream

    Try             
      ' FileMode.Create overwrites an existing file. The header goes first and unencrypted, so
      ' Open can read the version and key card Id without a key.
      streamFile = New FileStream(path, FileMode.Create)
      Me.SerializeHeader(streamFile)
      If Me._Encrypted Then
        streamMemory = New MemoryStream()        
      
        ' The body is built in memory and then rewound, so Encrypt reads it from the start into
        ' the file after the header.
        Me.SerializeBody(streamMemory)       
        streamMemory.Seek(0, SeekOrigin.Begin)     
       
        crypto = New CryptoService(keyCard.Key)      
        crypto.Encrypt(streamMemory, streamFile)              
      Else        
        ' serialize unencrypted body
        Me.SerializeBody(streamFile)       
      End If

      Exit Sub              
    Catch exc As Exception                                    
      Throw exc
    Finally          
      If Not crypto Is Nothing Then
        crypto.Dispose() 
      End If
      If Not streamMemory Is Nothing Then
        streamMemory.Close() 
      End If      
      If Not streamFile Is Nothing Then
        streamFile.Close()
      End If
    End Try    
  End Sub
 
  ''' <summary>
  ''' Writes the version as Int32, then the key card Id, the encrypted flag and the template name.
  ''' DeserializeHeader must read them in this order.
  ''' </summary>
  Protected Sub SerializeHeader(ByVal stream As Stream)        
    Dim binary As New BinaryWriter(stream)
    
    ' version
    binary.Write(CInt(Me._Version))
    ' id of the key card used to encrypt the card
    binary.Write(Me._KeyCardId)
    ' is encrypted
    binary.Write(Me._Encrypted)
    ' template used for this card
    binary.Write(Me._Template.Name)
  End Sub
  
  Protected Sub SerializeBody(ByVal stream As Stream)    
    Dim binary As New BinaryWriter(stream)
    
    Dim field As CardField
    For Each field In Me._Fields
      ' Any field that is not static is cast to DynamicField, so a non-static field of another
      ' type would throw InvalidCastException here.
      If field.IsStatic Then
        binary.Write(CType(CardFieldType.Static, Int32))
        binary.Write(field.Name)
        binary.Write(field.Page)          
        binary.Write(field.Value)          
      Else
        Dim dynField As DynamicField = CType(field, DynamicField)
        binary.Write(CType(CardFieldType.Dynamic, Int32))
        binary.Write(dynField.Name)
        binary.Write(dynField.Page)                                          
        binary.Write(dynField.Value)                        
        binary.Write(CType(dynField.Type, Int32))                                          
        binary.Write(dynField.Caption)                        
        binary.Write(dynField.Multiline)                        
        binary.Write(dynField.Protected)
      End If                                        
    Next   
  End Sub
#End Region

#Region "Other methods"
  ''' <summary>
  ''' Fills the template's DefaultCardName by replacing each [FieldName] with that field's value.
  ''' For example, "[Site] login" with Site=mail gives "mail login". The result is then trimmed and
  ''' made into a valid file name.
  ''' </summary>
  Public Function GetDefaultName() As String                          
    Dim builder As New StringBuilder(Me._Template.DefaultCardName)
    
    Dim field As CardField
    For Each field In Me._Fields
      builder.Replace("[" & field.Name & "]", field.Value)
    Next
    
    Dim defaultName As String = Path.GetValidFileName(builder.ToString().Trim())
    ' If nothing usable is left after cleanup, the name falls back to the resource string
    ' "Constant.0008".
    If defaultName = "" Then
      Return ResourceManager.GetString("Constant.0008")
    Else
      Return defaultName
    End If
  End Function
#End Region

End Class
