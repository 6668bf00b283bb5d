' Stand-in for the handheld's coredll system calls that the program names as WinAPI.X: CryptoAPI (MD5, RC2 in CBC mode) done with .NET's cryptography classes, the Reg* calls handed on to Microsoft.Win32.Registry, special folders and the foreground window.

Imports System.Security.Cryptography
Imports System.Text

Namespace Jalmetra.CryptoCard

    Public Class WinAPI

#Region "CryptoAPI constants"
        Public Const PROV_RSA_FULL As Integer = 1
        Public Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000
        Public Const CALG_RC2 As Integer = &H6602
        Public Const CALG_MD5 As Integer = &H8003
        Public Const CRYPT_EXPORTABLE As Integer = 1

        Protected Const RC2_BLOCK_SIZE As Integer = 8
#End Region

#Region "Registry constants"
        Public Enum RegistryKeyType As Integer
            None = 0
            [String] = 1
            ExpandString = 2
            Binary = 3
            DWord = 4
            MultiString = 7
        End Enum

        Protected Const ERROR_SUCCESS As Integer = 0
        Protected Const ERROR_FILE_NOT_FOUND As Integer = 2
        Protected Const ERROR_ACCESS_DENIED As Integer = 5
        Protected Const ERROR_INVALID_HANDLE As Integer = 6
        Public Const ERROR_INVALID_PARAMETER As Integer = 87
        Protected Const ERROR_MORE_DATA As Integer = 234

        Protected Const REG_CREATED_NEW_KEY As Integer = 1
        Protected Const REG_OPENED_EXISTING_KEY As Integer = 2

        Protected Const HKEY_CLASSES_ROOT As Integer = &H80000000
        Protected Const HKEY_CURRENT_USER As Integer = &H80000001
        Protected Const HKEY_LOCAL_MACHINE As Integer = &H80000002
        Protected Const HKEY_USERS As Integer = &H80000003
#End Region

#Region "CryptoAPI objects"

        ''' <summary>
        ''' Every CryptoAPI handle maps to one of these objects in _CryptHandles.
        ''' </summary>
        Protected Class CryptProvider
        End Class

        Protected Class CryptHash
            Protected _Data As New IO.MemoryStream

            Public Sub Append(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
                _Data.Write(data, offset, length)
            End Sub

            Public ReadOnly Property Value() As Byte()
                Get
                    Using md5 As MD5 = MD5.Create()
                        Return md5.ComputeHash(_Data.ToArray())
                    End Using
                End Get
            End Property
        End Class

        ''' <summary>
        ''' An RC2 key in CBC mode. _Chain holds the last cipher block between calls; it goes
        ''' back to the zero IV after a call with final = True.
        ''' </summary>
        Protected Class CryptKey
            Protected _Algorithm As RC2
            Protected _Chain(RC2_BLOCK_SIZE - 1) As Byte

            Public Sub New(ByVal key() As Byte)
                _Algorithm = RC2.Create()
                _Algorithm.Mode = CipherMode.CBC
                _Algorithm.Padding = PaddingMode.None
                _Algorithm.KeySize = key.Length * 8
                _Algorithm.EffectiveKeySize = key.Length * 8
                _Algorithm.Key = key
            End Sub

            Public Sub Reset()
                Array.Clear(_Chain, 0, _Chain.Length)
            End Sub

            ''' <summary>Encrypts whole blocks in place and keeps the chain.</summary>
            Public Sub Encrypt(ByVal data() As Byte, ByVal length As Integer)
                If length = 0 Then Return
                Using transform As ICryptoTransform = _Algorithm.CreateEncryptor(_Algorithm.Key, _Chain)
                    Dim output() As Byte = transform.TransformFinalBlock(data, 0, length)
                    System.Buffer.BlockCopy(output, 0, data, 0, length)
                End Using
                System.Buffer.BlockCopy(data, length - RC2_BLOCK_SIZE, _Chain, 0, RC2_BLOCK_SIZE)
            End Sub

            ''' <summary>Decrypts whole blocks in place and keeps the chain.</summary>
            Public Sub Decrypt(ByVal data() As Byte, ByVal length As Integer)
                If length = 0 Then Return
                Dim nextChain(RC2_BLOCK_SIZE - 1) As Byte
                System.Buffer.BlockCopy(data, length - RC2_BLOCK_SIZE, nextChain, 0, RC2_BLOCK_SIZE)
                Using transform As ICryptoTransform = _Algorithm.CreateDecryptor(_Algorithm.Key, _Chain)
                    Dim output() As Byte = transform.TransformFinalBlock(data, 0, length)
                    System.Buffer.BlockCopy(output, 0, data, 0, length)
                End Using
                _Chain = nextChain
            End Sub

            Public Sub Clear()
                _Algorithm.Clear()
            End Sub
        End Class

        Protected Shared _CryptHandles As New Dictionary(Of IntPtr, Object)
        Protected Shared _NextCryptHandle As Integer = &H1000

        Protected Shared Function AddCryptHandle(ByVal value As Object) As IntPtr
            SyncLock _CryptHandles
                _NextCryptHandle += 1
                Dim handle As New IntPtr(_NextCryptHandle)
                _CryptHandles.Add(handle, value)
                Return handle
            End SyncLock
        End Function

        ''' <summary>The object behind a handle if it is of the type asked for, else Nothing.</summary>
        Protected Shared Function GetCryptObject(Of T As Class)(ByVal handle As IntPtr) As T
            SyncLock _CryptHandles
                Dim value As Object = Nothing
                If handle = IntPtr.Zero OrElse Not _CryptHandles.TryGetValue(handle, value) Then Return Nothing
                Return TryCast(value, T)
            End SyncLock
        End Function

        Protected Shared Function RemoveCryptHandle(Of T As Class)(ByVal handle As IntPtr) As T
            SyncLock _CryptHandles
                Dim value As T = GetCryptObject(Of T)(handle)
                If value IsNot Nothing Then _CryptHandles.Remove(handle)
                Return value
            End SyncLock
        End Function

