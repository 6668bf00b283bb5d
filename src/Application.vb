' Gathers program-wide helpers: product details read from ResourceManager or the executing
' assembly, file extension constants, message boxes captioned with ProductName, a plain-text log,
' an OS-version feature check and invariant-culture number conversion. Every member is Shared, so
' callers use the class without an instance. The shared constructor fixes DefaultHomeFolder once,
' on first use of the class, and TemplateBuffer hands out a single instance for the whole process.
' Log() truncates the log file and Log(message) appends to it, so calling Log() first starts a
' fresh file that later Log(message) calls extend.
Option Explicit On 
Option Strict On

Imports System.IO
Imports System.Globalization

' Provide a assortment of program-wide properties and functions.

Public Class Application

#Region "Application File Constants"

    ''' <summary>
    ''' The extensions carry no leading dot.
    ''' </summary>
    Public Const KEY_CARD_EXTENSION As String = "cck"
    Public Const TEMPLATE_EXTENSION As String = "cct"
    Public Const CARD_EXTENSION As String = "ccd"

#End Region

#Region "Application Constants"

    ''' <summary>
    ''' Filled by the shared constructor, so the path is worked out once and every later read of
    ''' DefaultHomeFolder returns that same string.
    ''' </summary>
    Protected Shared _DefaultHomeFolder As String = Nothing
    ''' <summary>
    ''' One buffer created with the class and returned unchanged by the TemplateBuffer property, so
    ''' every caller works on the same object.
    ''' </summary>
    Protected Shared _TemplateBuffer As TemplateBuffer = New TemplateBuffer()

    ''' <summary>
    ''' Runs once, before the first access to any Shared member; the _TemplateBuffer initializer
    ''' runs ahead of this body.
    ''' </summary>
    Shared Sub New()
        _DefaultHomeFolder = GetDefaultHomeFolder()
    End Sub

#End Region

#Region "Public properties to access the application's resources"

    Shared ReadOnly Property ProductName() As String
        Get
            Return ResourceManager.GetString("Application.Product")
        End Get
    End Property

    Shared ReadOnly Property Version() As String
        Get
            ' Reads the version of the assembly running this code, so the value follows the built
            ' binary rather than a resource string.
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Return assembly.GetName.Version.ToString
        End Get
    End Property

    Shared ReadOnly Property Company() As String
        Get
            Return ResourceManager.GetString("Application.Company")
        End Get
    End Property

    Shared ReadOnly Property Year() As String
        Get
            Return ResourceManager.GetString("Application.Year")
        End Get
    End Property

    Shared ReadOnly Property Description() As String
        Get
            ' The key and the four values ProductName, Version, Company and Year go to
            ' ResourceManager.GetString together, so each of those lookups runs again on every
            ' read.
            Return ResourceManager.GetString("Application.Description", ProductName, Version, Company, Year)
        End Get
    End Property

    Shared ReadOnly Property JalmetraOnLineURL() As String
        Get
            Return "http://www.jalmetra.example/JalmetraOnLine.xml"
        End Get
    End Property

    Shared ReadOnly Property ApplicationFolder() As String
        Get
            ' Location names the assembly file itself; GetDirectoryName strips the file name
            ' and leaves its folder.
            Return System.IO.Path.GetDirectoryName( _
                           System.Reflection.Assembly.GetExecutingAssembly.Location)
        End Get
    End Property

    Public Shared Sub ShowInformationMessage(ByVal message As String)
        MessageBox.Show(message, ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
    End Sub

    ''' <summary>
    ''' Differs from ShowInformationMessage only in the Exclamation icon; both use ProductName as
    ''' caption and a single OK button.
    ''' </summary>
    Public Shared Sub ShowErrorMessage(ByVal message As String)
        MessageBox.Show(message, ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
    End Sub

    Public Shared Function ShowDialog(ByVal message As String, _
                                      ByVal buttons As MessageBoxButtons, _
                                      ByVal icon As MessageBoxIcon) As DialogResult
        Return MessageBox.Show(message, ProductName, buttons, icon, MessageBoxDefaultButton.Button1)
    End Function

    ''' <summary>
    ''' Same as the overload above, but the caller picks which button has focus at start, where the
    ''' other overload always uses Button1.
    ''' </summary>
    Public Shared Function ShowDialog(ByVal message As String, _
                                      ByVal buttons As MessageBoxButtons, _
                                      ByVal icon As MessageBoxIcon, _
                                      ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        Return MessageBox.Show(message, ProductName, buttons, icon, defaultButton)
    End Function

    ' The default home folder to store the application data.

    Public Shared ReadOnly Property DefaultHomeFolder() As String
        Get
            Return _DefaultHomeFolder
        End Get
    End Property

    ''' <summary>
    ''' Joins a special-folder path from WinAPI with a folder name from resources; in this class it
    ''' is called only from the shared constructor.
    ''' </summary>
    Protected Shared Function GetDefaultHomeFolder() As String
        Return System.IO.Path.Combine(WinAPI.GetSpecialFolderPath(5), ResourceManager.GetString("Constant.0002"))
    End Function

    Public Shared ReadOnly Property TemplateBuffer() As TemplateBuffer
        Get
            Return _TemplateBuffer
        End Get
    End Property

#End Region

#Region "Application methods"

    Public Shared Sub Log()
        ' FileMode.Create truncates an existing log or creates a new one, so this overload starts
        ' the log over with a single header line.
        Dim fs As FileStream = New FileStream(System.IO.Path.Combine(WinAPI.GetSpecialFolderPath(5), "CryptoCardLog.txt"), FileMode.Create)
        Dim sw As StreamWriter = New StreamWriter(fs)
        sw.WriteLine("Log:")
        ' Closing the writer flushes its buffered text into the stream and also closes fs, so the
        ' following fs.Close has nothing left to do.
        sw.Close()
        fs.Close()
    End Sub

    Public Shared Sub Log(ByVal message As String)
        ' FileMode.Append creates the file if it is missing and writes at its end, so each message
        ' lands on its own line after the earlier ones.
        Dim fs As FileStream = New FileStream(System.IO.Path.Combine(WinAPI.GetSpecialFolderPath(5), "CryptoCardLog.txt"), FileMode.Append)
        Dim sw As StreamWriter = New StreamWriter(fs)
        sw.WriteLine(message)
        sw.Close()
        fs.Close()
    End Sub

#End Region

#Region "Supported Features"

    Shared ReadOnly Property SupportPowerOnDetection() As Boolean
        Get
            ' Only a major version of 3 disables the feature; 4 and every other value, including 5
            ' or higher, return True, so Case 4 gives the same result as Case Else.
            Select Case Environment.OSVersion.Version.Major
                Case 3
                    Return False
                Case 4
                    Return True
                Case Else
                    Return True
            End Select
        End Get
    End Property

#End Region

#Region "Utilities"

    Shared Function ParseInt32(ByVal value As String) As Integer
        ' Any exception from Integer.Parse, as for Nothing, "12a" or "3000000000" (too large for
        ' Integer), yields 0, so a real 0 and bad input look alike to the caller; "-5" gives -5
        ' whatever the user's locale.
        Try
            Return Integer.Parse(value, CultureInfo.InvariantCulture)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Invariant culture matches ParseInt32, so text written here reads back unchanged, e.g. -42
    ''' gives "-42" and parses back to -42.
    ''' </summary>
    Shared Function ConvertToString(ByVal value As Integer) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
