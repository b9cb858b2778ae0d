' Stands in for the PC side of Bar|Scan sync: the desktop program the handheld connects to over TCP.
'
' Usage: PcServer.exe <configFolder> <receivedFolder> [port]     (port 10200 by default)
'
' The protocol is the one the handheld speaks in frmMain.3.vb/.4.vb/.5.vb (Send, RqstFile, SendFile,
' StreamToBuffer, DownloadData). Everything is plain ASCII, with no lengths and no acknowledgements:
'   handheld -> <!--rdrintro-->CreateRdrIntro() XML<!--/rdrintro-->         stored as rdrintro.xml
'   handheld -> <!--id-->                  one request; the handheld then reads until the reply ends
'   server   -> <!--id-->file<!--/id-->    an empty payload means "no such file" (the handheld deletes
'                                          its copy and carries on: success)
'   handheld -> <!--rdrfile-->bsTransa.xml<!--/rdrfile-->                   stored as bsTransa.xml
'   either   -> <!--/bscanxfer-->          abandons the transfer in progress
' The session ends when the handheld closes the connection (it does so right after its last request
' or upload). The licence request (rdifile) is always refused with an empty payload.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module PcServer
    ' Latin-1 turns each byte into one character and back, so payloads pass through unchanged.
    Private ReadOnly Enc As Encoding = Encoding.GetEncoding(28591)
    Private Const AbortToken As String = "<!--/bscanxfer-->"
    ' The handheld reads at most 2049 bytes at a time (StreamToBuffer's buffer(2048)).
    Private Const HandheldReadSize As Integer = 2049

    ' Request id -> the configuration file that answers it. The names are those the handheld keeps
    ' the files under in its card folder (it saves each reply as "new" + name, see GlobalVars.Vb).
    Private ReadOnly ReplyFiles As New Dictionary(Of String, String) From {
        {"readersettings", "RdrSettings.txt"},
        {"bslookupsv2info", "bslookupsv2info.txt"},
        {"bslookupsv2", "bslookupsv2.txt"},
        {"bslookupscsv", "bslookups.txt"},
        {"uploadinfo", "UploadInfo.xml"},
        {"bscondcsv", "bsCond.txt"},
        {"bsstatcsv", "bsStat.txt"},
        {"bsorgcsv", "bsOrg.txt"},
        {"bscatalogcsv", "bscatlog.txt"},
        {"bsloccsv", "bsLoc.txt"},
        {"bsownercsv", "bsOwner.txt"},
        {"readertagfields", "RdrTagFields.txt"},
        {"readertakfields", "RdrTakFields.txt"},
        {"bswoxml", "bswoxml.txt"},
        {"bshrules", "bsHrules.xml"}}

    Private ConfigFolder As String
    Private ReceivedFolder As String

    Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 10200
        If args.Length < 2 OrElse args.Length > 3 OrElse
           (args.Length = 3 AndAlso Not (Integer.TryParse(args(2), port) AndAlso port > 0 AndAlso port < 65536)) Then
            Console.Error.WriteLine("usage: PcServer.exe <configFolder> <receivedFolder> [port]")
            Return 2
        End If
        ConfigFolder = Path.GetFullPath(args(0))
        ReceivedFolder = Path.GetFullPath(args(1))
        If Not Directory.Exists(ConfigFolder) Then
            Console.Error.WriteLine("configuration folder not found: " & ConfigFolder)
            Return 2
        End If
        Directory.CreateDirectory(ReceivedFolder)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log("listening on 127.0.0.1:" & port & "; config " & ConfigFolder & "; received " & ReceivedFolder)
        Do
            ' One handheld at a time; the next one waits in the listen queue.
            Using client As TcpClient = listener.AcceptTcpClient()
                Log("session start (" & client.Client.RemoteEndPoint.ToString() & ")")
                Try
                    RunSession(client)
                Catch ex As Exception
                    Log("session failed: " & ex.Message)
                End Try
            End Using
        Loop
    End Function

    Private Sub RunSession(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        client.NoDelay = True
        stream.ReadTimeout = 120000
        Dim pending As New StringBuilder()
        Dim openFrame As String = Nothing   ' id of the upload frame being received, if any
        Dim buf(8191) As Byte
        Do
            Dim n As Integer
            Try
                n = stream.Read(buf, 0, buf.Length)
            Catch ex As IOException
                Log("no data for 120 seconds; dropping the connection")
                Exit Do
            End Try
            If n = 0 Then Exit Do
            pending.Append(Enc.GetString(buf, 0, n))
            openFrame = ProcessPending(pending, openFrame, stream)
        Loop
        If openFrame IsNot Nothing Then Log("connection closed inside <!--" & openFrame & "-->; partial data discarded")
        Log("session end (handheld closed the connection)")
    End Sub

    ' Handles every complete token or frame in pending and returns the upload frame still open.
    Private Function ProcessPending(ByVal pending As StringBuilder, ByVal openFrame As String, ByVal stream As NetworkStream) As String
        Do
            Dim text As String = pending.ToString()
            If openFrame IsNot Nothing Then
                Dim closing As String = "<!--/" & openFrame & "-->"
                Dim stopAt As Integer = text.IndexOf(closing, StringComparison.OrdinalIgnoreCase)
                Dim abortAt As Integer = text.IndexOf(AbortToken, StringComparison.OrdinalIgnoreCase)
                If abortAt >= 0 AndAlso (stopAt < 0 OrElse abortAt < stopAt) Then
                    Log("handheld aborted (" & AbortToken & ") inside <!--" & openFrame & "-->; discarded")
                    pending.Remove(0, abortAt + AbortToken.Length)
                    openFrame = Nothing
                    Continue Do
                End If
                If stopAt < 0 Then Return openFrame
                Store(openFrame, Enc.GetBytes(text.Substring(0, stopAt)))
                pending.Remove(0, stopAt + closing.Length)
                openFrame = Nothing
            Else
                Dim start As Integer = text.IndexOf("<!--", StringComparison.Ordinal)
                If start < 0 Then
                    ' Keep a possible "<!-" split at the end; anything else is noise.
                    If text.Length > 3 Then
                        Log("ignored " & (text.Length - 3) & " stray bytes")
                        pending.Remove(0, text.Length - 3)
                    End If
                    Return Nothing
                End If
                Dim close As Integer = text.IndexOf("-->", start + 4, StringComparison.Ordinal)
                If close < 0 Then Return Nothing
                If start > 0 Then Log("ignored " & start & " stray bytes")
                Dim token As String = text.Substring(start + 4, close - start - 4).Trim().ToLowerInvariant()
                pending.Remove(0, close + 3)
                If token = "/bscanxfer" Then
                    Log("handheld aborted the transfer (" & AbortToken & ")")
                ElseIf token.StartsWith("/") Then
                    Log("ignored stray <!--" & token & "-->")
                ElseIf token = "rdrintro" OrElse token = "rdrfile" Then
                    openFrame = token
                Else
                    Answer(token, stream)
                End If
            End If
        Loop
    End Function

    ' Saves an upload frame in the received folder.
    Private Sub Store(ByVal id As String, ByVal payload As Byte())
        If id = "rdrintro" Then
            File.WriteAllBytes(Path.Combine(ReceivedFolder, "rdrintro.xml"), payload)
            Log("intro received (" & payload.Length & " bytes) -> rdrintro.xml; device id '" & Between(Enc.GetString(payload), "<id>", "</id>") & "'")
        Else
            Dim stamped As String = "bsTransa_" & DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim n As Integer = 1
            While File.Exists(Path.Combine(ReceivedFolder, stamped & If(n = 1, "", "_" & n) & ".xml"))
                n += 1
            End While
            stamped &= If(n = 1, "", "_" & n) & ".xml"
            File.WriteAllBytes(Path.Combine(ReceivedFolder, "bsTransa.xml"), payload)
            File.WriteAllBytes(Path.Combine(ReceivedFolder, stamped), payload)
            Log("handheld data received (" & payload.Length & " bytes) -> bsTransa.xml, " & stamped)
        End If
    End Sub

    ' Replies to one request.
    Private Sub Answer(ByVal id As String, ByVal stream As NetworkStream)
        Dim payload As Byte() = New Byte() {}
        Dim fileName As String = Nothing
        Try
            If id = "rdifile" Then
                Log("request rdifile -> refused: no licence is ever issued (empty reply)")
            ElseIf ReplyFiles.TryGetValue(id, fileName) Then
                Dim found As String = ConfigFile(fileName)
                If found IsNot Nothing Then payload = File.ReadAllBytes(found)
                If id = "bslookupsv2info" AndAlso found IsNot Nothing Then payload = WithV2FileSize(payload)
                If found Is Nothing Then
                    Log("request " & id & " -> no " & fileName & " (empty reply)")
                ElseIf payload.Length = 0 Then
                    Log("request " & id & " -> " & fileName & " (empty reply)")
                Else
                    Log("request " & id & " -> " & fileName & " (" & payload.Length & " bytes)")
                End If
            Else
                Log("request " & id & " -> unknown request (empty reply)")
            End If
        Catch ex As Exception
            Log("request " & id & " -> cannot read " & fileName & ": " & ex.Message & "; aborting with " & AbortToken)
            Write(stream, Enc.GetBytes(AbortToken))
            Return
        End Try
        SendFrame(stream, id, payload)
    End Sub

    ' The handheld gets the size of bslookupsv2.txt from <filesize> in the info reply and then waits
    ' for exactly <filesize> + 37 bytes of bslookupsv2: "<!--bslookupsv2-->" (18) + file +
    ' "<!--/bslookupsv2-->" (19), stored raw. The announced size is made the file's real size; with
    ' no bslookupsv2.txt the info goes out empty, so the handheld falls back to standard lookups.
    Private Function WithV2FileSize(ByVal info As Byte()) As Byte()
        Dim v2 As String = ConfigFile("bslookupsv2.txt")
        If v2 Is Nothing Then
            Log("  no bslookupsv2.txt: bslookupsv2info sent empty")
            Return New Byte() {}
        End If
        Dim text As String = Enc.GetString(info)
        Dim a As Integer = text.IndexOf("<filesize>", StringComparison.Ordinal)
        Dim b As Integer = text.IndexOf("</filesize>", StringComparison.Ordinal)
        If a < 0 OrElse b < a Then Return info
        Return Enc.GetBytes(text.Substring(0, a + 10) & New FileInfo(v2).Length.ToString() & text.Substring(b))
    End Function

    Private Sub SendFrame(ByVal stream As NetworkStream, ByVal id As String, ByVal payload As Byte())
        Dim head As Byte() = Enc.GetBytes("<!--" & id & "-->")
        Dim tail As Byte() = Enc.GetBytes("<!--/" & id & "-->")
        Dim text As String = Enc.GetString(payload)
        If text.IndexOf(Enc.GetString(tail), StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           text.IndexOf(AbortToken, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Log("  warning: the payload contains a protocol token; the handheld will cut it short")
        End If
        Dim whole As New List(Of Byte)(head.Length + payload.Length + tail.Length)
        whole.AddRange(head)
        whole.AddRange(payload)
        If id = "bslookupsv2" OrElse whole.Count + tail.Length <= HandheldReadSize Then
            ' bslookupsv2 is read raw by byte count; a small frame arrives in one handheld read.
            whole.AddRange(tail)
            Write(stream, whole.ToArray())
        Else
            ' A larger frame is read in pieces, and the handheld mishandles a closing token split
            ' between two reads. It is therefore sent after the payload has been drained.
            Write(stream, whole.ToArray())
            Thread.Sleep(250)
            Write(stream, tail)
        End If
        If id = "bslookupsv2" Then Log("  bslookupsv2 sent raw: " & payload.Length & " + 37 = " & whole.Count & " bytes")
    End Sub

    Private Sub Write(ByVal stream As NetworkStream, ByVal bytes As Byte())
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    ' Finds a configuration file by name, ignoring case (the PC side came from Windows).
    Private Function ConfigFile(ByVal name As String) As String
        Dim exact As String = Path.Combine(ConfigFolder, name)
        If File.Exists(exact) Then Return exact
        For Each f As String In Directory.GetFiles(ConfigFolder)
            If String.Equals(Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
        Next
        Return Nothing
    End Function

    Private Function Between(ByVal text As String, ByVal a As String, ByVal b As String) As String
        Dim i As Integer = text.IndexOf(a, StringComparison.Ordinal)
        If i < 0 Then Return ""
        Dim j As Integer = text.IndexOf(b, i + a.Length, StringComparison.Ordinal)
        If j < 0 Then Return ""
        Return text.Substring(i + a.Length, j - i - a.Length)
    End Function

    Private Sub Log(ByVal message As String)
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & message)
    End Sub
End Module
