Imports Symbol.Barcode
Imports System.Windows.Forms
Namespace QuariTra.DraraDor.SymbolDevice
''' <summary>
''' Keeps only the decoded text of the scan. Nothing else from the ReaderData is stored.
''' </summary>
Public Class BarCodeReaderEventArgs
    Inherits EventArgs

    Public ReaderData As String
    Public Sub New(ByVal tReaderData As Symbol.Barcode.ReaderData)
        ReaderData = tReaderData.Text
    End Sub
End Class

''' <summary>
''' All reader state is Shared, so every Scanner instance works on the same single reader. Disposing
''' any instance calls TermReader and shuts that reader down for all of them.
''' </summary>
Public Class Scanner
    Implements IDisposable


    Public Const DeviceIDUnknown As String = "Unknown"

    ''' <summary>
    ''' While this stays equal to DeviceIDUnknown, StartRead submits no read, so other code must set
    ''' it to a different value first.
    ''' </summary>
    Public Shared DeviceID As String = DeviceIDUnknown
    Protected Shared m_MyReader As Reader = Nothing
    Protected Shared m_MyReaderData As ReaderData = Nothing
    ''' <summary>
    ''' m_MyEventHandler is the handler chosen by the caller. m_ActiveEventHandler is the one
    ''' currently attached to ReadNotify, and it is Nothing when none is attached.
    ''' </summary>
    Protected Shared m_MyEventHandler As EventHandler = Nothing
    Protected Shared m_ActiveEventHandler As EventHandler = Nothing

#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean = False
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            TermReader()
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

    Public Shared Property Enabled() As Boolean
        Get
            If m_MyReader Is Nothing Then Return False
            If m_MyReader.Info Is Nothing Then Return False
            Return m_MyReader.Info.IsEnabled
        End Get
        Set(ByVal value As Boolean)
            If value Then
                StartRead()
            Else
                StopRead()
            End If
        End Set
    End Property

    Public Shared ReadOnly Property SimulatingScanner() As Boolean
        Get
            If m_MyReader Is Nothing Then Return False
            If m_MyReader.Info Is Nothing Then Return False
            Return m_MyReader.Info.IsSimulating
        End Get
    End Property

    ''' <summary>
    ''' Returns the reader's next queued result from GetNextReaderData, not the m_MyReaderData
    ''' field. It needs InitReader to have succeeded first.
    ''' </summary>
    Public Shared ReadOnly Property MyReaderData() As ReaderData
        Get
            Return m_MyReader.GetNextReaderData()
        End Get
    End Property

    Public Shared Property MyEventHandler() As EventHandler
        Get
            Return m_MyEventHandler
        End Get
        Set(ByVal Value As EventHandler)
            ' Detaching first keeps the old handler from staying attached to ReadNotify. The new
            ' one is attached only on the next EventHandlerIsActive = True, which StartRead
            ' performs.
            EventHandlerIsActive = False ' Need to deactivate if the event handler is to be changed
            m_MyEventHandler = Value
        End Set
    End Property

    Public Shared Property EventHandlerIsActive() As Boolean
        Get
            EventHandlerIsActive = Not m_ActiveEventHandler Is Nothing
        End Get
        Set(ByVal bValue As Boolean)
            ' Removing any attached handler before adding means repeated True assignments leave
            ' exactly one subscription, never several copies of the same handler.
            If bValue Then ' Want active
                If Not m_ActiveEventHandler Is Nothing Then ' Change back
                    RemoveHandler m_MyReader.ReadNotify, m_ActiveEventHandler
                    m_ActiveEventHandler = Nothing
                End If
                m_ActiveEventHandler = m_MyEventHandler
                If Not m_ActiveEventHandler Is Nothing Then
                    AddHandler m_MyReader.ReadNotify, m_ActiveEventHandler
                End If
            Else ' Want inactive
                If Not m_ActiveEventHandler Is Nothing Then
                    RemoveHandler m_MyReader.ReadNotify, m_ActiveEventHandler
                End If
                m_ActiveEventHandler = Nothing
            End If
        End Set
    End Property


    Public Shared Function InitReader() As Boolean
        ' Returns False without changes when a reader already exists. TermReader must run before
        ' the reader can be re-created.
        If Not m_MyReader Is Nothing Then Return False
        Try

            ' Create Reader object, connecting to first available
            ' reader. Create ReaderData, use to store the bar code
            ' data to be decoded.
            m_MyReader = New Reader
            ' The buffer holds text results up to the maximum label length. StartRead reuses this
            ' single object for every read request.
            m_MyReaderData = New ReaderData(ReaderDataTypes.Text, ReaderDataLengths.MaximumLabel)

            ' Let the system to the decodes
            Dim BeepInfo As Main.BeepInfo = New Main.BeepInfo(GlobalVars.BeepType.ScanAccepted)

            ' The scan-accepted beep settings from Main.BeepInfo are copied into the reader's
            ' success feedback, so the reader itself sounds on a good decode.
            m_MyReader.Actions.Enable()
            m_MyReader.Parameters.Feedback.Success.BeepTime = BeepInfo.BeepDuration
            m_MyReader.Parameters.Feedback.Success.WaveFile = BeepInfo.FileToPlay
            m_MyReader.Parameters.Feedback.Success.BeepFrequency = BeepInfo.BeepFrequency
            BeepInfo = Nothing
            Return True
        Catch ex As Exception
            ' Any failure during setup tears down whatever was created, so a failed InitReader
            ' leaves the reader Nothing and a later call can retry.
            TermReader()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' StopRead runs first so the handler is detached and any pending read is flushed before the
    ''' objects are disposed. The chosen handler is also cleared, so after a new InitReader the
    ''' caller must assign MyEventHandler again.
    ''' </summary>
    Public Shared Sub TermReader()
        ' Dispose of the Reader object
        ' Dispose of the ReaderData
        StopRead()
        If Not m_MyReaderData Is Nothing Then
            m_MyReaderData.Dispose() : m_MyReaderData = Nothing
        End If
        If Not m_MyReader Is Nothing Then
            m_MyReader.Actions.Flush()
            m_MyReader.Actions.Disable()
            m_MyReader.Dispose() : m_MyReader = Nothing
        End If
        m_MyEventHandler = Nothing
    End Sub

    Public Shared Sub SetBarCodeMaxLengths()
        ' The same limit of 55 is applied to all eight decoders listed below. It requires
        ' m_MyReader to be set, which StartRead guarantees before calling this.
        Dim nMax As Integer = 55
        With m_MyReader.Decoders
            .CODABAR.MaximumLength = nMax
            .CODE11.MaximumLength = nMax
            .CODE128.MaximumLength = nMax
            .CODE39.MaximumLength = nMax
            .CODE93.MaximumLength = nMax
            .D2OF5.MaximumLength = nMax
            .I2OF5.MaximumLength = nMax
            .MSI.MaximumLength = nMax

        End With
    End Sub

    ''' <summary>
    ''' DoEvents first lets queued window messages run. Select Case True takes the first true case,
    ''' so a simulated reader, an unknown device, or a missing reader or buffer all return without
    ''' doing anything.
    ''' </summary>
    Public Shared Sub StartRead()
        Application.DoEvents()
        Select Case True
            Case SimulatingScanner  ' Not much can do if using virtual scanner
            Case DeviceID = DeviceIDUnknown, m_MyReader Is Nothing, m_MyReaderData Is Nothing
            Case Else
                EventHandlerIsActive = True
                ' Only one read may be outstanding on the shared buffer. A second StartRead while
                ' one is pending just re-attaches the handler and submits nothing.
                If Not m_MyReaderData.IsPending Then
                    ' Submit a read request.
                    ' Execution will continue immediately.

                    m_MyReader.Actions.Read(m_MyReaderData)
                    SetBarCodeMaxLengths()
                End If
        End Select
    End Sub

    Public Shared Sub ToggleTrigger()
        If m_MyReader Is Nothing Then
            Return
        End If

        m_MyReader.Actions.ToggleSoftTrigger()
    End Sub

    ''' <summary>
    ''' Detaching the handler before Flush means a read cancelled here raises no ReadNotify callback
    ''' through this class's handler.
    ''' </summary>
    Public Shared Sub StopRead()
        ' Cancel the pending read - if any
        If Not m_MyReader Is Nothing Then
            EventHandlerIsActive = False
            m_MyReader.Actions.Flush()
        End If
    End Sub
End Class
End Namespace
