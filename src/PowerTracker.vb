Imports System.Threading

Imports System.Runtime.InteropServices

''' <summary>
''' Raises the shared PowerOn event when the device reports a transition into the on state.
''' PowerOn is raised on a worker thread, so handlers that touch forms must marshal to the UI
''' thread.
''' </summary>
Public Class PowerTracker

#Region "Constants"
	Protected Const WAIT_OBJECT_0 As Integer = 0
	Protected Const EVENT_SET As Integer = 3
#End Region

#Region "Delegates"
	Public Delegate Sub PowerOnEventHandler()
#End Region

#Region "Types"

	<Flags()> _
	Protected Enum PowerEventType
		' Power Event
		PBT_TRANSITION = &H1
		PBT_RESUME = &H2 ' Power from the Resume Source State
		PBT_POWERSTATUSCHANGE = &H4 ' Power Status Change
		PBT_POWERINFOCHANGE = &H8 ' Resume Source State Information Change
	End Enum

	<Flags()> _
	Protected Enum PowerState
		POWER_STATE_ON = &H10000 ' All devices are on.
		POWER_STATE_OFF = &H20000 ' All devices are off.
		POWER_STATE_CRITICAL = &H40000 ' This state occurs between power states, to provide a transition when the power state is critical. This mode is usually used by interrupt service routines.
		POWER_STATE_BOOT = &H80000 ' The device starts. Only used by the system for GWESPowerOffSystem and GWESPowerOnSystem, the enumeration call AdvertisePowerNotifications, and the registry notifications. Applications should not use this value.
		POWER_STATE_IDLE = &H100000 ' Partial power is supplied. In this mode, the power management module idles devices that entered the IDLE state. This mode should be used when the system is inactive. GWES calls devices that indicate idle support when the WKUP_COUNT_PASSIVE function expires. For more information, see Idle Timer Functions.
		POWER_STATE_SUSPEND = &H200000 ' The system has power but is not being used. This mode should be used when status is on but the system is not in use. GWES calls devices when the WKUP_COUNT_PASSIVE and WKUP_COUNT_ACTIVE functions expire.
		POWER_STATE_RESET = &H800000 ' Devices that reset on warm boot are re-initialized.
	End Enum

	''' <summary>
	''' A class, so it is passed to CreateMsgQueue by reference. dwSize is 20, five 4-byte
	''' fields. The queue holds up to 20 messages of up to 100 bytes each.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> _
	Protected Class MSGQUEUEOPTIONS
		Public dwSize As Integer
		Public dwFlags As Integer
		Public dwMaxMessages As Integer
		Public cbMaxMessage As Integer
		Public bReadAccess As Integer

		Public Sub New()
			dwSize = Marshal.SizeOf(GetType(MSGQUEUEOPTIONS))
			dwFlags = 0
			dwMaxMessages = 20
			cbMaxMessage = 100
			bReadAccess = 0
		End Sub
	End Class

	''' <summary>
	''' Raw message layout: event flags at byte 0, power state flags at 4, the state data length
	''' at 8, and the state data from byte 12.
	''' </summary>
	Protected Class POWER_BROADCAST
		Protected m_data() As Byte

		Public Sub New(ByVal size As Integer)
			m_data = Array.CreateInstance(GetType(Byte), size)
		End Sub

		Public ReadOnly Property Data() As Byte()
			Get
				Data = m_data
			End Get
		End Property

		Public ReadOnly Property Message() As PowerEventType
			Get
				Message = BitConverter.ToInt32(m_data, 0)
				' Power Event:
				' Name Value Action
				' PBT_TRANSITION 0x00000001 Power from the Resume Source State
				' PBT_RESUME 0x00000002 Power power is resumed after a suspend
				' PBT_POWERSTATUSCHANGE 0x00000004 Power Status Change
				' PBT_POWERINFOCHANGE 0x00000008 Resume Source State Information Change
			End Get
		End Property

		Public ReadOnly Property Flags() As PowerState
			Get
				Flags = BitConverter.ToInt32(m_data, 4)
			End Get
		End Property

		Public ReadOnly Property Length() As Integer
			Get
				Length = BitConverter.ToInt32(m_data, 8)
			End Get
		End Property

		Public ReadOnly Property SystemPowerState() As Byte()
			Get
				Dim b(Length - 1) As Byte
				Buffer.BlockCopy(m_data, 12, b, 0, Length)
				SystemPowerState = b
			End Get
		End Property
	End Class

#End Region

#Region "Events"
	Public Shared Event PowerOn As PowerOnEventHandler
