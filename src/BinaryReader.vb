Imports System.IO

''' <summary>
''' Reads the program's own types from card, key card and template files, besides everything a
''' System.IO.BinaryReader reads.
''' </summary>
Public Class BinaryReader
    Inherits System.IO.BinaryReader

    Public Sub New(ByVal input As Stream)
        MyBase.New(input)
    End Sub

    ''' <summary>
    ''' 16 bytes, as BinaryWriter.Write(CryptoGuid) writes them.
    ''' </summary>
    Public Function ReadCryptoGuid() As CryptoGuid
        Return New CryptoGuid(ReadBytes(16))
    End Function

    ''' <summary>
    ''' The Int64 tick count that BinaryWriter.Write(DateTime) writes.
    ''' </summary>
    Public Function ReadDateTime() As DateTime
        Return New DateTime(ReadInt64())
    End Function

    ''' <summary>
    ''' A template text in several languages: an Int32 count, then that many pairs of a two-letter
    ''' language name and its text. The text of the current UI language is returned, else the
    ''' first one.
    ''' </summary>
    Public Function ReadLocalizedString() As String
        Dim language As String = Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName
        Dim result As String = Nothing
        Dim count As Integer = ReadInt32()
        For i As Integer = 1 To count
            Dim textLanguage As String = ReadString()
            Dim text As String = ReadString()
            If result Is Nothing OrElse textLanguage = language Then result = text
        Next
        Return result
    End Function

    ''' <summary>
    ''' An icon file stored whole: its Int32 length, then its bytes.
    ''' </summary>
    Public Function ReadIcon() As Icon
        Dim length As Integer = ReadInt32()
        Return New Icon(New MemoryStream(ReadBytes(length)))
    End Function

End Class
