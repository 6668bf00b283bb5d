''' <summary>
''' Keeps the process-wide logon state in shared fields. LogOn opens or accepts a key card and sets
''' both fields, LogOff clears them, and each one raises AuthenticationChanged afterward so that
''' listeners read the new values.
''' </summary>
Public Class Authentication
  Public Delegate Sub AuthenticationChangedEventHandler()
  Public Shared Event AuthenticationChanged As AuthenticationChangedEventHandler

  Protected Shared _Authenticated As Boolean = False
  Protected Shared _CurrentKeyCard As KeyCard = Nothing
  Shared ReadOnly Property Authenticated() As Boolean
    Get
      Return _Authenticated
    End Get
  End Property
  Shared ReadOnly Property CurrentKeyCard() As KeyCard
    Get
      Return _CurrentKeyCard
    End Get
  End Property
  Shared Sub LogOn(ByVal keyCardPath As String, ByVal password As String)
    ' KeyCard.Open runs before any field changes, so if it throws, the earlier logon state stays
    ' as it was and no event is raised.
    Dim keyCard As KeyCard = KeyCard.Open(keyCardPath, password)
    _Authenticated = True
    _CurrentKeyCard = keyCard
    RaiseEvent AuthenticationChanged()
  End Sub
  Shared Sub LogOn(ByVal keyCard As KeyCard)
    _Authenticated = True
    _CurrentKeyCard = keyCard
    RaiseEvent AuthenticationChanged()
  End Sub
  Shared Sub LogOff()
    _Authenticated = False
    _CurrentKeyCard = Nothing
    RaiseEvent AuthenticationChanged()
  End Sub
End Class
