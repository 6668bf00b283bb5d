''' <summary>
''' The program's strings and icons, embedded in the program: strings in Resources\Strings.resx
''' (one satellite file per language), icons as Icons\*.ico.
''' </summary>
Public Class ResourceManager

    Protected Shared _Strings As New System.Resources.ResourceManager("Jalmetra.CryptoCard.Strings", GetType(ResourceManager).Assembly)

    ''' <summary>
    ''' The text in the current UI language; with args, its {0}, {1}, ... are filled in.
    ''' </summary>
    Public Shared Function GetString(ByVal key As String, ByVal ParamArray args() As String) As String
        Dim text As String = _Strings.GetString(key)
        If args.Length = 0 Then Return text
        Return String.Format(text, args)
    End Function

    Public Shared Function GetIcon(ByVal name As String) As Icon
        Return New Icon(GetType(ResourceManager).Assembly.GetManifestResourceStream("Jalmetra.CryptoCard.Icons." & name))
    End Function

End Class
