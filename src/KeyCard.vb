Imports System.IO

Public Class KeyCard

#Region " Constants "

    ''' <summary>
    ''' Algorithm codes stored as an Int16 in the card header; Save accepts either code and builds
    ''' the same CryptoService from the password for both.
    ''' </summary>
    Public Const KEYCARD_ALGORITHM_RC2_MD5 As Integer = 1
    Public Const KEYCARD_ALGORITHM_AES_SHA256 As Integer = 2

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Version 1 files hold only the encrypted key. Version 2 files start with a plain header of
    ''' version, Id and algorithm, followed by an encrypted body with the key, creation time and
    ''' title.
    ''' </summary>
    Public Enum KeyCardVersion
        CryptoCard1 = 1
        CryptoCard2 = 2
    End Enum

#End Region

#Region " Data Members "

    Protected _Path As String

    Protected _Version As KeyCardVersion = KeyCardVersion.CryptoCard2
    Protected _Id As CryptoGuid = Nothing
    Protected _EncryptionAlgorithm As Int16 = KEYCARD_ALGORITHM_RC2_MD5
    Protected _Key As CryptoGuid = Nothing
    Protected _Title As String = Nothing
    ''' <summary>
    ''' Set when the object is built, so a card opened from a version 1 file keeps the time it was
    ''' opened, because that format stores no creation time.
    ''' </summary>
    Protected _Created As DateTime = DateTime.Now

#End Region

#Region " Constructors "

    Protected Sub New(ByVal path As String)

        _Path = path

    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property

    Public ReadOnly Property Version() As KeyCardVersion
        Get
            Return _Version
        End Get
    End Property

    Public Property Id() As CryptoGuid
        Get
            Return _Id
        End Get
        Set(ByVal Value As CryptoGuid)
            _Id = Value
        End Set
    End Property

    Public Property EncryptionAlgorithm() As Int16
        Get
            Return _EncryptionAlgorithm
        End Get
        Set(ByVal Value As Int16)
            _EncryptionAlgorithm = Value
        End Set
    End Property

    Public Property Key() As CryptoGuid
        Get
            Return _Key
        End Get
        Set(ByVal Value As CryptoGuid)
            _Key = Value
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

    Public Property Created() As DateTime
        Get
            Return _Created
        End Get
        Set(ByVal Value As DateTime)
            _Created = Value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Builds an unsaved card with a fresh random Id and Key; nothing reaches disk until Save is
    ''' called.
    ''' </summary>
    Public Shared Function Create(ByVal path As String) As KeyCard

        Dim card As New KeyCard(path)

        card._Id = CryptoGuid.CreateRandom
        card._Key = CryptoGuid.CreateRandom

        Return card

    End Function

    Public Shared Function Open(ByVal path As String, ByVal password As String) As KeyCard

        Return KeyCard.Open(path, password, False)

    End Function

    ''' <summary>
    ''' When version1 is True the whole file goes to decryption. Otherwise DeserializeHeader first
    ''' reads the plain header from the same FileStream, leaving its position at the encrypted body
    ''' that Decrypt then reads.
    ''' </summary>
    Public Shared Function Open(ByVal path As String, ByVal password As String, ByVal version1 As Boolean) As KeyCard

        Dim sBody As MemoryStream = Nothing

        Dim crypto As CryptoService = Nothing

        Dim stream As System.IO.FileStream = Nothing

        Try

            Dim card As New KeyCard(path)

            stream = New System.IO.FileStream(path, FileMode.Open)

            If version1 Then

                card._Version = KeyCardVersion.CryptoCard1

            Else

                card.DeserializeHeader(stream)

            End If

            sBody = New MemoryStream

            crypto = New CryptoService(password)

            crypto.Decrypt(stream, sBody)

            ' Writing advanced the buffer's position to its end, so rewind it or DeserializeBody
            ' would find nothing to read.
            sBody.Seek(0, SeekOrigin.Begin)

            card.DeserializeBody(sBody)

            Return card

        Catch ex As Exception

            Throw ex

        Finally

            If Not crypto Is Nothing Then

                crypto.Dispose()

            End If

            If sBody IsNot Nothing Then

                sBody.Close()

            End If

            If stream IsNot Nothing Then

                stream.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Writes the plain header followed by the encrypted body, the layout Open reads when version1
    ''' is False. With overwrite False, an existing file at Path raises
    ''' KeyCardAlreadyExistsException before anything is written.
    ''' </summary>
    Public Sub Save(ByVal password As String, ByVal overwrite As Boolean)

        If Not overwrite AndAlso File.Exists(Me._Path) Then

            Throw New KeyCardAlreadyExistsException

        End If

        Dim sHeader As MemoryStream = New MemoryStream

        Dim sBody As MemoryStream = New MemoryStream

        Dim crypto As CryptoService

        Me.SerializeHeader(sHeader)

        Me.SerializeBody(sBody)

        Dim stream As FileStream

        Try

            stream = New FileStream(Me._Path, FileMode.Create)

            stream.Write(sHeader.ToArray(), 0, CInt(sHeader.Length))

            Select Case Me._EncryptionAlgorithm

                Case KeyCard.KEYCARD_ALGORITHM_RC2_MD5

                    crypto = New CryptoService(password)

                Case KeyCard.KEYCARD_ALGORITHM_AES_SHA256

                    crypto = New CryptoService(password)

            End Select

            ' Rewind before encrypting, since SerializeBody left the buffer position at its end.
            sBody.Seek(0, SeekOrigin.Begin)

            crypto.Encrypt(sBody, stream)

        Catch ex As Exception

            Throw ex

        Finally

            sBody.Close()
            sHeader.Close()

            If Not crypto Is Nothing Then

                crypto.Dispose()

            End If

            If stream IsNot Nothing Then

                stream.Close()

            End If

        End Try

    End Sub

#End Region

#Region " Internals "

    Protected Sub SerializeHeader(ByVal stream As Stream)

        Dim writer As New BinaryWriter(stream)

        ' Always records version 2 whatever _Version holds, so saving a card opened as version 1
        ' produces a version 2 file.
        writer.Write(CInt(KeyCardVersion.CryptoCard2))
        writer.Write(_Id)
        writer.Write(_EncryptionAlgorithm)

    End Sub

    Protected Sub SerializeBody(ByVal stream As Stream)

        Dim writer As New BinaryWriter(stream)

        writer.Write(_Key)
        writer.Write(_Created)
        ' A Nothing title is written as an empty length-prefixed string, so it reads back as an
        ' empty string rather than Nothing.
        writer.Write(If(_Title, String.Empty))

    End Sub

    Protected Sub DeserializeHeader(ByVal stream As Stream)

        Dim reader As New BinaryReader(stream)

        ' For any version other than CryptoCard2 only this Int32 is consumed, and Id and algorithm
        ' keep their defaults.
        _Version = CType(reader.ReadInt32, KeyCardVersion)

        Select Case _Version

            Case KeyCardVersion.CryptoCard2

                _Id = reader.ReadCryptoGuid()
                _EncryptionAlgorithm = reader.ReadInt16()

        End Select

    End Sub

    Protected Sub DeserializeBody(ByVal stream As Stream)

        Dim reader As New BinaryReader(stream)

        ' Version 1 bodies hold only the key, so Created and Title keep their defaults; an unknown
        ' version reads nothing.
        Select Case _Version

            Case KeyCardVersion.CryptoCard1

                _Key = reader.ReadCryptoGuid()

            Case KeyCardVersion.CryptoCard2

                _Key = reader.ReadCryptoGuid()
                _Created = reader.ReadDateTime()
                _Title = reader.ReadString()

        End Select

    End Sub

#End Region

End Class
