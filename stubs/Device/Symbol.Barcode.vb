' Stand-in for the Symbol device SDK (Symbol, Symbol.Win32, Symbol.Barcode), which no registry
' serves. Written from the program's calls only. The stand-in device is a Pocket PC whose barcode
' reader delivers real scans fed from outside:
'  - each line appended to the scan file (environment variable BARSCAN_SCANFILE, default
'    /tmp/barscan/scans.txt) is one scan, once the first Reader has been created;
'  - a line may start with a decoder name and a colon ("PDF417:", "DATAMATRIX:" ...) to set the
'    symbology (default CODE128), and may hold escapes \xHH, \r, \n, \t and \\ (e.g. \x1E \x1D
'    \x04 for the record/group separators and end of transmission of 2D labels);
'  - Reader.FeedScan(text [, type]) delivers a scan directly (text taken as is), and
'    Reader.FeedScanLine(line) delivers one line parsed as in the file.
' A scan completes the oldest queued Actions.Read; with no read queued it waits for the next one.
' ReadNotify is raised through the SynchronizationContext of the thread that queued the read (the
' UI thread in the program), so the handler runs there.
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace Symbol

    ''' <summary>Result codes of a read.</summary>
    Public Enum Results
        SUCCESS = 0
        E_PENDING = 1
        CANCELED = 2
        E_NO_DATA = 3
    End Enum

    ''' <summary>Platform facts of the device.</summary>
    Public NotInheritable Class Win32
        Private Sub New()
        End Sub

        ''' <summary>The stand-in device is a Pocket PC.</summary>
        Public Shared ReadOnly Property PlatformType() As String
            Get
                Return "PocketPC"
            End Get
        End Property
    End Class

End Namespace

Namespace Symbol.Barcode

    ''' <summary>Symbologies a read can report.</summary>
    Public Enum DecoderTypes
        UNKNOWN = 0
        CODE39
        CODABAR
        CODE128
        D2OF5
        I2OF5
        CODE93
        CODE11
        MSI
        UPCA
        UPCE0
        EAN8
        EAN13
        PDF417
        MICROPDF
        DATAMATRIX
        MAXICODE
        QRCODE
        MICROQR
        AZTEC
    End Enum

    ''' <summary>Kind of buffer a ReaderData holds.</summary>
    Public Enum ReaderDataTypes
        Text = 0
        Binary = 1
    End Enum

    ''' <summary>Buffer sizes for a ReaderData.</summary>
    Public Enum ReaderDataLengths
        DefaultText = 80
        MaximumLabel = 8192
    End Enum

    ''' <summary>One read: queued by Reader.Actions.Read, completed by a scan.</summary>
    Public Class ReaderData
        Implements IDisposable

        Private ReadOnly m_DataType As ReaderDataTypes
        Private ReadOnly m_BufferSize As Integer
        Private m_Text As String = ""
        Private m_Type As DecoderTypes = DecoderTypes.UNKNOWN
        Private m_Result As Results = Results.E_NO_DATA
        Private m_IsPending As Boolean
        Private m_TimeStamp As DateTime

        Public Sub New(ByVal dataType As ReaderDataTypes, ByVal bufferSize As Integer)
            m_DataType = dataType
            m_BufferSize = bufferSize
        End Sub

        Public ReadOnly Property Text() As String
            Get
                Return m_Text
            End Get
        End Property

        Public ReadOnly Property Length() As Integer
            Get
                Return m_Text.Length
            End Get
        End Property

        Public ReadOnly Property Type() As DecoderTypes
            Get
                Return m_Type
            End Get
        End Property

        Public ReadOnly Property Result() As Results
            Get
                Return m_Result
            End Get
        End Property

        Public ReadOnly Property IsPending() As Boolean
            Get
                Return m_IsPending
            End Get
        End Property

        Public ReadOnly Property TimeStamp() As DateTime
            Get
                Return m_TimeStamp
            End Get
        End Property

        Public ReadOnly Property ReaderDataType() As ReaderDataTypes
            Get
                Return m_DataType
            End Get
        End Property

        Friend Sub MarkPending()
            m_Text = ""
            m_Type = DecoderTypes.UNKNOWN
            m_Result = Results.E_PENDING
            m_IsPending = True
        End Sub

        Friend Sub Complete(ByVal text As String, ByVal type As DecoderTypes)
            If m_BufferSize > 0 AndAlso text.Length > m_BufferSize Then text = text.Substring(0, m_BufferSize)
            m_Text = text
            m_Type = type
            m_TimeStamp = DateTime.Now
            m_Result = Results.SUCCESS
            m_IsPending = False
        End Sub

        Friend Sub Cancel()
            m_Result = Results.CANCELED
            m_IsPending = False
        End Sub

        ''' <summary>The decoded text, as the program uses it for 1D reads.</summary>
        Public Overrides Function ToString() As String
            Return m_Text
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Reader.Info</summary>
    Public Class ReaderInfo
        Friend m_IsEnabled As Boolean

        Public ReadOnly Property IsEnabled() As Boolean
            Get
                Return m_IsEnabled
            End Get
        End Property

        ''' <summary>Scans are real (fed from outside), not the SDK's simulation.</summary>
        Public ReadOnly Property IsSimulating() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>Reader.Actions</summary>
    Public Class ReaderActions
        Private ReadOnly m_Reader As Reader

        Friend Sub New(ByVal owner As Reader)
            m_Reader = owner
        End Sub

        Public Sub Enable()
            m_Reader.CheckAlive()
            m_Reader.Info.m_IsEnabled = True
        End Sub

        Public Sub Disable()
            Flush()
            m_Reader.Info.m_IsEnabled = False
        End Sub

        ''' <summary>Queues a read; it completes with the next scan.</summary>
        Public Sub Read(ByVal data As ReaderData)
            m_Reader.CheckAlive()
            If data Is Nothing Then Throw New ArgumentNullException("data")
            If Not m_Reader.Info.IsEnabled Then Throw New InvalidOperationException("The reader is not enabled.")
            Reader.QueueRead(m_Reader, data)
        End Sub

        ''' <summary>Cancels this reader's queued reads.</summary>
        Public Sub Flush()
            Reader.FlushReads(m_Reader)
        End Sub

        ''' <summary>No label is in front of a stand-in scan head, so the soft trigger reads nothing.</summary>
        Public Sub ToggleSoftTrigger()
        End Sub
    End Class

    ''' <summary>Reader.Parameters.Feedback.Success</summary>
    Public Class FeedbackSettings
        Public BeepTime As Integer
        Public BeepFrequency As Integer
        Public WaveFile As String = ""
    End Class

    ''' <summary>Reader.Parameters.Feedback</summary>
    Public Class ReaderFeedback
        Public ReadOnly Success As New FeedbackSettings
    End Class

    ''' <summary>Reader.Parameters</summary>
    Public Class ReaderParameters
        Public ReadOnly Feedback As New ReaderFeedback
    End Class

    ''' <summary>Settings of one decoder (recorded only; the stand-in does not enforce them).</summary>
    Public Class DecoderSettings
        Public MinimumLength As Integer
        Public MaximumLength As Integer
    End Class

    ''' <summary>Reader.Decoders</summary>
    Public Class ReaderDecoders
        Public ReadOnly CODABAR As New DecoderSettings
        Public ReadOnly CODE11 As New DecoderSettings
        Public ReadOnly CODE128 As New DecoderSettings
        Public ReadOnly CODE39 As New DecoderSettings
        Public ReadOnly CODE93 As New DecoderSettings
        Public ReadOnly D2OF5 As New DecoderSettings
        Public ReadOnly I2OF5 As New DecoderSettings
        Public ReadOnly MSI As New DecoderSettings
    End Class

    ''' <summary>The barcode reader.</summary>
    Public Class Reader
        Implements IDisposable

        Public Event ReadNotify As EventHandler

        Private ReadOnly m_Info As New ReaderInfo
        Private ReadOnly m_Actions As ReaderActions
        Private ReadOnly m_Parameters As New ReaderParameters
        Private ReadOnly m_Decoders As New ReaderDecoders
        Private ReadOnly m_Completed As New Queue(Of ReaderData)
        Private m_Disposed As Boolean

        Public Sub New()
            m_Actions = New ReaderActions(Me)
            StartWatching()
        End Sub

        Public ReadOnly Property Info() As ReaderInfo
            Get
                Return m_Info
            End Get
        End Property

        Public ReadOnly Property Actions() As ReaderActions
            Get
                Return m_Actions
            End Get
        End Property

        Public ReadOnly Property Parameters() As ReaderParameters
            Get
                Return m_Parameters
            End Get
        End Property

        Public ReadOnly Property Decoders() As ReaderDecoders
            Get
                Return m_Decoders
            End Get
        End Property

        ''' <summary>
        ''' The oldest completed read not yet fetched. With none, a ReaderData whose Result is
        ''' E_NO_DATA.
        ''' </summary>
        Public Function GetNextReaderData() As ReaderData
            SyncLock Gate
                If m_Completed.Count > 0 Then Return m_Completed.Dequeue()
            End SyncLock
            Return New ReaderData(ReaderDataTypes.Text, ReaderDataLengths.DefaultText)
        End Function

        Friend Sub CheckAlive()
            If m_Disposed Then Throw New ObjectDisposedException("Reader")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Disposed Then Return
            FlushReads(Me)
            m_Info.m_IsEnabled = False
            m_Disposed = True
        End Sub

        Private Sub RaiseReadNotify(ByVal state As Object)
            If m_Disposed Then Return
            RaiseEvent ReadNotify(Me, EventArgs.Empty)
        End Sub

        ' ---------------------------------------------------------------- shared scan queue

        Private Class QueuedRead
            Public Owner As Reader
            Public Data As ReaderData
            Public Context As SynchronizationContext
        End Class

        Private Class Scan
            Public Text As String
            Public Type As DecoderTypes
        End Class

        Private Shared ReadOnly Gate As New Object
        Private Shared ReadOnly QueuedReads As New List(Of QueuedRead)
        Private Shared ReadOnly WaitingScans As New Queue(Of Scan)

        Friend Shared Sub QueueRead(ByVal owner As Reader, ByVal data As ReaderData)
            Dim scan As Scan = Nothing
            Dim q As New QueuedRead
            q.Owner = owner
            q.Data = data
            q.Context = SynchronizationContext.Current
            SyncLock Gate
                If data.IsPending Then Return ' already queued
                data.MarkPending()
                If WaitingScans.Count > 0 Then
                    scan = WaitingScans.Dequeue()
                Else
                    QueuedReads.Add(q)
                End If
            End SyncLock
            ' A scan already waiting completes the read at once; the event is still posted, never
            ' raised inside Read.
            If scan IsNot Nothing Then CompleteRead(q, scan)
        End Sub

        Friend Shared Sub FlushReads(ByVal owner As Reader)
            SyncLock Gate
                For i As Integer = QueuedReads.Count - 1 To 0 Step -1
                    If QueuedReads(i).Owner Is owner Then
                        QueuedReads(i).Data.Cancel()
                        QueuedReads.RemoveAt(i)
                    End If
                Next
            End SyncLock
        End Sub

        Private Shared Sub CompleteRead(ByVal q As QueuedRead, ByVal scan As Scan)
            SyncLock Gate
                q.Data.Complete(scan.Text, scan.Type)
                q.Owner.m_Completed.Enqueue(q.Data)
            End SyncLock
            Dim raise As New SendOrPostCallback(AddressOf q.Owner.RaiseReadNotify)
            If q.Context IsNot Nothing Then
                q.Context.Post(raise, Nothing)
            Else
                ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf raise.Invoke))
            End If
        End Sub

        Private Shared Sub Deliver(ByVal scan As Scan)
            Dim q As QueuedRead = Nothing
            SyncLock Gate
                If QueuedReads.Count = 0 Then
                    WaitingScans.Enqueue(scan)
                    Return
                End If
                q = QueuedReads(0)
                QueuedReads.RemoveAt(0)
            End SyncLock
            CompleteRead(q, scan)
        End Sub

        ''' <summary>Delivers one scan of the given symbology; the text is taken as is.</summary>
        Public Shared Sub FeedScan(ByVal text As String, ByVal type As DecoderTypes)
            If text Is Nothing Then Throw New ArgumentNullException("text")
            Dim s As New Scan
            s.Text = text
            s.Type = type
            Deliver(s)
        End Sub

        ''' <summary>Delivers one CODE128 scan; the text is taken as is.</summary>
        Public Shared Sub FeedScan(ByVal text As String)
            FeedScan(text, DecoderTypes.CODE128)
        End Sub

        ''' <summary>Delivers one scan written as a line of the scan file ("PDF417:..." and escapes).</summary>
        Public Shared Sub FeedScanLine(ByVal line As String)
            Dim type As DecoderTypes = DecoderTypes.CODE128
            Dim text As String = ParseLine(line, type)
            FeedScan(text, type)
        End Sub

        ''' <summary>Drops scans fed while no read was queued.</summary>
        Public Shared Sub DiscardWaitingScans()
            SyncLock Gate
                WaitingScans.Clear()
            End SyncLock
        End Sub

        ''' <summary>Splits off an optional "DECODER:" prefix and turns the escapes into characters.</summary>
        Public Shared Function ParseLine(ByVal line As String, ByRef type As DecoderTypes) As String
            type = DecoderTypes.CODE128
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then
                Dim name As String = line.Substring(0, colon)
                For Each n As String In [Enum].GetNames(GetType(DecoderTypes))
                    If String.Equals(n, name, StringComparison.OrdinalIgnoreCase) Then
                        type = CType([Enum].Parse(GetType(DecoderTypes), n), DecoderTypes)
                        line = line.Substring(colon + 1)
                        Exit For
                    End If
                Next
            End If
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            While i < line.Length
                Dim c As Char = line(i)
                If c = "\"c AndAlso i + 1 < line.Length Then
                    Dim e As Char = line(i + 1)
                    Dim code As Integer
                    If (e = "x"c OrElse e = "X"c) AndAlso i + 3 < line.Length AndAlso _
                       Integer.TryParse(line.Substring(i + 2, 2), System.Globalization.NumberStyles.HexNumber, Nothing, code) Then
                        sb.Append(ChrW(code)) : i += 4 : Continue While
                    End If
                    Select Case e
                        Case "\"c : sb.Append("\"c) : i += 2 : Continue While
                        Case "r"c : sb.Append(ControlChars.Cr) : i += 2 : Continue While
                        Case "n"c : sb.Append(ControlChars.Lf) : i += 2 : Continue While
                        Case "t"c : sb.Append(ControlChars.Tab) : i += 2 : Continue While
                    End Select
                End If
                sb.Append(c)
                i += 1
            End While
            Return sb.ToString()
        End Function

        ' ---------------------------------------------------------------- scan file watching

        Private Shared WatchTimer As System.Threading.Timer
        Private Shared WatchOffset As Long
        Private Shared WatchBusy As Integer

        ''' <summary>The scan file: BARSCAN_SCANFILE, or /tmp/barscan/scans.txt.</summary>
        Public Shared ReadOnly Property ScanFilePath() As String
            Get
                Dim p As String = Environment.GetEnvironmentVariable("BARSCAN_SCANFILE")
                If String.IsNullOrEmpty(p) Then p = "/tmp/barscan/scans.txt"
                Return p
            End Get
        End Property

        ' From the first Reader on, lines appended to the scan file are scans (older content is
        ' not replayed).
        Private Shared Sub StartWatching()
            SyncLock Gate
                If WatchTimer IsNot Nothing Then Return
                Dim p As String = ScanFilePath
                Try
                    Dim dir As String = Path.GetDirectoryName(p)
                    If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
                    WatchOffset = If(File.Exists(p), New FileInfo(p).Length, 0L)
                Catch ex As Exception
                    WatchOffset = 0
                End Try
                WatchTimer = New System.Threading.Timer(AddressOf PollScanFile, Nothing, 100, 100)
            End SyncLock
        End Sub

        Private Shared Sub PollScanFile(ByVal state As Object)
            If Interlocked.Exchange(WatchBusy, 1) = 1 Then Return
            Try
                Dim p As String = ScanFilePath
                If Not File.Exists(p) Then
                    WatchOffset = 0
                    Return
                End If
                Dim bytes() As Byte
                Using fs As New FileStream(p, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    If fs.Length < WatchOffset Then WatchOffset = 0 ' truncated or replaced
                    If fs.Length = WatchOffset Then Return
                    fs.Seek(WatchOffset, SeekOrigin.Begin)
                    ReDim bytes(CInt(fs.Length - WatchOffset) - 1)
                    Dim got As Integer = 0
                    While got < bytes.Length
                        Dim n As Integer = fs.Read(bytes, got, bytes.Length - got)
                        If n <= 0 Then Exit While
                        got += n
                    End While
                    If got < bytes.Length Then ReDim Preserve bytes(got - 1)
                End Using
                ' Only whole lines count; a line still being written waits for its newline.
                Dim last As Integer = Array.LastIndexOf(bytes, CByte(10))
                If last < 0 Then Return
                WatchOffset += last + 1
                Dim chunk As String = Encoding.UTF8.GetString(bytes, 0, last + 1)
                For Each line As String In chunk.Split(ControlChars.Lf)
                    line = line.TrimEnd(ControlChars.Cr)
                    If line.Length > 0 Then FeedScanLine(line)
                Next
            Catch ex As Exception
                ' the file is retried on the next tick
            Finally
                Interlocked.Exchange(WatchBusy, 0)
            End Try
        End Sub

    End Class

End Namespace
