''' <summary>
''' Lets an object expose an application language that can be read and set.
''' </summary>
Public Interface ILocalizable
    Property Language() As Globalization.ApplicationLanguage
End Interface
