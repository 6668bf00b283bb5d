''' <summary>
''' Raises the shared TimeOut event once the user has given no input on a tracked form for the
''' number of minutes in Settings.LogOffTimeOut. FormTracker reports the input.
''' </summary>
Public Class TimeOutTracker

#Region "Delegates"
    Public Delegate Sub TimeOutEventHandler()
#End Region

#Region "Events"
    Public Shared Event TimeOut As TimeOutEventHandler
#End Region

    ''' <summary>
    ''' How often, in milliseconds, the time since the last input is checked.
    ''' </summary>
    Protected Const CHECK_INTERVAL As Integer = 1000

    Protected Shared _Timer As Windows.Forms.Timer = Nothing
    Protected Shared _LastInput As DateTime = DateTime.Now

    ''' <summary>
    ''' The timer ticks on the thread that calls Start, the form's thread, so TimeOut handlers may
    ''' touch forms.
    ''' </summary>
    Public Shared Sub Start()
        If _Timer IsNot Nothing Then Return

        _LastInput = DateTime.Now
        AddHandler FormTracker.IncomingMessage, AddressOf IncomingMessageHandler

        _Timer = New Windows.Forms.Timer
        _Timer.Interval = CHECK_INTERVAL
        AddHandler _Timer.Tick, AddressOf TickHandler
        _Timer.Enabled = True
    End Sub

    Protected Shared Sub IncomingMessageHandler()
        _LastInput = DateTime.Now
    End Sub

    ''' <summary>
    ''' The setting is read on every tick, so a time-out changed in the options applies at once. A
    ''' raised time-out starts the count again.
    ''' </summary>
    Protected Shared Sub TickHandler(ByVal sender As Object, ByVal e As EventArgs)
        Dim minutes As Integer = Settings.CurrentSettings.LogOffTimeOut
        If minutes = 0 Then Return

        If DateTime.Now.Subtract(_LastInput).TotalMinutes >= minutes Then
            _LastInput = DateTime.Now
            RaiseEvent TimeOut()
        End If
    End Sub

End Class