#End Region

#Region "CryptoAPI"

        ''' <summary>
        ''' The container and provider names and the flags are ignored, and any type other than
        ''' PROV_RSA_FULL fails, where the real call honours them and opens other provider types
        ''' too. No Crypt* call in this stub sets a last-error code on failure, so GetLastError
        ''' cannot tell a caller why one returned False.
        ''' </summary>
        Public Shared Function CryptAcquireContext(ByRef hProv As IntPtr, ByVal container As String, ByVal provider As String, ByVal provType As Integer, ByVal flags As Integer) As Boolean
            If provType <> PROV_RSA_FULL Then Return False
            hProv = AddCryptHandle(New CryptProvider)
            Return True
        End Function

        Public Shared Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal flags As Integer) As Boolean
            Return RemoveCryptHandle(Of CryptProvider)(hProv) IsNot Nothing
        End Function

        Public Shared Function CryptGenRandom(ByVal hProv As IntPtr, ByVal length As Integer, ByVal buffer() As Byte) As Boolean
            If GetCryptObject(Of CryptProvider)(hProv) Is Nothing Then Return False
            If buffer Is Nothing OrElse length < 0 OrElse length > buffer.Length Then Return False
            Dim random(length - 1) As Byte
            Using generator As RandomNumberGenerator = RandomNumberGenerator.Create()
                generator.GetBytes(random)
            End Using
            System.Buffer.BlockCopy(random, 0, buffer, 0, length)
            Return True
        End Function

        ''' <summary>
        ''' hKey and flags are ignored, and only CALG_MD5 is accepted, where the real call also
        ''' creates hashes of other algorithms.
        ''' </summary>
        Public Shared Function CryptCreateHash(ByVal hProv As IntPtr, ByVal algId As Integer, ByVal hKey As IntPtr, ByVal flags As Integer, ByRef hHash As IntPtr) As Boolean
            If GetCryptObject(Of CryptProvider)(hProv) Is Nothing Then Return False
            If algId <> CALG_MD5 Then Return False
            hHash = AddCryptHandle(New CryptHash)
            Return True
        End Function

        Public Shared Function CryptHashData(ByVal hHash As IntPtr, ByVal data() As Byte, ByVal length As Integer, ByVal flags As Integer) As Boolean
            Dim hash As CryptHash = GetCryptObject(Of CryptHash)(hHash)
            If hash Is Nothing Then Return False
            If length < 0 OrElse (length > 0 AndAlso (data Is Nothing OrElse length > data.Length)) Then Return False
            If length > 0 Then hash.Append(data, 0, length)
            Return True
        End Function

        ''' <summary>
        ''' The flags are ignored, so a key length asked for in their upper 16 bits has no effect,
        ''' and neither has CRYPT_EXPORTABLE. The key always takes the whole hash value, and its
        ''' effective key size is set to the same length.
        ''' </summary>
        Public Shared Function CryptDeriveKey(ByVal hProv As IntPtr, ByVal algId As Integer, ByVal hHash As IntPtr, ByVal flags As Integer, ByRef hKey As IntPtr) As Boolean
            If GetCryptObject(Of CryptProvider)(hProv) Is Nothing Then Return False
            Dim hash As CryptHash = GetCryptObject(Of CryptHash)(hHash)
            If hash Is Nothing OrElse algId <> CALG_RC2 Then Return False
            ' The 16-byte MD5 value is the 128-bit RC2 key.
            hKey = AddCryptHandle(New CryptKey(hash.Value))
            Return True
        End Function

        ''' <summary>
        ''' With data = Nothing only the needed size is returned in dataLength. The final call
        ''' adds 1 to 8 bytes of PKCS#5 padding and resets the key's CBC chain.
        ''' </summary>
        Public Shared Function CryptEncrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal final As Boolean, ByVal flags As Integer, ByVal data() As Byte, ByRef dataLength As Integer, ByVal bufferLength As Integer) As Boolean
            Dim key As CryptKey = GetCryptObject(Of CryptKey)(hKey)
            If key Is Nothing OrElse dataLength < 0 Then Return False
            Dim hash As CryptHash = Nothing
            If hHash <> IntPtr.Zero Then
                hash = GetCryptObject(Of CryptHash)(hHash)
                If hash Is Nothing Then Return False
            End If

            Dim outputLength As Integer = dataLength
            If final Then outputLength = (dataLength \ RC2_BLOCK_SIZE + 1) * RC2_BLOCK_SIZE

            If data Is Nothing Then
                dataLength = outputLength
                Return True
            End If

            If Not final AndAlso dataLength Mod RC2_BLOCK_SIZE <> 0 Then Return False
            If dataLength > data.Length Then Return False
            If outputLength > bufferLength OrElse outputLength > data.Length Then
                dataLength = outputLength
                Return False
            End If

            SyncLock key
                If hash IsNot Nothing Then hash.Append(data, 0, dataLength)
                If final Then
                    Dim padding As Byte = CByte(outputLength - dataLength)
                    For i As Integer = dataLength To outputLength - 1
                        data(i) = padding
                    Next
                End If
                key.Encrypt(data, outputLength)
                If final Then key.Reset()
            End SyncLock

            dataLength = outputLength
            Return True
        End Function

        ''' <summary>
        ''' The final call checks and strips the padding; bad padding (a wrong key) returns False.
        ''' </summary>
        Public Shared Function CryptDecrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal final As Boolean, ByVal flags As Integer, ByVal data() As Byte, ByRef dataLength As Integer) As Boolean
            Dim key As CryptKey = GetCryptObject(Of CryptKey)(hKey)
            If key Is Nothing OrElse data Is Nothing Then Return False
            Dim hash As CryptHash = Nothing
            If hHash <> IntPtr.Zero Then
                hash = GetCryptObject(Of CryptHash)(hHash)
                If hash Is Nothing Then Return False
            End If

            Dim length As Integer = dataLength
            If length < 0 OrElse length > data.Length OrElse length Mod RC2_BLOCK_SIZE <> 0 Then Return False
            If final AndAlso length = 0 Then Return False

            SyncLock key
                key.Decrypt(data, length)
                If final Then
                    key.Reset()
                    Dim padding As Integer = data(length - 1)
                    If padding < 1 OrElse padding > RC2_BLOCK_SIZE Then Return False
                    For i As Integer = length - padding To length - 1
                        If data(i) <> padding Then Return False
                    Next
                    length -= padding
                End If
                If hash IsNot Nothing Then hash.Append(data, 0, length)
            End SyncLock

            dataLength = length
            Return True
        End Function

        Public Shared Function CryptDestroyKey(ByVal hKey As IntPtr) As Boolean
            Dim key As CryptKey = RemoveCryptHandle(Of CryptKey)(hKey)
            If key Is Nothing Then Return False
            key.Clear()
            Return True
        End Function

        Public Shared Function CryptDestroyHash(ByVal hHash As IntPtr) As Boolean
            Return RemoveCryptHandle(Of CryptHash)(hHash) IsNot Nothing
        End Function

