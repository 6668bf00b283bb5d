''' <summary>
''' Reads the leading header of a card file. The header holds a version number, then a key card id
''' (version 2 only), then the encrypted flag and the template name. The template name is resolved
''' against the application's template index. OpenHeader opens the file, fills a new header through
''' DeserializeHeader and closes the stream, so only the header bytes are read and the card body is
''' left untouched. A template name that the index cannot resolve ends in a
''' TemplateNotAvailableException.
''' </summary>
Public Class CardHeader

#Region "Enums"
	Public Enum CardVersion
		CryptoCard1 = 1
		CryptoCard2 = 2
	End Enum
#End Region

#Region "Members"
	''' <summary>
	''' New headers default to version 2. A header read from disk takes whatever version the file
	''' stores.
	''' </summary>
	Protected _Version As CardVersion = CardVersion.CryptoCard2
	Protected _KeyCardId As CryptoGuid = Nothing
	Protected _Encrypted As Boolean = False
	Protected _Template As Template = Nothing
#End Region

#Region "Public methods"
	Public ReadOnly Property Version() As CardVersion
		Get
			Return _Version
		End Get
	End Property

	Public Property KeyCardId() As CryptoGuid
		Get
			Return _KeyCardId
		End Get
		Set(ByVal Value As CryptoGuid)
			_KeyCardId = Value
		End Set
	End Property

	Public Property Encrypted() As Boolean
		Get
			Return _Encrypted
		End Get
		Set(ByVal Value As Boolean)
			_Encrypted = Value
		End Set
	End Property

	Public ReadOnly Property Template() As Template
		Get
			Return _Template
		End Get
	End Property

	Public Shared Function OpenHeader(ByVal path As String) As CardHeader
		Dim CardFileStream As System.IO.FileStream
		Try
			Dim Header As New CardHeader
			CardFileStream = New System.IO.FileStream(path, IO.FileMode.Open)
			Header.DeserializeHeader(CardFileStream)
			Return Header
		Catch e As Exception
			Throw e
		Finally
			' Runs whether deserialization succeeds or throws, so the file handle is released on
			' both paths.
			If (Not CardFileStream Is Nothing) Then
				CardFileStream.Close()
			End If
		End Try
	End Function
#End Region

#Region "Protected methods"
	Protected Sub DeserializeHeader(ByVal stream As System.IO.Stream)
		Dim Reader As New BinaryReader(stream)
		_Version = CType(Reader.ReadInt32(), CardVersion)

		Dim TemplateName As String
		' A stored version other than 1 or 2 matches neither case, so _Template stays Nothing and
		' the check below throws.
		Select Case _Version
			Case CardVersion.CryptoCard1
				' Version 1 files carry no key card id, so none is read before the encrypted flag.
				_KeyCardId = Nothing
				_Encrypted = Reader.ReadBoolean()
				TemplateName = Reader.ReadString()
				_Template = Application.TemplateBuffer.TemplateIndex(TemplateName)
			Case CardVersion.CryptoCard2
				_KeyCardId = Reader.ReadCryptoGuid()
				_Encrypted = Reader.ReadBoolean()
				TemplateName = Reader.ReadString()
				_Template = Application.TemplateBuffer.TemplateIndex(TemplateName)
		End Select

		If (_Template Is Nothing) Then
			Throw New TemplateNotAvailableException(TemplateName)
		End If
	End Sub
#End Region
End Class
