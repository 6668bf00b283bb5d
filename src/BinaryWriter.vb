Imports System.IO

''' <summary>
''' Writes the program's own types to card and key card files, besides everything a
''' System.IO.BinaryWriter writes. BinaryReader reads them back.
''' </summary>
Public Class BinaryWriter
    Inherits System.IO.BinaryWriter

    Public Sub New(ByVal output As Stream)
        MyBase.New(output)
    End Sub

    Public Overloads Sub Write(ByVal value As CryptoGuid)
        Write(value.Buffer)
    End Sub

    Public Overloads Sub Write(ByVal value As DateTime)
        Write(value.Ticks)
    End Sub

End Class
