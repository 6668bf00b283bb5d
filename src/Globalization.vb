Imports System.Globalization
Imports System.Threading

''' <summary>
''' The languages whose strings ship with the program, and the switch that makes
''' ResourceManager answer in one of them.
''' </summary>
Public Class Globalization

    ''' <summary>
    ''' Stored in the settings as its number, so the values must not change. Each value is the
    ''' index of its culture name in _CultureNames.
    ''' </summary>
    Public Enum ApplicationLanguage
        English = 0
        German = 1
    End Enum

    Protected Shared ReadOnly _CultureNames() As String = {"en", "de"}

    ''' <summary>
    ''' ResourceManager reads the UI culture, so every string asked for after this call comes in
    ''' the given language.
    ''' </summary>
    Public Shared Sub SetCurrentLanguage(ByVal language As ApplicationLanguage)
        Dim culture As New CultureInfo(_CultureNames(language))
        CultureInfo.DefaultThreadCurrentUICulture = culture
        Thread.CurrentThread.CurrentUICulture = culture
    End Sub

End Class