#End Region

#Region "Registry"

        Protected Shared _RegistryHandles As New Dictionary(Of Integer, Global.Microsoft.Win32.RegistryKey)
        Protected Shared _NextRegistryHandle As Integer = &H100

        ''' <summary>The key behind a root or opened handle, or Nothing for an unknown handle.</summary>
        Protected Shared Function GetRegistryKey(ByVal hKey As Integer) As Global.Microsoft.Win32.RegistryKey
            Select Case hKey
                Case HKEY_CLASSES_ROOT : Return Global.Microsoft.Win32.Registry.ClassesRoot
                Case HKEY_CURRENT_USER : Return Global.Microsoft.Win32.Registry.CurrentUser
                Case HKEY_LOCAL_MACHINE : Return Global.Microsoft.Win32.Registry.LocalMachine
                Case HKEY_USERS : Return Global.Microsoft.Win32.Registry.Users
            End Select
            SyncLock _RegistryHandles
                Dim key As Global.Microsoft.Win32.RegistryKey = Nothing
                _RegistryHandles.TryGetValue(hKey, key)
                Return key
            End SyncLock
        End Function

        Protected Shared Function AddRegistryHandle(ByVal key As Global.Microsoft.Win32.RegistryKey) As Integer
            SyncLock _RegistryHandles
                _NextRegistryHandle += 1
                _RegistryHandles.Add(_NextRegistryHandle, key)
                Return _NextRegistryHandle
            End SyncLock
        End Function

        Protected Shared Function IsRootHandle(ByVal hKey As Integer) As Boolean
            Return hKey = HKEY_CLASSES_ROOT OrElse hKey = HKEY_CURRENT_USER OrElse _
                   hKey = HKEY_LOCAL_MACHINE OrElse hKey = HKEY_USERS
        End Function

        Protected Shared Function ErrorCode(ByVal ex As Exception) As Integer
            If TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Security.SecurityException Then Return ERROR_ACCESS_DENIED
            If TypeOf ex Is ObjectDisposedException Then Return ERROR_INVALID_HANDLE
            Return ERROR_INVALID_PARAMETER
        End Function

        ''' <summary>Opens a subkey for writing, or for reading when writing is refused.</summary>
        Protected Shared Function OpenKey(ByVal parent As Global.Microsoft.Win32.RegistryKey, ByVal subKey As String) As Global.Microsoft.Win32.RegistryKey
            Try
                Return parent.OpenSubKey(subKey, True)
            Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Security.SecurityException
                Return parent.OpenSubKey(subKey, False)
            End Try
        End Function

        Public Shared Function RegCreateKeyEx(ByVal hKey As Integer, ByVal subKey As String, ByVal reserved As Integer, ByVal keyClass As String, ByVal options As Integer, ByVal samDesired As Integer, ByVal securityAttributes As IntPtr, ByRef phkResult As Integer, ByRef disposition As Integer) As Integer
            Dim parent As Global.Microsoft.Win32.RegistryKey = GetRegistryKey(hKey)
            If parent Is Nothing Then Return ERROR_INVALID_HANDLE
            Try
                Dim key As Global.Microsoft.Win32.RegistryKey = OpenKey(parent, subKey)
                If key Is Nothing Then
                    key = parent.CreateSubKey(subKey)
                    disposition = REG_CREATED_NEW_KEY
                Else
                    disposition = REG_OPENED_EXISTING_KEY
                End If
                phkResult = AddRegistryHandle(key)
                Return ERROR_SUCCESS
            Catch ex As Exception
                Return ErrorCode(ex)
            End Try
        End Function

        Public Shared Function RegOpenKeyEx(ByVal hKey As Integer, ByVal subKey As String, ByVal options As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
            Dim parent As Global.Microsoft.Win32.RegistryKey = GetRegistryKey(hKey)
            If parent Is Nothing Then Return ERROR_INVALID_HANDLE
            Try
                Dim key As Global.Microsoft.Win32.RegistryKey = OpenKey(parent, subKey)
                If key Is Nothing Then Return ERROR_FILE_NOT_FOUND
                phkResult = AddRegistryHandle(key)
                Return ERROR_SUCCESS
            Catch ex As Exception
                Return ErrorCode(ex)
            End Try
        End Function

        Public Shared Function RegCloseKey(ByVal hKey As Integer) As Integer
            If IsRootHandle(hKey) Then Return ERROR_SUCCESS
            Dim key As Global.Microsoft.Win32.RegistryKey = Nothing
            SyncLock _RegistryHandles
                If Not _RegistryHandles.TryGetValue(hKey, key) Then Return ERROR_INVALID_HANDLE
                _RegistryHandles.Remove(hKey)
            End SyncLock
            key.Close()
            Return ERROR_SUCCESS
        End Function

        Public Shared Function RegFlushKey(ByVal hKey As Integer) As Integer
            Dim key As Global.Microsoft.Win32.RegistryKey = GetRegistryKey(hKey)
            If key Is Nothing Then Return ERROR_INVALID_HANDLE
            Try
                key.Flush()
                Return ERROR_SUCCESS
            Catch ex As Exception
                Return ErrorCode(ex)
            End Try
        End Function

        ''' <summary>Deletes the subkey with everything below it, as the handheld does.</summary>
        Public Shared Function RegDeleteKey(ByVal hKey As Integer, ByVal subKey As String) As Integer
            Dim parent As Global.Microsoft.Win32.RegistryKey = GetRegistryKey(hKey)
            If parent Is Nothing Then Return ERROR_INVALID_HANDLE
            If String.IsNullOrEmpty(subKey) Then Return ERROR_INVALID_PARAMETER
            Try
                Dim key As Global.Microsoft.Win32.RegistryKey = parent.OpenSubKey(subKey)
                If key Is Nothing Then Return ERROR_FILE_NOT_FOUND
                key.Close()
                parent.DeleteSubKeyTree(subKey)
                Return ERROR_SUCCESS
            Catch ex As Exception
                Return ErrorCode(ex)
            End Try
        End Function

        ''' <summary>
        ''' Answers the value as bytes in the Win32 layout. With data = Nothing only the size is
        ''' returned; a missing value answers 87.
        ''' </summary>
        Public Shared Function RegQueryValueEx(ByVal hKey As Integer, ByVal valueName As String, ByVal reserved As Integer, ByRef type As RegistryKeyType, ByVal data() As Byte, ByRef dataLength As Integer) As Integer
            Dim key As Global.Microsoft.Win32.RegistryKey = GetRegistryKey(hKey)
            If key Is Nothing Then Return ERROR_INVALID_HANDLE

            Dim value As Object
            Dim kind As Global.Microsoft.Win32.RegistryValueKind
            Try
                value = key.GetValue(valueName, Nothing, Global.Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
                If value Is Nothing Then Return ERROR_INVALID_PARAMETER
                kind = key.GetValueKind(valueName)
            Catch ex As Exception
                Return ErrorCode(ex)
            End Try

            Dim bytes() As Byte
            Select Case kind
                Case Global.Microsoft.Win32.RegistryValueKind.String
                    type = RegistryKeyType.String
                    bytes = Encoding.Unicode.GetBytes(CStr(value) & Chr(0))
                Case Global.Microsoft.Win32.RegistryValueKind.ExpandString
                    type = RegistryKeyType.ExpandString
                    bytes = Encoding.Unicode.GetBytes(CStr(value) & Chr(0))
                Case Global.Microsoft.Win32.RegistryValueKind.DWord
                    type = RegistryKeyType.DWord
                    bytes = BitConverter.GetBytes(CInt(value))
                Case Global.Microsoft.Win32.RegistryValueKind.MultiString
                    type = RegistryKeyType.MultiString
                    Dim text As New StringBuilder
                    For Each item As String In CType(value, String())
                        text.Append(item).Append(Chr(0))
                    Next
                    text.Append(Chr(0))
                    bytes = Encoding.Unicode.GetBytes(text.ToString())
                ' QWord, None and every other kind are reported here as Binary, where the real
                ' call reports each value's own type. A QWord comes back as its 8 bytes from
                ' BitConverter.
                Case Else
                    type = RegistryKeyType.Binary
                    If TypeOf value Is Byte() Then
                        bytes = CType(value, Byte())
                    ElseIf TypeOf value Is Long Then
                        bytes = BitConverter.GetBytes(CLng(value))
                    Else
                        bytes = Encoding.Unicode.GetBytes(value.ToString() & Chr(0))
                    End If
            End Select

            If data Is Nothing Then
                dataLength = bytes.Length
                Return ERROR_SUCCESS
            End If
            If dataLength < bytes.Length OrElse data.Length < bytes.Length Then
                dataLength = bytes.Length
                Return ERROR_MORE_DATA
            End If
            System.Buffer.BlockCopy(bytes, 0, data, 0, bytes.Length)
            dataLength = bytes.Length
            Return ERROR_SUCCESS
        End Function

        ''' <summary>
        ''' Stores String and ExpandString as strings, DWord as Int32, Binary as Byte() and
        ''' MultiString as String().
        ''' </summary>
        Public Shared Function RegSetValueEx(ByVal hKey As Integer, ByVal valueName As String, ByVal reserved As Integer, ByVal type As RegistryKeyType, ByVal data() As Byte, ByVal dataLength As Integer) As Integer
            Dim key As Global.Microsoft.Win32.RegistryKey = GetRegistryKey(hKey)
            If key Is Nothing Then Return ERROR_INVALID_HANDLE
            If dataLength < 0 OrElse (dataLength > 0 AndAlso (data Is Nothing OrElse dataLength > data.Length)) Then Return ERROR_INVALID_PARAMETER
            If data Is Nothing Then data = New Byte() {}

            Try
                Select Case type
                    ' String and ExpandString data are cut at the first null character, so any
                    ' bytes after it are dropped, where the real call stores all dataLength bytes
                    ' as given.
                    Case RegistryKeyType.String, RegistryKeyType.ExpandString
                        Dim text As String = Encoding.Unicode.GetString(data, 0, dataLength)
                        Dim ending As Integer = text.IndexOf(Chr(0))
                        If ending >= 0 Then text = text.Substring(0, ending)
                        Dim kind As Global.Microsoft.Win32.RegistryValueKind = Global.Microsoft.Win32.RegistryValueKind.String
                        If type = RegistryKeyType.ExpandString Then kind = Global.Microsoft.Win32.RegistryValueKind.ExpandString
                        key.SetValue(valueName, text, kind)
                    Case RegistryKeyType.DWord
                        If dataLength < 4 Then Return ERROR_INVALID_PARAMETER
                        key.SetValue(valueName, BitConverter.ToInt32(data, 0), Global.Microsoft.Win32.RegistryValueKind.DWord)
                    Case RegistryKeyType.Binary
                        Dim bytes(dataLength - 1) As Byte
                        System.Buffer.BlockCopy(data, 0, bytes, 0, dataLength)
                        key.SetValue(valueName, bytes, Global.Microsoft.Win32.RegistryValueKind.Binary)
                    Case RegistryKeyType.MultiString
                        ' The list ends at the first empty string (the closing double null).
                        Dim items As New List(Of String)
                        For Each item As String In Encoding.Unicode.GetString(data, 0, dataLength).Split(Chr(0))
                            If item.Length = 0 Then Exit For
                            items.Add(item)
                        Next
                        key.SetValue(valueName, items.ToArray(), Global.Microsoft.Win32.RegistryValueKind.MultiString)
                    ' None, QWord and any other type fail here with 87, where the real call stores
                    ' data of any type.
                    Case Else
                        Return ERROR_INVALID_PARAMETER
                End Select
                Return ERROR_SUCCESS
            Catch ex As Exception
                Return ErrorCode(ex)
            End Try
        End Function

#End Region

#Region "Shell"

        ''' <summary>
        ''' The folder with the given CSIDL number, taken from Environment.SpecialFolder by the
        ''' same number; 5 is the user's documents folder.
        ''' </summary>
        Public Shared Function GetSpecialFolderPath(ByVal folder As Integer) As String
            Return Environment.GetFolderPath(CType(folder, Environment.SpecialFolder))
        End Function

        Public Shared Sub SetForegroundForm(ByVal form As Form)
            If form IsNot Nothing Then form.Activate()
        End Sub

#End Region

    End Class

End Namespace
