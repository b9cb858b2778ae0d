Imports System.Runtime.InteropServices

Namespace QuariTra

''' <summary>
''' Keeps a power-notification listener. Connect starts a worker thread that reads PBT_TRANSITION
''' messages from a named message queue and raises the matching events below. Disconnect signals the
''' thread to stop. The events are raised on that worker thread, not on the thread that created the
''' form, so handlers that touch controls must marshal back to the UI thread.
''' </summary>
Public Class PowerHandler
  Implements IDisposable

#Region "Specific declarations"

  'This declaration doesn't seem to be documented in MSDN but provides the function for creating a MessageQueue declared in winbase.h
  <DllImport("coredll")> Public Shared Function CreateMsgQueue(ByVal Name As String, ByRef Options As MSGQUEUEOPTIONS) As Integer

  End Function

  'In winbase.h, reading from the MessageQueue requires a forward reference to a unsupported function (from Winsock2.h) unless the size of the
  '  structure represented by the array is zero.  Lacking this when using P/Invoke means that the unmanaged world considers the element to be
  '  a pointer.  The quickest implementation for the return data is to define it as an array of bytes and manage the data with the Buffer.BlockCopy
  <DllImport("coredll")> Public Shared Function ReadMsgQueue(ByVal hMsgQ As Integer, ByVal lpBuffer() As Byte, ByVal cbBufferSize As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal dwTimeout As Integer, ByRef pdwFlags As Integer) As Boolean
  End Function

  'An event is needed to signal the exit event that would run when the thread that would exit
  <DllImport("coredll")> Public Shared Function CreateEvent(ByVal dwReserved1 As Integer, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal Name As String) As Integer

  End Function
  'Retrived from winbase.h
  Public Enum EventFlags
    ''' <summary>
    ''' EVENT_SET is what Disconnect passes to EventModify to signal the quit event.
    ''' </summary>
    EVENT_PULSE = &H1
    EVENT_RESET = &H2
    EVENT_SET = &H3
  End Enum

  'EventModify is supplied by the declarations in winbase.h. eventfx.h contains these macros which are not supplied in the
  '  VB.NET declarations because the pre-processor is not supported
  <DllImport("coredll.dll")> _
  Public Shared Function EventModify(ByVal hEvent As Integer, ByVal [function] As Integer) As Integer
  End Function

  'Retrieved from ceddk.h
  <DllImport("coredll")> Public Shared Function RequestPowerNotifications(ByVal hMsgQ As Integer, ByVal Flags As PowerEventType) As Integer

  End Function

  'Retrieved from winbase.h
  <DllImport("coredll")> _
  Public Shared Function WaitForSingleObject( _
   ByVal hHandle As Integer, _
   ByVal dwMilliseconds As Integer) As Integer
  End Function

  <DllImport("coredll")> Private Shared Function CloseHandle(ByVal hObject As Integer) As Boolean
  End Function

  <DllImport("coredll")> Private Shared Function StopPowerNotifications(ByVal hNotification As Integer) As Boolean
  End Function

  ''' <summary>
  ''' The values are single bits, but the dispatch in WaitThreadProc compares them for equality and
  ''' never tests bits.
  ''' </summary>
  <Flags()> _
  Public Enum PowerEventType As Integer
    PBT_TRANSITION = &H1
    PBT_RESUME = &H2
    PBT_POWERSTATUSCHANGE = &H4
    PBT_POWERINFOCHANGE = &H8
  End Enum

  ''' <summary>
  ''' WaitThreadProc matches the Flags value against exactly one of these members, so a message
  ''' carrying two state bits matches no specific case.
  ''' </summary>
  <Flags()> _
  Public Enum PowerState As Integer
    POWER_STATE_ON = &H10000
    POWER_STATE_OFF = &H20000
    POWER_STATE_CRITICAL = &H40000
    POWER_STATE_BOOT = &H80000
    POWER_STATE_IDLE = &H100000
    POWER_STATE_SUSPEND = &H200000
    POWER_STATE_RESET = &H800000
  End Enum

#End Region

#Region "Events"

  ''' <summary>
  ''' OnPowerAll fires for every PBT_TRANSITION message before the specific event, whatever its
  ''' flags are.
  ''' </summary>
  Public Event OnPowerAll(ByVal sender As Object, ByVal e As PowerEventArgs)
  Public Event OnPowerBoot(ByVal sender As Object, ByVal e As PowerEventArgs)
  Public Event OnPowerCritical(ByVal sender As Object, ByVal e As PowerEventArgs)
  Public Event OnPowerIdle(ByVal sender As Object, ByVal e As PowerEventArgs)
  Public Event OnPowerOff(ByVal sender As Object, ByVal e As PowerEventArgs)
  Public Event OnPowerOn(ByVal sender As Object, ByVal e As PowerEventArgs)
  Public Event OnPowerReset(ByVal sender As Object, ByVal e As PowerEventArgs)
  Public Event OnPowerSuspend(ByVal sender As Object, ByVal e As PowerEventArgs)

#End Region

  ''' <summary>
  ''' m_Listening holds the last result of PowerPolicyNotify. m_Initialized becomes True once
  ''' Connect has run.
  ''' </summary>
  Private m_Listening As Boolean = False
  Private m_Initialized As Boolean = False
  ''' <summary>
  ''' WaitForSingleObject returns this value when the handle it waits on is signalled.
  ''' </summary>
  Const WAIT_OBJECT_0 As Integer = &H0

  Public Function StartListening() As Boolean
    Listening = True
    Return m_Listening
  End Function

  Public Function StopListening() As Boolean
    Listening = False
    Return m_Listening
  End Function

  ''' <summary>
  ''' When not yet initialized, setting True calls Connect once and then turns on notification,
  ''' while setting False does nothing and leaves m_Listening False. Once initialized, every
  ''' assignment goes straight to PowerPolicyNotify with the new value, and Connect is not called
  ''' again.
  ''' </summary>
  Public Property Listening() As Boolean
    Get
      Return m_Listening
    End Get
    Set(ByVal value As Boolean)
      If Not m_Initialized Then
        If value Then
          Connect()
          m_Listening = PowerManagement.PowerPolicyNotify(PowerSystemNotificationFlags.POWER_NOTIFY_ALL, value)
        End If
      Else
        m_Listening = PowerManagement.PowerPolicyNotify(PowerSystemNotificationFlags.POWER_NOTIFY_ALL, value)
      End If
    End Set
  End Property

  'The MSGQUEUEOPTIONS structure is what is passed to the CreateMsqQueue function.  The parameters are expanded from the recipe
  '  in WinBase.h, but only initialized to the values that are passed (0) or used for a receiving queue (the rest).
  Public Structure MSGQUEUEOPTIONS
    Public dwSize As Integer
    Public dwFlags As Integer
    Public dwMaxMessages As Integer
    Public cbMaxMessage As Integer
    Public bReadAccess As Integer

    ''' <summary>
    ''' Marshal.SizeOf(Me) gives 20 here, five Integers of 4 bytes each. The queue accepts at most
    ''' 20 messages of up to 100 bytes each. bReadAccess 0 opens the write side; WaitThreadProc sets
    ''' it to 1 for the reading side.
    ''' </summary>
    Public Sub Initialize()
      dwSize = Marshal.SizeOf(Me)
      dwFlags = 0
      dwMaxMessages = 20
      cbMaxMessage = 100
      bReadAccess = 0
    End Sub
  End Structure

  ''' <summary>
  ''' m_th is the worker thread, m_evtQuit is the quit-event handle it polls, and m_hQueue is the
  ''' write-side queue handle that is registered for power notifications.
  ''' </summary>
  Dim m_th As Threading.Thread
  Dim m_evtQuit As Integer
  Dim m_hQueue As Integer
  Dim m_hNotify As Integer

  ''' <summary>
  ''' The order matters. The quit event must exist before the thread starts, because the thread's
  ''' loop tests it first. The queue must be registered with RequestPowerNotifications before the
  ''' reader runs, and both sides meet through the shared name "PowerEventWaitQueue". Each call
  ''' creates a new event, queue and thread.
  ''' </summary>
  Public Sub Connect()
    ' The event is manual-reset and starts unsignalled, so after Disconnect it stays set and the
    ' loop sees it on every later test.
    m_evtQuit = CreateEvent(0, True, False, Nothing)
    m_th = New Threading.Thread(New Threading.ThreadStart(AddressOf WaitThreadProc))
    m_th.IsBackground = True
    Dim dummy As MSGQUEUEOPTIONS
    dummy.Initialize()
    m_hQueue = CreateMsgQueue("PowerEventWaitQueue", dummy)

    'All PowerEvents are handled by the message queue
    m_hNotify = RequestPowerNotifications(m_hQueue, PowerEventType.PBT_TRANSITION)
    m_th.Start()
    m_Initialized = True
  End Sub

  ''' <summary>
  ''' Setting the quit event makes the worker loop end at its next test. Because the queue wait
  ''' times out after 100 ms, that happens within about 100 ms.
  ''' </summary>
  Public Sub Disconnect()
    EventModify(m_evtQuit, EventFlags.EVENT_SET)
    StopPowerNotifications(m_hNotify)
    m_hNotify = 0
    CloseHandle(m_hQueue)
    m_hQueue = 0
    If m_th IsNot Nothing AndAlso m_th IsNot Threading.Thread.CurrentThread Then
      m_th.Join()
      CloseHandle(m_evtQuit)
      m_evtQuit = 0
    End If
  End Sub

  Public Class POWER_BROADCAST
    Private m_data As Byte()

    ''' <summary>
    ''' VB arrays take an upper bound, so New POWER_BROADCAST(1024) allocates 1025 bytes.
    ''' </summary>
    Public Sub New(ByVal size As Integer)
      ReDim m_data(size)
    End Sub

    Public ReadOnly Property Data() As Byte()
      Get
        Return m_data
      End Get
    End Property

    ''' <summary>
    ''' Message is read from bytes 0 to 3 of the buffer as a little-endian Int32, Flags from bytes 4
    ''' to 7, and Length from bytes 8 to 11.
    ''' </summary>
    Public ReadOnly Property Message() As PowerEventType
      Get
        Return BitConverter.ToInt32(m_data, 0)
      End Get
    End Property

    Public ReadOnly Property Flags() As PowerState
      Get
        Return BitConverter.ToInt32(m_data, 4)
      End Get
    End Property

    Public ReadOnly Property Length() As Integer
      Get
        Return BitConverter.ToInt32(m_data, 8)
      End Get
    End Property

    ''' <summary>
    ''' Copies Length bytes starting at offset 12 into an array of Length + 1 elements, so the last
    ''' element stays zero. For example, Length 4 gives a 5-byte array whose bytes 0 to 3 are
    ''' copied.
    ''' </summary>
    Public ReadOnly Property SystemPowerState() As Byte()
      Get
        Dim r(Length) As Byte
        Buffer.BlockCopy(m_data, 12, r, 0, Length)
        Return r
      End Get
    End Property

  End Class

  'This is the waiting thread function.  During any period of thread inactivity (one the queue, out of the queue, et c)
  '  the operation is aware of the quit event so that when the queue is destroyed and the quit event is also signaled
  '  all running operations that are watching the queue then will terminate and release the resource.  
  Private Sub WaitThreadProc()
    ' Opens the read side of the same named queue that Connect created, which is why bReadAccess
    ' is forced to 1 below.
    Dim hEventPowerQueue As Integer
    Dim MemQueueOptions As New MSGQUEUEOPTIONS
    MemQueueOptions.Initialize()

    'We need to force this structure to indicate that we are going to read from the message queue as opposed to just setting it up for write
    MemQueueOptions.bReadAccess = 1
    hEventPowerQueue = CreateMsgQueue("PowerEventWaitQueue", MemQueueOptions)
    Dim dwFlags As Integer

    Dim lpNumberOfBytesRead As Integer
    ' The quit event is tested with a zero timeout and the queue is then waited on for at most 100
    ' ms, so the thread never blocks longer than that before rechecking the quit event.
    Do While WaitForSingleObject(m_evtQuit, 0) <> WAIT_OBJECT_0
      If WaitForSingleObject(hEventPowerQueue, 100) = WAIT_OBJECT_0 Then
        ' A fresh 1025-byte buffer is allocated for each message. The read uses a zero timeout
        ' because the wait has already shown that data is ready.
        Dim msg As New POWER_BROADCAST(1024)
        ReadMsgQueue(hEventPowerQueue, msg.Data, msg.Data.Length, lpNumberOfBytesRead, 0, dwFlags)
        'Retreived from winbase.h
        Select Case msg.Message
          Case PowerEventType.PBT_POWERINFOCHANGE
            Exit Select
          Case PowerEventType.PBT_POWERSTATUSCHANGE
            Exit Select
          Case PowerEventType.PBT_RESUME
            Exit Select
          Case PowerEventType.PBT_TRANSITION
            RaiseEvent OnPowerAll(Me, New PowerEventArgs(msg.Flags))
            ' The comparison needs an exact match. For example, Flags = &H200000 raises
            ' OnPowerSuspend, while &H200000 Or &H10000 raises only OnPowerAll.
            Select Case msg.Flags
              Case PowerState.POWER_STATE_BOOT
                RaiseEvent OnPowerBoot(Me, New PowerEventArgs(msg.Flags))
              Case PowerState.POWER_STATE_CRITICAL
                RaiseEvent OnPowerCritical(Me, New PowerEventArgs(msg.Flags))
              Case PowerState.POWER_STATE_IDLE
                RaiseEvent OnPowerIdle(Me, New PowerEventArgs(msg.Flags))
              Case PowerState.POWER_STATE_OFF
                RaiseEvent OnPowerOff(Me, New PowerEventArgs(msg.Flags))
              Case PowerState.POWER_STATE_ON
                RaiseEvent OnPowerOn(Me, New PowerEventArgs(msg.Flags))
              Case PowerState.POWER_STATE_RESET
                RaiseEvent OnPowerReset(Me, New PowerEventArgs(msg.Flags))
              Case PowerState.POWER_STATE_SUSPEND
                RaiseEvent OnPowerSuspend(Me, New PowerEventArgs(msg.Flags))
            End Select
        End Select

        'Following the structure documentation there is no POWER_STATE_BOOT state.  This seems to fave been changed in the Win CE 6 documentation.  Even so, we
        '  can change the documentation to "correct" for this issue.  In this program we can include elements of the documentation of 6 as well as of 3.5
        If msg.Message = PowerEventType.PBT_TRANSITION And msg.Flags = PowerState.POWER_STATE_ON Then
          RaiseEvent OnPowerBoot(Me, New PowerEventArgs(PowerState.POWER_STATE_BOOT))
        End If
      End If
    Loop
    CloseHandle(hEventPowerQueue)
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Disconnect runs only on the first Dispose call. Later calls only set the flag again.
    If Not Me.disposedValue Then
      Disconnect()
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Do not change or add Overridable to these methods.
  ' Put cleanup code in Dispose(ByVal disposing As Boolean).
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#End Region

End Class
End Namespace
