Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading

Namespace TeltaLio
''' <summary>
''' Listens for system power transitions on a worker thread and turns each one into .NET events.
''' Connect creates a quit event and a write-side message queue, registers that queue for transition
''' notifications and starts WaitThreadProc. WaitThreadProc opens the same named queue for reading,
''' decodes each message with POWER_BROADCAST and raises OnPowerAll plus one state-specific event.
''' Disconnect signals the quit event to end the loop. All events are raised on the worker thread,
''' so handlers that touch controls must marshal to the UI thread.
''' </summary>
Public Class PowerHandler
    Implements IDisposable

    ''' <summary>
    ''' Values passed as the function argument of EventModify; only EVENT_SET is used, by
    ''' Disconnect.
    ''' </summary>
    Public Enum EventFlags As Integer
        EVENT_PULSE = 1
        EVENT_RESET = 2
        EVENT_SET = 3
    End Enum

    ''' <summary>
    ''' Message kinds; only PBT_TRANSITION is requested in Connect and handled in WaitThreadProc.
    ''' </summary>
    <FlagsAttribute()>
    Public Enum PowerEventType As Integer
        PBT_TRANSITION = 1
        PBT_RESUME = 2
        PBT_POWERSTATUSCHANGE = 4
        PBT_POWERINFOCHANGE = 8
    End Enum

    ''' <summary>
    ''' Bit flags carried in a transition message. WaitThreadProc compares the whole value for
    ''' equality, so a message carrying two bits at once (for example 65536 Or 1048576) matches none
    ''' of the single-state cases and raises only OnPowerAll.
    ''' </summary>
    <FlagsAttribute()>
    Public Enum PowerState As Integer
        POWER_STATE_ON = 65536 '//          0x00010000  // On
        POWER_STATE_OFF = 131072 '//          0x00020000  // No power
        POWER_STATE_CRITICAL = 262144 '//          0x00040000  // Critical off
        POWER_STATE_BOOT = 524288 '//          0x00080000  // Boot
        POWER_STATE_IDLE = 1048576 '//          0x00100000  // Idle
        POWER_STATE_SUSPEND = 2097152 '//          0x00200000  // Suspend
        POWER_STATE_RESET = 8388608 '//          0x00800000  // Hard reset (power still applied)
    End Enum

    ''' <summary>
    ''' Wraps the raw bytes read from the queue and decodes them by fixed offset: Message at 0,
    ''' Flags at 4, Length at 8 and the state bytes from 12 on, each integer read with BitConverter
    ''' in the device's byte order.
    ''' </summary>
    Public Class POWER_BROADCAST
        Private m_data As Byte()

        Public Sub New(ByVal size As Integer)
            ' A VB array bound is the upper index, so New Byte(size) holds size+1 bytes;
            ' WaitThreadProc's 1024 gives a 1025-byte buffer.
            m_data = New Byte(size) {}
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return m_data
            End Get
        End Property

        Public ReadOnly Property Message() As PowerEventType
            Get
                Return CType(BitConverter.ToInt32(m_data, 0), PowerEventType)
            End Get
        End Property

        Public ReadOnly Property Flags() As PowerState
            Get
                Return CType(BitConverter.ToInt32(m_data, 4), PowerState)
            End Get
        End Property

        Public ReadOnly Property Length() As Integer
            Get
                Return BitConverter.ToInt32(m_data, 8)
            End Get
        End Property

        Public ReadOnly Property SystemPowerState() As Byte()
            Get
                ' Same upper-bound rule: the copy fills the first Length bytes and the array's
                ' last byte stays zero. A Length larger than the bytes after offset 12 makes
                ' BlockCopy throw.
                Dim stateBytes As Byte() = New Byte(Length) {}
                Buffer.BlockCopy(m_data, 12, stateBytes, 0, Length)

                Return stateBytes
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Raised for every transition message before the state-specific event, whatever the flags.
    ''' </summary>
    Public Event OnPowerAll(ByVal sender As Object, ByVal e As PowerEventArgs)
    Public Event OnPowerBoot(ByVal sender As Object, ByVal e As PowerEventArgs)
    Public Event OnPowerCritical(ByVal sender As Object, ByVal e As PowerEventArgs)
    Public Event OnPowerIdle(ByVal sender As Object, ByVal e As PowerEventArgs)
    Public Event OnPowerOff(ByVal sender As Object, ByVal e As PowerEventArgs)
    Public Event OnPowerOn(ByVal sender As Object, ByVal e As PowerEventArgs)
    Public Event OnPowerReset(ByVal sender As Object, ByVal e As PowerEventArgs)
    Public Event OnPowerSuspend(ByVal sender As Object, ByVal e As PowerEventArgs)

    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Structure MSGQUEUEOPTIONS
        ''' <summary>
        ''' Filled by Initialize from Marshal.SizeOf; five Integer fields make 20 bytes.
        ''' </summary>
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwMaxMessages As Integer
        Public cbMaxMessage As Integer
        Public bReadAccess As Integer

        ''' <summary>
        ''' Shared by both ends of the queue: Connect uses these values as they are (bReadAccess 0,
        ''' the writing side), and WaitThreadProc sets bReadAccess to 1 for the reading side.
        ''' cbMaxMessage caps each message at 100 bytes, well inside the 1025-byte read buffer.
        ''' </summary>
        Public Sub Initialize()
            dwSize = Marshal.SizeOf(Me)
            dwFlags = 0
            dwMaxMessages = 20 'Use a small number in order to conserve system memory
            cbMaxMessage = 100
            bReadAccess = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Handle of the manual-reset quit event; once Disconnect sets it, it stays signalled and the
    ''' worker loop ends on its next check.
    ''' </summary>
    Private m_evtQuit As Integer
    Private m_th As Thread
    ''' <summary>
    ''' Write-side handle of the queue registered with RequestPowerNotifications; the worker opens
    ''' its own read handle by name.
    ''' </summary>
    Private m_hQueue As Integer
    ''' <summary>
    ''' Registration made by Connect. Disconnect ends it, or each later transition would leave a
    ''' copy in the shared queue that the next listener takes as its own.
    ''' </summary>
    Private m_hNotify As Integer

    Private m_Listening As Boolean = False
    ''' <summary>
    ''' Set at the end of Connect; the Listening setter uses it so that only the first True
    ''' assignment creates the queue and the thread.
    ''' </summary>
    Private m_Initialized As Boolean = False

    Private Const WAIT_OBJECT_0 As Integer = 0

    Public Declare Function CreateMsgQueue Lib "coredll" (ByVal Name As String, ByRef Options As MSGQUEUEOPTIONS) As Integer
    Public Declare Function ReadMsgQueue Lib "coredll" (ByVal hMsgQ As Integer, ByVal lpBuffer As Byte(), ByVal cbBufferSize As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal dwTimeout As Integer, ByRef pdwFlags As Integer) As Boolean
    Public Declare Function CreateEvent Lib "coredll" (ByVal dwReserved1 As Integer, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, <MarshalAs(UnmanagedType.LPStr)> ByVal Name As String) As Integer
    Public Declare Function EventModify Lib "coredll.dll" (ByVal hEvent As Integer, ByVal [function] As Integer) As Integer
    Public Declare Function RequestPowerNotifications Lib "coredll" (ByVal hMsgQ As Integer, ByVal Flags As PowerEventType) As Integer
    Public Declare Function StopPowerNotifications Lib "coredll" (ByVal hNotify As Integer) As Boolean
    Public Declare Function WaitForSingleObject Lib "coredll" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

    Public Function StartListening() As Boolean
        Listening = True
    End Function

    Public Function StopListening() As Boolean
        Listening = False
    End Function

    Public Property Listening() As Boolean
        Get
            Return m_Listening
        End Get
        Set(ByVal Value As Boolean)
            ' Before Connect has run, False is ignored and True connects first. After that, every
            ' assignment is passed to PowerManagement.PowerPolicyNotify with 3, and m_Listening
            ' keeps that call's result rather than the requested value. Only Disconnect or Dispose
            ' ends the worker thread; StopListening does not.
            If m_Initialized = False Then
                If Value Then
                    Connect()
                    m_Listening = PowerManagement.PowerPolicyNotify(3, Value)
                End If
            Else
                m_Listening = PowerManagement.PowerPolicyNotify(3, Value)
            End If
        End Set
    End Property

    Public Sub Connect()
        ' Created before the thread starts because WaitThreadProc polls it from its first
        ' iteration; it is manual-reset and initially unsignalled.
        m_evtQuit = CreateEvent(0, True, False, Nothing)

        m_th = New Thread(AddressOf WaitThreadProc)

        Dim q As New MSGQUEUEOPTIONS
        q.Initialize()

        ' This call and the one in WaitThreadProc both use the name "PowerEventWaitQueue", which
        ' is what makes them two ends of one queue.
        m_hQueue = CreateMsgQueue("PowerEventWaitQueue", q)
        m_hNotify = RequestPowerNotifications(m_hQueue, PowerEventType.PBT_TRANSITION)

        m_th.Start()
        m_Initialized = True
    End Sub

    Public Sub Disconnect()
        ' Signals the event and ends the registration; the worker notices the event at the top of
        ' its loop, so it exits within about one 100 ms queue wait.
        EventModify(m_evtQuit, EventFlags.EVENT_SET)
        If m_hNotify <> 0 Then StopPowerNotifications(m_hNotify)
    End Sub

    Private Sub WaitThreadProc()
        Dim q As New MSGQUEUEOPTIONS
        q.Initialize()
        q.bReadAccess = 1

        Dim hQueue As Integer
        hQueue = CreateMsgQueue("PowerEventWaitQueue", q)

        ' Polls the quit event without waiting, then waits up to 100 ms for a message, so the loop
        ' re-checks the quit event at least ten times a second.
        While WaitForSingleObject(m_evtQuit, 0) <> WAIT_OBJECT_0
            If WaitForSingleObject(hQueue, 100) = WAIT_OBJECT_0 Then
                Dim dwFlags As Integer
                Dim dwBytesRead As Integer

                Dim pbc As New POWER_BROADCAST(1024)

                ' Timeout 0: the wait above already reported a message, so the read does not
                ' block.
                ReadMsgQueue(hQueue, pbc.Data, pbc.Data.Length, dwBytesRead, 0, dwFlags)

                Select Case pbc.Message
                    Case PowerEventType.PBT_TRANSITION
                        RaiseEvent OnPowerAll(Me, New PowerEventArgs(pbc.Flags))

                        Select Case pbc.Flags
                            Case PowerState.POWER_STATE_BOOT
                                RaiseEvent OnPowerBoot(Me, New PowerEventArgs(pbc.Flags))
                            Case PowerState.POWER_STATE_CRITICAL
                                RaiseEvent OnPowerCritical(Me, New PowerEventArgs(pbc.Flags))
                            Case PowerState.POWER_STATE_IDLE
                                RaiseEvent OnPowerIdle(Me, New PowerEventArgs(pbc.Flags))
                            Case PowerState.POWER_STATE_OFF
                                RaiseEvent OnPowerOff(Me, New PowerEventArgs(pbc.Flags))
                            Case PowerState.POWER_STATE_ON
                                RaiseEvent OnPowerOn(Me, New PowerEventArgs(pbc.Flags))
                            Case PowerState.POWER_STATE_RESET
                                RaiseEvent OnPowerReset(Me, New PowerEventArgs(pbc.Flags))
                            Case PowerState.POWER_STATE_SUSPEND
                                RaiseEvent OnPowerSuspend(Me, New PowerEventArgs(pbc.Flags))
                        End Select
                End Select

                ' Every ON transition raises events in this order: OnPowerAll, OnPowerOn, then
                ' OnPowerBoot with POWER_STATE_BOOT. For example, flags 65536 produce all three,
                ' while flags equal to 524288 raise OnPowerAll and OnPowerBoot from the Select
                ' above.
                If pbc.Message = PowerEventType.PBT_TRANSITION And pbc.Flags = PowerState.POWER_STATE_ON Then
                    RaiseEvent OnPowerBoot(Me, New PowerEventArgs(PowerState.POWER_STATE_BOOT))
                End If
            End If
        End While
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disconnect runs only on the first Dispose; later calls just set disposedValue to True
        ' again.
        If Not Me.disposedValue Then
            Disconnect()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
