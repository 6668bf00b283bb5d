' Wraps native registry calls from WinAPI in a key object that holds a raw handle, with four
' shared root keys as entry points. Opening or creating a subkey yields a new key whose name is
' the parent's name plus a backslash and the subkey name. A handle of 0 marks a closed key: every
' call that checks it then throws ObjectDisposedException. Root keys are flagged so that disposing
' them never closes their predefined handles.
Imports System.Runtime.InteropServices

Public Class Registry
	Public Class RegistryKey
		Inherits MarshalByRefObject
		Implements IDisposable

		Protected _Handle As Integer
		Protected _Name As String
		Protected _Writable As Boolean
		Protected _IsRoot As Boolean
		Private _Disposed As Boolean = False

		Public Sub New(ByVal handle As Integer, ByVal name As String, ByVal writable As Boolean, ByVal isRoot As Boolean)
			_Handle = handle
			_Name = name
			_Writable = writable
			_IsRoot = isRoot
		End Sub

		Public Sub Dispose() Implements System.IDisposable.Dispose
			Me.Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If Not _Disposed Then
				' The flag is set before the native close, so a second Dispose does nothing even
				' when the first one threw; on a failed close the handle stays non-zero.
				_Disposed = True

				If Not _IsRoot AndAlso _
				   CheckHKey() Then
					If WinAPI.RegCloseKey(_Handle) = 0 Then
						_Handle = 0
					Else
						Throw New ExternalException()
					End If
				End If
			End If
		End Sub

		Public Sub Close()
			Me.Dispose()
		End Sub

		Public ReadOnly Property Name() As String
			Get
				Name = _Name
			End Get
		End Property

		Public Sub Flush()
			' Unlike the other members, Flush does not check the handle and ignores the native
			' result.
			WinAPI.RegFlushKey(_Handle)
		End Sub

		Public Function CreateSubKey(ByVal subkey As String) As RegistryKey
			If CheckHKey() Then
				Dim Key As Integer
				Dim Disposition As Integer
				Key = 0
				Disposition = 0
				If WinAPI.RegCreateKeyEx(_Handle, subkey, 0, Nothing, 0, 0, IntPtr.Zero, Key, Disposition) = 0 Then
					' Key holds the new key's handle. Names are built by appending, so
					' "\HKEY_LOCAL_MACHINE" and "Software" give
					' "\HKEY_LOCAL_MACHINE\Software". The new key takes this key's writable
					' flag.
					CreateSubKey = New RegistryKey(Key, _Name & "\" & subkey, _Writable, False)
				Else
					Throw New ExternalException()
				End If
			Else
				Throw New ObjectDisposedException("RegistryKey")
			End If
		End Function

		Public Function OpenSubKey(ByVal name As String) As RegistryKey
			' Keys opened this way are read-only here, so SetValue on them throws
			' UnauthorizedAccessException.
			OpenSubKey = OpenSubKey(name, False)
		End Function

		Public Function OpenSubKey(ByVal name As String, ByVal writable As Boolean) As RegistryKey
			If CheckHKey() Then
				Dim Key As Integer
				Key = 0
				If WinAPI.RegOpenKeyEx(_Handle, name, 0, 0, Key) = 0 Then
					' The writable argument is only recorded; it is not passed to the native open
					' and only gates SetValue.
					OpenSubKey = New RegistryKey(Key, _Name & "\" & name, writable, False)
				Else
					' Any failure, not just a missing key, returns Nothing here, whereas
					' CreateSubKey throws.
					OpenSubKey = Nothing
				End If
			Else
				Throw New ObjectDisposedException("RegistryKey")
			End If
		End Function

		Public Sub DeleteSubKey(ByVal subkey As String)
			Me.DeleteSubKey(subkey, True)
		End Sub

		Public Sub DeleteSubKey(ByVal subkey As String, ByVal throwOnMissingSubKey As Boolean)
			If CheckHKey() Then
				If WinAPI.RegDeleteKey(_Handle, subkey) <> 0 Then

					If throwOnMissingSubKey Then
						Throw New ArgumentException("The specified subkey is not a valid reference to a registry key")
					End If
				End If
			Else
				Throw New ObjectDisposedException("RegistryKey")
			End If
		End Sub

		Public Function GetValue(ByVal name As String) As Object
			GetValue = GetValue(name, Nothing)
		End Function

		Public Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
			Dim KeyType As WinAPI.RegistryKeyType
			If CheckHKey() Then
				Dim Size As Integer
				Size = 0
				' The first query passes no buffer, to learn the data size. Only
				' the result 87 falls back to defaultValue.
				If WinAPI.RegQueryValueEx(_Handle, name, 0, KeyType, Nothing, Size) = WinAPI.ERROR_INVALID_PARAMETER Then
					Return defaultValue
				End If
				Dim Buffer() As Byte
				' ReDim Buffer(Size) allocates Size + 1 bytes; the string cases decode only the
				' first Size.
				ReDim Buffer(Size)
				WinAPI.RegQueryValueEx(_Handle, name, 0, KeyType, Buffer, Size)
				Select Case KeyType
					Case WinAPI.RegistryKeyType.Binary 'REG_BINARY
						Return Buffer
					Case WinAPI.RegistryKeyType.DWord 'REG_DWORD
						' DWORD data comes back as a UInt32, not as the Int32 that SetValue
						' writes.
						Return BitConverter.ToUInt32(Buffer, 0)
					Case WinAPI.RegistryKeyType.String, _
					WinAPI.RegistryKeyType.ExpandString 'REG_SZ, REG_EXPAND_SZ
						' Example: "ab" with its terminator is 6 bytes, which decode to "ab" plus
						' a NUL that TrimEnd removes.
						Return System.Text.Encoding.Unicode.GetString(Buffer, 0, Size).TrimEnd(Chr(0))
					Case WinAPI.RegistryKeyType.MultiString 'REG_MULTI_SZ
						' Trailing NULs are trimmed before splitting, so "a", NUL, "b", NUL, NUL
						' becomes the array {"a", "b"} with no empty last entry.
						Return System.Text.Encoding.Unicode.GetString(Buffer, 0, Size).TrimEnd(Chr(0)).Split(Chr(0))
					Case Else
						Return defaultValue
				End Select
			Else
				Throw New ObjectDisposedException("RegistryKey")
			End If
		End Function

		Public Sub SetValue(ByVal name As String, ByVal value As Object)
			If _Writable Then
				If CheckHKey() Then
					Dim Type As WinAPI.RegistryKeyType
					Dim Buffer() As Byte
					Dim Result As Integer
					Dim Size As Integer
					Type = Nothing
					' The switch compares exact runtime type names, so types such as Long or Short
					' fall to the ArgumentException case; a Nothing value fails at GetType before
					' anything is written.
					Select Case value.GetType().ToString
						Case "System.String"
							Type = WinAPI.RegistryKeyType.String
							Buffer = System.Text.Encoding.Unicode.GetBytes(value.ToString & Chr(0))
						Case "System.Byte[]"
							Type = WinAPI.RegistryKeyType.Binary
							Buffer = CType(value, Byte())
						Case "System.Int32"
							Type = WinAPI.RegistryKeyType.DWord
							Buffer = BitConverter.GetBytes(CInt(value))
						Case Else
							Throw New ArgumentException()
					End Select
					Size = Buffer.Length
					Result = WinAPI.RegSetValueEx(_Handle, name, 0, Type, Buffer, Size)
					If Result <> 0 Then
						Throw New ExternalException()
					End If
				Else
					Throw New ObjectDisposedException("RegistryKey")
				End If
			Else
				Throw New UnauthorizedAccessException()
			End If
		End Sub

		Protected Function CheckHKey() As Boolean
			If _Handle = 0 Then
				Return False
			Else
				Return True
			End If
		End Function

	End Class

	Protected Enum RootKeys As Integer
		ClassesRoot = &H80000000
		CurrentUser = &H80000001
		LocalMachine = &H80000002
		Users = &H80000003
	End Enum

	''' <summary>
	''' All four roots are marked writable and root, so SetValue is allowed on them and Dispose
	''' leaves their handles open.
	''' </summary>
	Public Shared ReadOnly LocalMachine As New RegistryKey(RootKeys.LocalMachine, "\HKEY_LOCAL_MACHINE", True, True)
	Public Shared ReadOnly CurrentUser As New RegistryKey(RootKeys.CurrentUser, "\HKEY_CURRENT_USER", True, True)
	Public Shared ReadOnly ClassesRoot As New RegistryKey(RootKeys.ClassesRoot, "\HKEY_CLASSES_ROOT", True, True)
	Public Shared ReadOnly Users As New RegistryKey(RootKeys.Users, "\HKEY_USERS", True, True)

End Class