#End Region

	Protected Shared _Tracking As Boolean = False

	Public Shared Sub StartTracking()
		If _Tracking Then Return
		_Tracking = True

		Try
			' This handle is the write side. The worker thread opens the same queue name with
			' read access.
			_hQueue = CreateMsgQueue("PowerEventWaitQueue", New MSGQUEUEOPTIONS)
		Catch ex As Exception
			Throw New NotSupportedException
		End Try
		' The quit event must exist before the thread starts, because the loop's first wait
		' uses it. Manual reset keeps it signaled once set.
		_hEventQuit = CreateEvent(0, True, False, Nothing)

		_PollingThread = New Thread(AddressOf WaitThreadProc)
		_PollingThread.Start()
		' Notifications are delivered to the write-side queue created above.
		_hPowerNotifications = RequestPowerNotifications(_hQueue, PowerEventType.PBT_TRANSITION Or PowerEventType.PBT_RESUME Or PowerEventType.PBT_POWERSTATUSCHANGE)

	End Sub

	Public Shared Sub StopTracking()
		If Not _Tracking Then Return
		_Tracking = False

		Try
			' Notifications stop before the quit event is set. Errors during shutdown are
			' ignored.
			StopPowerNotifications(_hPowerNotifications)
			EventModify(_hEventQuit, EVENT_SET)
			CloseHandle(_hQueue)
		Catch ex As Exception

		End Try

	End Sub

	Protected Shared _hPowerNotifications As IntPtr
	Protected Shared _hEventQuit As IntPtr
	Protected Shared _PollingThread As Thread
	Protected Shared _hQueue As IntPtr

	Protected Shared Sub WaitThreadProc()
		Dim MsgQueueWait As IntPtr
		Dim opts As New MSGQUEUEOPTIONS()
		opts.bReadAccess = 1
		MsgQueueWait = CreateMsgQueue("PowerEventWaitQueue", opts)
		' The worker keeps the quit event of its own start, so a new start cannot hide it.
		Dim EventQuit As IntPtr = _hEventQuit

		' The quit event is polled without waiting, and the queue is waited on for 100 ms, so
		' StopTracking takes effect within about 100 ms.
		While WaitForSingleObject(EventQuit, 0) <> WAIT_OBJECT_0
			If (WaitForSingleObject(MsgQueueWait, 100) = WAIT_OBJECT_0) Then

				Dim dwFlags As Integer
				Dim dwBytesRead As Integer
				Dim PowerBroadcast As New POWER_BROADCAST(1024)
				' A timeout of 0 is enough because the wait above already saw a message. The
				' 1024-byte buffer exceeds the 100-byte message limit.
				ReadMsgQueue(MsgQueueWait, PowerBroadcast.Data, PowerBroadcast.Data.Length, dwBytesRead, 0, dwFlags)

				' Both bits must be set. For example, message &H1 with flags &H10000 raises
				' PowerOn, but a message carrying only PBT_RESUME does not.
				If (PowerBroadcast.Message And PowerEventType.PBT_TRANSITION) = PowerEventType.PBT_TRANSITION And _
				   (PowerBroadcast.Flags And PowerState.POWER_STATE_ON) = PowerState.POWER_STATE_ON Then
					RaiseEvent PowerOn()
				End If
			End If
		End While

		' StopTracking has set the quit event and is done with it; both handles end here.
		CloseHandle(MsgQueueWait)
		CloseHandle(EventQuit)
	End Sub

	Protected Declare Function CreateMsgQueue Lib "coredll" (ByVal Name As String, ByVal Options As PowerTracker.MSGQUEUEOPTIONS) As IntPtr
	Protected Declare Function ReadMsgQueue Lib "coredll" (ByVal hMsgQ As IntPtr, ByVal lpBuffer() As Byte, ByVal cbBufferSize As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal dwTimeout As Integer, ByRef pdwFlags As Integer) As Boolean
	Protected Declare Function CreateEvent Lib "coredll" (ByVal dwReserved1 As Integer, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, <MarshalAs(UnmanagedType.LPStr)> ByVal Name As String) As IntPtr
	Protected Declare Function EventModify Lib "coredll" (ByVal hEvent As IntPtr, ByVal func As Integer) As Boolean
	Protected Declare Function CloseHandle Lib "coredll" (ByVal h As IntPtr) As Boolean
	Protected Declare Function RequestPowerNotifications Lib "coredll" (ByVal hMsgQ As IntPtr, ByVal Flags As PowerTracker.PowerEventType) As IntPtr
	Protected Declare Function StopPowerNotifications Lib "coredll" (ByVal h As IntPtr) As Boolean
	Protected Declare Function WaitForSingleObject Lib "coredll" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer

	Public Sub New()

	End Sub

End Class
