Option Strict On
Option Explicit On 

Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Holds 16 bytes as an identifier, either taken from a caller's array or filled from the
''' platform's random generator.
''' </summary>
Public Class CryptoGuid

    Protected _Buffer(15) As Byte

    ' ----------------------------------------------------------------
    Public Sub New()
    End Sub

    ' ----------------------------------------------------------------
    Public Shared Function CreateRandom() As CryptoGuid
        Dim hProv As IntPtr = IntPtr.Zero
        Try
            Dim buffer(15) As Byte

            ' The verify-context flag acquires the provider without a key container, which is all
            ' random generation needs.
            If Not WinAPI.CryptAcquireContext(hProv, _
                                              Nothing, _
                                              "Microsoft Base Cryptographic Provider v1.0", _
                                              WinAPI.PROV_RSA_FULL, _
                                              WinAPI.CRYPT_VERIFYCONTEXT) Then _
                Throw New CryptoException()

            If Not WinAPI.CryptGenRandom(hProv, _
                                         buffer.Length, _
                                         buffer) Then _
                Throw New CryptoException()

            Return New CryptoGuid(buffer)
        Catch
            Throw
        Finally
            ' Runs on success and on failure, and releases the provider only if acquisition stored
            ' a handle.
            If Not hProv.Equals(IntPtr.Zero) Then WinAPI.CryptReleaseContext(hProv, 0)
        End Try
    End Function

    ' ----------------------------------------------------------------
    Public Sub New(ByVal buffer() As Byte)
        MyBase.New()

        ' Copies only the first 16 bytes; a shorter array makes BlockCopy throw.
        System.Buffer.BlockCopy(buffer, 0, _Buffer, 0, 16)
    End Sub

    ' ----------------------------------------------------------------
    Public ReadOnly Property Buffer() As Byte()
        Get
            ' Returns the internal array itself, so a caller's changes alter this instance.
            Return _Buffer
        End Get
    End Property

    ' ----------------------------------------------------------------
    Public Overloads Function Equals(ByVal value As CryptoGuid) As Boolean
        ' Compares all 16 positions byte by byte; value must not be Nothing.
        For i As Integer = 0 To 15
            If _Buffer(i) <> value._Buffer(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ' ----------------------------------------------------------------
    Public Overrides Function ToString() As String
        ' Guid reads the first three groups little-endian, so the text does not list the bytes in
        ' stored order.
        Dim guidValue As New Guid(_Buffer)
        Return guidValue.ToString()
    End Function

End Class
