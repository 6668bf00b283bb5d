Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Encrypts and decrypts streams with an RC2 key derived from the MD5 hash of the caller's key
''' bytes, holding the provider, hash and key handles until disposed.
''' </summary>
Public Class CryptoService
    Implements IDisposable

    ' The block size for CryptEncrypt and CryptDecrypt calls.
    Protected Const BLOCK_SIZE As Integer = 1024

    ''' <summary>
    ''' Zero means not yet acquired; Dispose skips such handles, which lets it run after a
    ''' constructor that failed partway.
    ''' </summary>
    Protected _hProv As IntPtr = IntPtr.Zero
    Protected _hHash As IntPtr = IntPtr.Zero
    Protected _hKey As IntPtr = IntPtr.Zero

    ' ----------------------------------------------------------------
    Public Sub New(ByVal key As String)
        ' Uses the UTF-16 bytes of the string, so "ab" is hashed as four bytes.
        Me.New(Encoding.Unicode.GetBytes(key))
    End Sub

    ' ----------------------------------------------------------------
    Public Sub New(ByVal key As CryptoGuid)
        ' The identifier's 16 bytes become the key material.
        Me.New(key.Buffer)
    End Sub

    ' ----------------------------------------------------------------
    Public Sub New(ByVal key As Byte())
        ' The order matters: the hash needs the provider, and the key is derived from the hash.
        Try
            CreateProvider()
            CreateHash(key)
            CreateCryptoKey()
        Catch
            ' Releases whatever handles were created before the failure, then rethrows it.
            Dispose()
            Throw
        End Try
    End Sub

    ' ----------------------------------------------------------------
    ' Implementation of the dispose pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private _Disposed As Boolean = False
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated calls harmless; key and hash are destroyed before the provider
        ' they came from is released.
        If Not _Disposed Then
            _Disposed = True
            If Not _hKey.Equals(IntPtr.Zero) Then WinAPI.CryptDestroyKey(_hKey)
            If Not _hHash.Equals(IntPtr.Zero) Then WinAPI.CryptDestroyHash(_hHash)
            If Not _hProv.Equals(IntPtr.Zero) Then WinAPI.CryptReleaseContext(_hProv, 0)
        End If
    End Sub

    ' ----------------------------------------------------------------
    Protected Overridable Sub CreateProvider()
        If Not WinAPI.CryptAcquireContext(_hProv, _
                                          Nothing, _
                                          "Microsoft Base Cryptographic Provider v1.0", _
                                          WinAPI.PROV_RSA_FULL, _
                                          WinAPI.CRYPT_VERIFYCONTEXT) Then _
            Throw New CryptoException()
    End Sub

    ' ----------------------------------------------------------------
    Protected Overridable Sub CreateHash(ByVal key As Byte())
        If Not WinAPI.CryptCreateHash(_hProv, _
                                      WinAPI.CALG_MD5, _
                                      IntPtr.Zero, _
                                      0, _
                                      _hHash) Then _
            Throw New CryptoException()

        ' The whole key array is hashed once; the derived key depends only on these bytes.
        If Not WinAPI.CryptHashData(_hHash, _
                                    key, _
                                    key.Length, _
                                    0) Then _
            Throw New CryptoException()
    End Sub

    ' ----------------------------------------------------------------
    Protected Overridable Sub CreateCryptoKey()
        If Not WinAPI.CryptDeriveKey(_hProv, _
                                     WinAPI.CALG_RC2, _
                                     _hHash, _
                                     WinAPI.CRYPT_EXPORTABLE, _
                                     _hKey) Then _
            Throw New CryptoException()
    End Sub

    ' ----------------------------------------------------------------
    Public Overridable Sub Encrypt(ByVal sourceStream As IO.Stream, _
                                   ByVal destinationStream As IO.Stream)
        ' Reads one block ahead so each block knows whether it is the last, which the API needs to
        ' add padding only at the end.
        Dim buffer(BLOCK_SIZE - 1) As Byte
        Dim bufferLength As Integer = sourceStream.Read(buffer, 0, BLOCK_SIZE)
        Do While bufferLength <> 0
            ' The copy keeps this block's bytes while the shared buffer is refilled by the next
            ' read.
            Dim currentBuffer() As Byte = buffer.Clone()
            Dim currentBufferLength As Integer = bufferLength
            bufferLength = sourceStream.Read(buffer, 0, BLOCK_SIZE)
            Dim encryptedBuffer() As Byte = EncryptBlock(currentBuffer, currentBufferLength, bufferLength = 0)
            destinationStream.Write(encryptedBuffer, 0, encryptedBuffer.Length)
        Loop
    End Sub

    ' ----------------------------------------------------------------
    Protected Overridable Function EncryptBlock(ByVal buffer() As Byte, _
                                                ByVal bufferLength As Integer, _
                                                ByVal final As Boolean) As Byte()
        ' Use a first API call without a buffer to get the requiredBufferLength.
        Dim requiredBufferLength As Integer = bufferLength
        ' With no data buffer the call only reports the size the output needs; on a final block
        ' padding can grow it, for example 10 bytes become 16 with RC2's 8-byte blocks.
        If Not WinAPI.CryptEncrypt(_hKey, _
                                   IntPtr.Zero, _
                                   final, _
                                   0, _
                                   Nothing, _
                                   requiredBufferLength, _
                                   bufferLength) Then _
            Throw New CryptoException()

        ' Call the crypt methods.
        Dim encryptedBuffer(requiredBufferLength - 1) As Byte
        ' Encryption works in place, so the plaintext is first copied into the possibly larger
        ' array.
        System.Buffer.BlockCopy(buffer, 0, encryptedBuffer, 0, bufferLength)
        ' Passes the plaintext length as the data count and the size found above as the buffer
        ' capacity.
        If Not WinAPI.CryptEncrypt(_hKey, _
                                   IntPtr.Zero, _
                                   final, _
                                   0, _
                                   encryptedBuffer, _
                                   bufferLength, _
                                   requiredBufferLength) Then _
            Throw New CryptoException()

        ' Return the crypt buffer.
        Return encryptedBuffer
    End Function

    ' ----------------------------------------------------------------
    Public Overridable Sub Decrypt(ByVal sourceStream As IO.Stream, _
                                   ByVal destinationStream As IO.Stream)

        ' Same look-ahead as Encrypt: the final flag is true only when the next read returns no
        ' bytes.
        Dim encryptedBuffer(BLOCK_SIZE - 1) As Byte
        Dim encryptedBufferLength As Integer = sourceStream.Read(encryptedBuffer, 0, BLOCK_SIZE)
        Do While encryptedBufferLength <> 0
            ' Each chunk gets its own array sized to the bytes actually read.
            Dim buffer(encryptedBufferLength - 1) As Byte
            System.Buffer.BlockCopy(encryptedBuffer, 0, buffer, 0, encryptedBufferLength)
            encryptedBufferLength = sourceStream.Read(encryptedBuffer, 0, BLOCK_SIZE)
            Dim bufferLength As Integer = buffer.Length
            ' Decrypts in place; on the final block the API strips the padding and lowers
            ' bufferLength.
            If Not WinAPI.CryptDecrypt(_hKey, _
                                       IntPtr.Zero, _
                                       encryptedBufferLength = 0, _
                                       0, _
                                       buffer, _
                                       bufferLength) Then _
                Throw New CryptoException()

            ' Writes only the byte count the decryption reported, not the whole array.
            destinationStream.Write(buffer, 0, bufferLength)
        Loop
    End Sub

End Class
