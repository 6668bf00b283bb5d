''' <summary>
''' The user's choices, kept under HKEY_CURRENT_USER\Software\Jalmetra\CryptoCard through the
''' program's Registry class. Load reads them at start; Save writes them back when the explorer
''' closes. A value that was never stored keeps the default below.
''' </summary>
Public Class Settings

#Region " Enumerations "

    ''' <summary>
    ''' Stored as its number, so the values must not change.
    ''' </summary>
    Public Enum LabelLocationEnum
        ''' <summary>
        ''' 0 is the field's initial value below, so a key without LabelLocation reads back as
        ''' Default.
        ''' </summary>
        [Default] = 0
        Beside = 1
        Above = 2
    End Enum

#End Region

#Region " Constants "

    ''' <summary>
    ''' Relative to Registry.CurrentUser. Load only opens this key and uses the defaults when it is
    ''' missing; Save creates it, so the first Save is what lets later Loads find values.
    ''' </summary>
    Protected Const SETTINGS_KEY As String = "Software\Jalmetra\CryptoCard"

#End Region

#Region " Data Members "

    ''' <summary>
    ''' Load replaces this instance instead of changing it, so a Settings reference taken before
    ''' Load keeps the old values.
    ''' </summary>
    Protected Shared _CurrentSettings As New Settings

    ''' <summary>
    ''' These initial values are the defaults: Load passes each field of a fresh Settings as the
    ''' default for its read, so a missing value keeps what is written here.
    ''' </summary>
    Protected _UseSystemLanguage As Boolean = True
    Protected _Language As Globalization.ApplicationLanguage = Globalization.ApplicationLanguage.English
    Protected _ExecuteSetup As Boolean = True
    Protected _LogOffOnPower As Boolean = False
    Protected _LogOffTimeOut As Integer = 0
    Protected _ShowAuthentication As Boolean = False
    Protected _ShowSipOnAuthentication As Boolean = False
    ''' <summary>
    ''' Empty until a key card path is stored; ChangePasswordDialog sets it after saving a key card.
    ''' </summary>
    Protected _KeyCardPath As String = ""
    ''' <summary>
    ''' Application.DefaultHomeFolder is read whenever a Settings is constructed, including the
    ''' fresh one in each Load.
    ''' </summary>
    Protected _HomeFolder As String = Application.DefaultHomeFolder
    Protected _ShowTreeLines As Boolean = True
    Protected _LabelLocation As LabelLocationEnum = LabelLocationEnum.Default
    Protected _LogOffOnSwitch As Boolean = False

#End Region

#Region " Properties "

    Public Shared ReadOnly Property CurrentSettings() As Settings
        Get
            ' Before the first Load this is the instance built from the field defaults.
            Return _CurrentSettings
        End Get
    End Property

    Public Property UseSystemLanguage() As Boolean
        Get
            Return _UseSystemLanguage
        End Get
        Set(ByVal Value As Boolean)
            _UseSystemLanguage = Value
        End Set
    End Property

    Public Property Language() As Globalization.ApplicationLanguage
        Get
            Return _Language
        End Get
        Set(ByVal Value As Globalization.ApplicationLanguage)
            _Language = Value
        End Set
    End Property

    ''' <summary>
    ''' True until the first-run setup has run once.
    ''' </summary>
    Public Property ExecuteSetup() As Boolean
        Get
            Return _ExecuteSetup
        End Get
        Set(ByVal Value As Boolean)
            _ExecuteSetup = Value
        End Set
    End Property

    Public Property LogOffOnPower() As Boolean
        Get
            Return _LogOffOnPower
        End Get
        Set(ByVal Value As Boolean)
            _LogOffOnPower = Value
        End Set
    End Property

    ''' <summary>
    ''' Minutes without input before the user is logged off; 0 turns it off.
    ''' </summary>
    Public Property LogOffTimeOut() As Integer
        Get
            Return _LogOffTimeOut
        End Get
        Set(ByVal Value As Integer)
            _LogOffTimeOut = Value
        End Set
    End Property

    Public Property ShowAuthentication() As Boolean
        Get
            Return _ShowAuthentication
        End Get
        Set(ByVal Value As Boolean)
            _ShowAuthentication = Value
        End Set
    End Property

    Public Property ShowSipOnAuthentication() As Boolean
        Get
            Return _ShowSipOnAuthentication
        End Get
        Set(ByVal Value As Boolean)
            _ShowSipOnAuthentication = Value
        End Set
    End Property

    Public Property KeyCardPath() As String
        Get
            Return _KeyCardPath
        End Get
        Set(ByVal Value As String)
            _KeyCardPath = Value
        End Set
    End Property

    Public Property HomeFolder() As String
        Get
            Return _HomeFolder
        End Get
        Set(ByVal Value As String)
            _HomeFolder = Value
        End Set
    End Property

    Public Property ShowTreeLines() As Boolean
        Get
            Return _ShowTreeLines
        End Get
        Set(ByVal Value As Boolean)
            _ShowTreeLines = Value
        End Set
    End Property

    Public Property LabelLocation() As LabelLocationEnum
        Get
            Return _LabelLocation
        End Get
        Set(ByVal Value As LabelLocationEnum)
            _LabelLocation = Value
        End Set
    End Property

    Public Property LogOffOnSwitch() As Boolean
        Get
            Return _LogOffOnSwitch
        End Get
        Set(ByVal Value As Boolean)
            _LogOffOnSwitch = Value
        End Set
    End Property

#End Region

#Region " Load and Save "

    ''' <summary>
    ''' Replaces CurrentSettings with the stored values. Without a stored key, every setting takes
    ''' its default, so the first-run setup runs.
    ''' </summary>
    Public Shared Sub Load()
        ' _CurrentSettings is assigned only at the end, so an exception from any read leaves the
        ' previous settings in place.
        Dim loaded As New Settings
        Dim key As Registry.RegistryKey = Registry.CurrentUser.OpenSubKey(SETTINGS_KEY)

        If key IsNot Nothing Then
            ' Each read names the value as Save writes it; a name that differs between the two
            ' would make Load always fall back to the default.
            loaded._UseSystemLanguage = ReadFlag(key, "UseSystemLanguage", loaded._UseSystemLanguage)
            ' Enums go through ReadNumber as Integer and are cast back; the default passed is the
            ' enum's own number, 0 for English.
            loaded._Language = CType(ReadNumber(key, "Language", loaded._Language), Globalization.ApplicationLanguage)
            loaded._ExecuteSetup = ReadFlag(key, "ExecuteSetup", loaded._ExecuteSetup)
            loaded._LogOffOnPower = ReadFlag(key, "LogOffOnPower", loaded._LogOffOnPower)
            loaded._LogOffTimeOut = ReadNumber(key, "LogOffTimeOut", loaded._LogOffTimeOut)
            loaded._ShowAuthentication = ReadFlag(key, "ShowAuthentication", loaded._ShowAuthentication)
            loaded._ShowSipOnAuthentication = ReadFlag(key, "ShowSipOnAuthentication", loaded._ShowSipOnAuthentication)
            ' Strings are read directly with GetValue, so a missing value returns the field
            ' default as it is.
            loaded._KeyCardPath = CStr(key.GetValue("KeyCardPath", loaded._KeyCardPath))
            loaded._HomeFolder = CStr(key.GetValue("HomeFolder", loaded._HomeFolder))
            loaded._ShowTreeLines = ReadFlag(key, "ShowTreeLines", loaded._ShowTreeLines)
            loaded._LabelLocation = CType(ReadNumber(key, "LabelLocation", loaded._LabelLocation), LabelLocationEnum)
            loaded._LogOffOnSwitch = ReadFlag(key, "LogOffOnSwitch", loaded._LogOffOnSwitch)
            key.Close()
        End If

        _CurrentSettings = loaded
    End Sub

    ''' <summary>
    ''' Writes every setting of CurrentSettings. Flags and numbers are stored as DWORDs.
    ''' </summary>
    Public Shared Sub Save()
        ' CreateSubKey is used here because the key may not exist yet on the first Save.
        Dim key As Registry.RegistryKey = Registry.CurrentUser.CreateSubKey(SETTINGS_KEY)

        With _CurrentSettings
            ' Flags are written as 1 or 0; ReadFlag reads any nonzero number as True.
            key.SetValue("UseSystemLanguage", If(.UseSystemLanguage, 1, 0))
            ' Written as CInt so the value is a DWORD number like the flags, the form ReadNumber
            ' expects.
            key.SetValue("Language", CInt(.Language))
            key.SetValue("ExecuteSetup", If(.ExecuteSetup, 1, 0))
            key.SetValue("LogOffOnPower", If(.LogOffOnPower, 1, 0))
            key.SetValue("LogOffTimeOut", .LogOffTimeOut)
            key.SetValue("ShowAuthentication", If(.ShowAuthentication, 1, 0))
            key.SetValue("ShowSipOnAuthentication", If(.ShowSipOnAuthentication, 1, 0))
            ' Paths are stored as strings and read back by Load with CStr, not through ReadNumber.
            key.SetValue("KeyCardPath", .KeyCardPath)
            key.SetValue("HomeFolder", .HomeFolder)
            key.SetValue("ShowTreeLines", If(.ShowTreeLines, 1, 0))
            key.SetValue("LabelLocation", CInt(.LabelLocation))
            key.SetValue("LogOffOnSwitch", If(.LogOffOnSwitch, 1, 0))
        End With

        key.Flush()
        key.Close()
    End Sub

    ''' <summary>
    ''' DWORDs come back from the registry as UInt32; the same 32 bits give back the Integer that
    ''' Save wrote, so a stored -1 reads back as -1.
    ''' </summary>
    Protected Shared Function ReadNumber(ByVal key As Registry.RegistryKey, ByVal name As String, ByVal defaultValue As Integer) As Integer
        ' Example: a stored DWORD 4294967294 gives the bytes FE FF FF FF, which ToInt32 reads as
        ' -2. The default is converted with CUInt, which overflows on a negative Integer; every
        ' caller passes 0 or more.
        Return BitConverter.ToInt32(BitConverter.GetBytes(CUInt(key.GetValue(name, CUInt(defaultValue)))), 0)
    End Function

    Protected Shared Function ReadFlag(ByVal key As Registry.RegistryKey, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        ' A flag's default goes in as 1 or 0 and comes back the same when the value is missing; a
        ' stored 2 reads as True, like 1.
        Return ReadNumber(key, name, If(defaultValue, 1, 0)) <> 0
    End Function

#End Region

End Class
