Namespace TeltaLio.DraraDor.SymbolDevice

    ''' <summary>
    ''' Argument passed to information received from spurious scan notification 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BarCodeReaderEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Only the decoded text is kept; the Symbol ReaderData object itself is not held.
        ''' </summary>
        Public ReaderData As String

        ''' <summary>
        ''' Reads Text from the passed ReaderData, so a Nothing argument throws here.
        ''' </summary>
        Sub New(ByVal tReaderData As Symbol.Barcode.ReaderData)
            ReaderData = tReaderData.Text
        End Sub
    End Class

    ''' <summary>
    ''' Class for Symbol Scanner 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Scanner
        Implements IDisposable

        ''' <summary>
        ''' Constants
        ''' </summary>
        ''' <remarks></remarks>
        Public Const DeviceIDUnknown As String = "Unknown"

        ''' <summary>
        ''' Class variables
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared DeviceID As String = DeviceIDUnknown

        ''' <summary>
        ''' Private Class variables
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared m_MyReader As Symbol.Barcode.Reader = Nothing
        ''' <summary>
        ''' All reader state is Shared: every Scanner instance drives the same reader, and disposing
        ''' any instance tears it down for all of them.
        ''' </summary>
        Protected Shared m_MyReaderData As Symbol.Barcode.ReaderData = Nothing
        ''' <summary>
        ''' The handler callers want attached to ReadNotify. It is stored separately from the
        ''' attached one so it can be swapped without leaving a stale subscription.
        ''' </summary>
        Protected Shared m_MyEventHandler As EventHandler = Nothing
        ''' <summary>
        ''' The handler actually attached to ReadNotify right now, or Nothing; EventHandlerIsActive
        ''' reports and changes this.
        ''' </summary>
        Protected Shared m_ActiveEventHandler As EventHandler = Nothing

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' TermReader runs only on the first Dispose of this instance, but it clears the shared
            ' reader.
            If Not Me.disposedValue Then
                TermReader()
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

        ''' <summary>
        ''' Start or stop reads 
        ''' </summary>
        ''' <value>True to start reading, False to stop reading</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property Enabled() As Boolean
            Get
                ' The getter and setter look at different things: the getter reports the reader's
                ' Info.IsEnabled, while the setter queues or flushes a read. With no reader or no
                ' Info, it reads as False.
                If m_MyReader Is Nothing Then Return False
                If m_MyReader.Info Is Nothing Then Return False
                Return m_MyReader.Info.IsEnabled
            End Get
            Set(ByVal Value As Boolean)
                If Value Then StartRead() Else StopRead()
            End Set
        End Property

        ''' <summary>
        ''' Are we simulating a scanner 
        ''' </summary>
        ''' <returns>True - simulating
        ''' False - not simulating
        ''' </returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property SimulatingScanner() As Boolean
            Get
                ' Same Nothing guards as Enabled, so without an initialized reader this reports
                ' False and StartRead's first case does not apply.
                If m_MyReader Is Nothing Then Return False
                If m_MyReader.Info Is Nothing Then Return False
                Return m_MyReader.Info.IsSimulating
            End Get
        End Property

        ''' <summary>
        ''' Get specific reader data into Symbol class
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property MyReaderData() As Symbol.Barcode.ReaderData
            Get
                ' Each get calls GetNextReaderData, so reading the property twice makes two calls.
                ' It throws a NullReferenceException when InitReader has not succeeded.
                Return m_MyReader.GetNextReaderData
            End Get
        End Property

        ''' <summary>
        ''' Event handler for barcode reader when it gets data from scanner head
        ''' </summary>
        ''' <value>Handler which will catch events from the scanner head</value>
        ''' <returns>Current active event handler</returns>
        ''' <remarks></remarks>
        Public Shared Property MyEventHandler() As EventHandler
            Get
                Return m_MyEventHandler
            End Get
            Set(ByVal Value As EventHandler)
                ' ensure when this event handler is changed, the ActiveEventHandler is set to false
                EventHandlerIsActive = False
                ' Deactivating first means the old handler stops receiving ReadNotify at once. The
                ' new one is attached only when EventHandlerIsActive is set True, which StartRead
                ' does.
                m_MyEventHandler = Value
            End Set
        End Property

        ''' <summary>
        ''' Is my active barcode event handler active?
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property EventHandlerIsActive() As Boolean
            Get
                ' True exactly when a handler is attached to ReadNotify, which can differ from
                ' whether MyEventHandler is set.
                Return Not (m_ActiveEventHandler Is Nothing)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    ' Removing the current handler before attaching makes the setter repeatable:
                    ' StartRead sets True on every call, and the handler stays attached once
                    ' rather than once per call.
                    If Not (m_ActiveEventHandler Is Nothing) Then
                        RemoveHandler m_MyReader.ReadNotify, m_ActiveEventHandler
                        m_ActiveEventHandler = Nothing
                    End If
                    ' Attaches whatever MyEventHandler holds now; if that is Nothing, the property
                    ' reads False afterwards.
                    m_ActiveEventHandler = m_MyEventHandler
                    If Not (m_ActiveEventHandler Is Nothing) Then
                        AddHandler m_MyReader.ReadNotify, m_ActiveEventHandler
                    End If
                Else  ' Make event handler not active
                    ' A reader must exist whenever a handler is attached; StopRead calls this only
                    ' when m_MyReader exists.
                    If Not (m_ActiveEventHandler Is Nothing) Then
                        RemoveHandler m_MyReader.ReadNotify, m_ActiveEventHandler
                    End If
                    m_ActiveEventHandler = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Initialize the reader 
        ''' </summary>
        ''' <returns>True=good initialization
        ''' False=problem initializing</returns>
        ''' <remarks></remarks>
        Public Shared Function InitReader() As Boolean
            ' Already initialized
            If Not (m_MyReader Is Nothing) Then Return False
            ' False means either already initialized (the check above) or a failure; callers
            ' cannot tell the two apart from the result alone.
            Try
                m_MyReader = New Symbol.Barcode.Reader
                ' Text data sized for the longest label the SDK allows; StartRead reuses this one
                ' object for every read.
                m_MyReaderData = New Symbol.Barcode.ReaderData(Symbol.Barcode.ReaderDataTypes.Text, _
                                                            Symbol.Barcode.ReaderDataLengths.MaximumLabel)

                ' Success feedback comes from the ScanAccepted beep settings: duration, wave file
                ' and frequency are copied onto the reader.
                Dim bif As New Main.BeepInfo(GlobalVars.BeepType.ScanAccepted)
                m_MyReader.Actions.Enable()
                m_MyReader.Parameters.Feedback.Success.BeepTime = bif.BeepDuration
                m_MyReader.Parameters.Feedback.Success.WaveFile = bif.FileToPlay
                m_MyReader.Parameters.Feedback.Success.BeepFrequency = bif.BeepFrequency
                bif = Nothing
                Return True
            Catch ex As Exception
                ' Tearing down partial state puts m_MyReader back to Nothing, so a later
                ' InitReader can try again instead of returning False as already initialized.
                TermReader()
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Terminate the reader 
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub TermReader()
            ' Stops first, while the reader still exists, so the active handler is detached and
            ' queued reads are flushed before the objects are disposed.
            StopRead()
            ' reader data
            If Not (m_MyReaderData Is Nothing) Then
                m_MyReaderData.Dispose()
                m_MyReaderData = Nothing
            End If

            ' reader
            If Not (m_MyReader Is Nothing) Then
                m_MyReader.Actions.Flush()
                m_MyReader.Actions.Disable()
                m_MyReader.Dispose()
                m_MyReader = Nothing
            End If

            ' The handler is forgotten along with the reader, so after a new InitReader a caller
            ' must assign MyEventHandler again before reads raise anything.
            m_MyEventHandler = Nothing    ' allow dangling property

        End Sub

        ''' <summary>
        ''' Set barcode max length 
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub SetBarCodeMaxLengths()

            ' 58 characters seems to be the limit on the scanner (SE1200)
            Dim ReaderReadMaxLength As Integer = 55 ' Max for current barcodes

            ' Applies the 55-character limit to eight 1D decoders; other decoders keep their own
            ' settings. An initialized reader is required, which StartRead guarantees before
            ' calling this.
            With m_MyReader.Decoders
                .CODABAR.MaximumLength = ReaderReadMaxLength
                .CODE11.MaximumLength = ReaderReadMaxLength
                .CODE128.MaximumLength = ReaderReadMaxLength
                .CODE39.MaximumLength = ReaderReadMaxLength
                .CODE93.MaximumLength = ReaderReadMaxLength
                .D2OF5.MaximumLength = ReaderReadMaxLength
                .I2OF5.MaximumLength = ReaderReadMaxLength
                .MSI.MaximumLength = ReaderReadMaxLength
            End With

        End Sub

        ''' <summary>
        ''' Begin reading barcode data 
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub StartRead()

            ' Lets pending window messages run before a read is queued.
            Application.DoEvents()

            ' Select Case True takes the first case that is True. The three cases after
            ' SimulatingScanner have empty bodies, so any of them, like simulation, leaves without
            ' reading. For example, a fresh reader with DeviceID still "Unknown" stops at the
            ' second case.
            Select Case True
                Case SimulatingScanner
                    ' do nothing
                Case DeviceID = DeviceIDUnknown
                Case m_MyReader Is Nothing
                Case m_MyReaderData Is Nothing
                Case Else
                    EventHandlerIsActive = True    ' be sure we select our event handlers 
                    ' Only one read is queued on the shared ReaderData at a time; while it is
                    ' pending, further calls only re-attach the handler.
                    If Not (m_MyReaderData.IsPending) Then
                        m_MyReader.Actions.Read(m_MyReaderData)
                        ' The limits are reapplied after each queued read, not once at
                        ' initialization.
                        SetBarCodeMaxLengths()
                    End If
            End Select

        End Sub


        ''' <summary>
        ''' Does nothing before InitReader or after TermReader.
        ''' </summary>
        Public Shared Sub ToggleTrigger()
            If m_MyReader Is Nothing Then Exit Sub
            m_MyReader.Actions.ToggleSoftTrigger()
        End Sub


        ''' <summary>
        ''' End reading barcode data 
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub StopRead()
            ' Without a reader there is nothing to detach or flush, so this is a no-op; otherwise
            ' the handler is detached before the queued reads are flushed.
            If Not (m_MyReader Is Nothing) Then
                EventHandlerIsActive = False
                m_MyReader.Actions.Flush()
            End If
        End Sub

    End Class
End Namespace
