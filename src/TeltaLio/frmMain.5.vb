Imports InTheHand.WindowsMobile.PocketOutlook
Imports System.Data
Imports Symbol.Barcode
Imports Symbol
Imports Microsoft.WindowsMobile
Imports Microsoft.WindowsCE
Imports Microsoft.WindowsCE.Forms
Imports System.IO
Imports System.net
Imports System.net.Sockets
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.text
Namespace TeltaLio
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "


#End Region


#Region "Methods "

    ''' <summary>
    ''' Frames the payload as ASCII text between an opening marker "&lt;!--FileID--&gt;" and a
    ''' closing marker "&lt;!--/FileID--&gt;". For example, FileID "tags" sends "&lt;!--tags--&gt;",
    ''' then the bytes, then "&lt;!--/tags--&gt;". The payload is either the string itself or the
    ''' contents of the named file. Errors are reported in a message box and return False. A missing
    ''' file returns True, so a caller treats "nothing to send" as success.
    ''' </summary>
    Public Function SendFile(ByVal tcpStream As NetworkStream, _
          ByVal ContentsOrFilename As String, _
          ByVal ServerIP As IPAddress, _
          ByVal FileID As String, _
          ByVal ContentsIsString As Boolean, _
          ByVal FileDesc As String) As Boolean
        ' Declaring buff(1024) gives 1025 elements, so each file read moves up to 1025 bytes.
        Dim strSend As String = "" : Dim buff(1024) As Byte
        Dim fsTrans As FileStream = Nothing : Dim bEndofFile As Boolean = True
        Dim iNumRead As Integer : Dim iNumSent As Integer = 0 : Dim bSuccess As Boolean
        Dim buffSend() As Byte
        Dim ex1 As ArgumentNullException
        Dim ex2 As IOException
        Dim ex3 As ObjectDisposedException
        Dim ex4 As Exception

        ' Clearing the cancel flag here stops an abort left over from an earlier transfer from
        ' cancelling the next StreamToBuffer wait.
        bSuccess = True : CancelFileRetrieval = False
        fsTrans = Nothing
        If Not ContentsIsString Then
            SetStatus("Opening " & FileDesc & " file")
            If Not File.Exists(ContentsOrFilename) Then
                bsMsgBox(Me, 53, "No " & FileDesc & " to send.") : Return True
            End If
            ' FileShare.None keeps other writers out of the file for the whole send. The stream is
            ' closed after the Try block.
            Try : fsTrans = New BsFileStream(Main.FsTracker, ContentsOrFilename, FileMode.Open, FileAccess.Read, FileShare.None)
            Catch ex As Exception : bsMsgBox(Me, 54, "Can't open " & FileDesc & " file [" & ContentsOrFilename & "] to send. " & vbCrLf & ex.Message, MsgBoxStyle.Critical) : bSuccess = False : Return bSuccess
            End Try
        End If
        SetStatus("Sending " & FileDesc & " to " & ServerIP.ToString())
        Try
            If ContentsIsString Then
                ' For string contents the range is the character count. ASCII encoding turns each
                ' character into one byte, so the bar ends exactly at Maximum.
                ProgressBar1.Maximum = Len(ContentsOrFilename)
            Else
                ProgressBar1.Maximum = fsTrans.Length
            End If
            ProgressBar1.Minimum = 0 : ProgressBar1.Value = 0 : ProgressBar1.Visible = True
            buffSend = System.Text.Encoding.ASCII.GetBytes("<!--" & FileID & "-->")
            TcpStreamWrite(tcpStream, buffSend, 0, buffSend.Length)
            Array.Clear(buff, 0, buff.Length) : iNumSent = 0
            If ContentsIsString Then
                iNumRead = Len(ContentsOrFilename)
                buffSend = System.Text.Encoding.ASCII.GetBytes(ContentsOrFilename)
                TcpStreamWrite(tcpStream, buffSend, 0, buffSend.Length)
                iNumSent = iNumSent + iNumRead : ProgressBar1.Value = iNumSent
            Else
                ' The loop reads until Read returns 0. A 2500-byte file goes out as chunks of
                ' 1025, 1025 and 450 bytes, and the bar is moved after each one.
                Do
                    iNumRead = fsTrans.Read(buff, 0, buff.Length())
                    If iNumRead > 0 Then
                        TcpStreamWrite(tcpStream, buff, 0, iNumRead)
                        ' bEndofFile turns False after the first chunk. The IOException handler
                        ' uses it to tell a failure before any file data went out from one in
                        ' mid-transfer.
                        bEndofFile = False : iNumSent = iNumSent + iNumRead : ProgressBar1.Value = iNumSent
                    Else : Exit Do
                    End If
                Loop
            End If
            ' The closing marker is written only when no exception occurred, so the receiver never
            ' sees a properly closed block after a failed send.
            buffSend = System.Text.Encoding.ASCII.GetBytes("<!--/" & FileID & "-->")
            TcpStreamWrite(tcpStream, buffSend, 0, buffSend.Length)
        Catch ex1
            bsMsgBox(Me, 55, "SYNCH interrupted. " & vbCrLf & ex1.Message, MsgBoxStyle.Critical) : bSuccess = False
        Catch ex2
            ' An IOException before any file data was sent (always the case for string contents)
            ' gets the "check the PC side" message. A later one is reported as an interrupted
            ' transfer.
            If bEndofFile Then : bsMsgBox(Me, 56, "Check Bar|Scan® on your PC. Make sure you have dismissed the last upload notice by clicking on the 'Ok' button then try again. If this is not the problem, note the following description: " & vbCrLf & ex2.Message, MsgBoxStyle.Critical)
            Else : bsMsgBox(Me, 57, "SYNCH interrupted. " & vbCrLf & ex2.Message, MsgBoxStyle.Critical)
            End If : bSuccess = False
        Catch ex3
            bsMsgBox(Me, 58, "SYNCH interrupted. " & vbCrLf & ex3.Message, MsgBoxStyle.Critical) : bSuccess = False
        Catch ex4
            bsMsgBox(Me, 59, "SYNCH interrupted. " & vbCrLf & ex4.Message, MsgBoxStyle.Critical) : bSuccess = False
        End Try
        ' Every Catch swallows its exception, so execution always reaches this point, and a file
        ' opened above is closed whether or not the send succeeded.
        If Not ContentsIsString Then
            SetStatus("Closing " & FileDesc & " file")
            fsTrans.Flush() : fsTrans.Close() : fsTrans = Nothing
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Lays the controls out top to bottom inside r1: logo centred at the top, then the count
    ''' label, then the licence label. The progress bar sits against the bottom margin, and the
    ''' status label stretches to fill the gap between the licence label and the progress bar. Call
    ''' it again after the form bounds change.
    ''' </summary>
    Public Sub SetOrientation()


        Dim iMargin As Integer = 5
        Dim MenuHeight As Integer = SystemInformation.MenuHeight
        Dim lblNumWidth As Integer
        Dim lblNumLeft As Integer, lblNumRight As Integer

        Dim r1 As Rectangle

        Me.Bounds = Main.PanelBounds(Me, InpPanelMain)
        Dim workingRectangle As Rectangle
        workingRectangle = Me.ClientRectangle


        Dim ToolbarHeight As Integer = SystemInformation.MenuHeight

        ' On a Pocket PC platform the whole client area is used. Otherwise r1 starts one menu
        ' height down and loses two menu heights in total. With a 268-pixel client height and a
        ' 26-pixel menu, that leaves 216 pixels starting at y=26.
        If LCase(Symbol.Win32.PlatformType) = "pocketpc" Then
            r1 = New Rectangle(workingRectangle.X, workingRectangle.Y, workingRectangle.Width, workingRectangle.Height)
        Else
            r1 = New Rectangle(workingRectangle.X, workingRectangle.Y + MenuHeight, workingRectangle.Width, workingRectangle.Height - MenuHeight - ToolbarHeight)
        End If


        ' A taller than wide area (portrait) gets a 20-pixel progress bar, and landscape gets 10
        ' pixels.
        If r1.Height > r1.Width Then
            lbLicense.Height = 32
            ProgressBar1.Height = 20
        Else
            lbLicense.Height = 32
            ProgressBar1.Height = 10
        End If

        ' Integer division is not used here, so the Double result is rounded on conversion. A
        ' 240-pixel width and a 100-pixel logo give a left edge of 70.
        pbLogo.Location = New Point((r1.Width - pbLogo.Width) / 2, r1.Top)
        lblNumWidth = r1.Width - iMargin - iMargin : lblNumLeft = iMargin : lblNumRight = r1.Width - iMargin
        lbNumScanned.Bounds = New Rectangle(lblNumLeft, pbLogo.Bottom + 1, lblNumWidth, lbNumScanned.Height)
        ReSizePerFont(lbNumScanned)
        lbLicense.Bounds = New Rectangle(lblNumLeft, lbNumScanned.Bottom + 1, lblNumWidth, lbLicense.Height)
        ReSizePerFont(lbLicense)

        ProgressBar1.Bounds = New Rectangle(lblNumLeft, r1.Bottom - iMargin - ProgressBar1.Height - 1, lblNumWidth, ProgressBar1.Height)
        ' The height is whatever remains between the licence label and the progress bar, minus 2
        ' pixels of spacing, so this line must run after both of those controls are placed.
        lbSendStatus.Bounds = New Rectangle(lblNumLeft, lbLicense.Bottom + 1, lblNumWidth, ProgressBar1.Top - lbLicense.Bottom - 2)

        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Builds the count summary from gv.bsTransa and gv.bsWm and shows it here and on the splash
    ''' form if one exists. A null table counts as zero.
    ''' </summary>
    Sub SetTagTakeLabel()
        Dim oTagCount_ As Object : Dim iTagsScanned As Integer = 0
        Dim iTakesScanned As Integer = 0 : Dim lbNumScannedText As String : Dim iWMsComplete As Integer = 0 : Dim iWMs As Integer = 0
        Dim iTotalAssets As Integer

        If gv.bsTransa Is Nothing Then
        Else

            ' Compute returns an object. An empty ToString (the DBNull case) is treated as zero
            ' before CInt runs.
            oTagCount_ = gv.bsTransa.Compute("Count(tr_tagtak)", "tr_tagtak='TAG'")

            If oTagCount_.ToString.Length = 0 Then
                iTagsScanned = 0
            Else
                iTagsScanned = CInt(oTagCount_.ToString())
            End If
            ' Every row that is not 'TAG' counts as a take. With 10 rows of which 4 are TAG, this
            ' gives Takes 6, so #Assets always equals the total row count.
            iTakesScanned = gv.bsTransa.Rows.Count - iTagsScanned

        End If


        If gv.bsWm Is Nothing OrElse gv.bsWm.Rows.Count = 0 Then
            iWMs = 0
        Else
            iWMs = gv.bsWm.Rows.Count

            Dim oWMCount_ As Object
            ' Counts work-order rows whose complete column is true. With 5 orders and 2 complete,
            ' the second line reads "Completed Orders:2/5".
            oWMCount_ = gv.bsWm.Compute("Count(l_movenum)", "complete=true")
            If oWMCount_.ToString.Length = 0 Then
                iWMsComplete = 0
            Else
                iWMsComplete = CInt(oWMCount_.ToString())
            End If

        End If
        iTotalAssets = iTagsScanned + iTakesScanned
        lbNumScannedText = "#Assets:" & iTotalAssets & "   Tags:" & iTagsScanned & "   Takes:" & iTakesScanned

        ' The work-order line appears only when there are work-order rows.
        If iWMs > 0 Then
            lbNumScannedText &= vbCrLf & "Completed Orders:" & iWMsComplete & "/" & iWMs
        End If

        lbNumScanned.Text = lbNumScannedText
        If Not gv.fSplash Is Nothing Then : gv.fSplash.lbNumScanned.Text = lbNumScanned.Text : gv.fSplash.lbNumScanned.Refresh()
        End If
        lbNumScanned.Refresh()
    End Sub

    ''' <summary>
    ''' The overloads chain down to the three-argument form, with defaults of no progress increment
    ''' and no work-order menu update.
    ''' </summary>
    Sub SetStatus(ByVal newstatus As String)
        SetStatus(newstatus, 0)
    End Sub
    Sub SetStatus(ByVal newstatus As String, ByVal AddToProgressBar As Integer)
        SetStatus(newstatus, AddToProgressBar, False)
    End Sub
    Sub SetStatus(ByVal newstatus As String, ByVal AddToProgressBar As Integer, ByVal SetWoMnu As Boolean)
        ' An empty status falls back to the current configuration name, or to blank if that is
        ' empty too.
        If String.IsNullOrEmpty(newstatus) Then
            If String.IsNullOrEmpty(gv.CurrentConfigName) Then
                newstatus = ""
            Else
                newstatus = gv.CurrentConfigName
            End If
        End If
        Me.lbSendStatus.Text = newstatus
        Me.lbSendStatus.Refresh()

        Me.Refresh()


        ' AddToProgressBar is relative to the current value. Callers must keep the sum within
        ' Maximum, because ProgressBar rejects values outside its range.
        If ProgressBar1.Visible = True And AddToProgressBar <> 0 Then
            ProgressBar1.Value = ProgressBar1.Value + AddToProgressBar
        End If

        'menu settings
        mnuTag.Enabled = gv.NumTagFields > 0
        mnuTake.Enabled = gv.NumTakeFields > 0

        ' Tag and Take stay enabled when field definitions exist, or else when the work-order
        ' dataset carries a non-empty "tagprompts" or "takeprompts" table.
        If mnuTag.Enabled = False AndAlso Not gv.dsWM Is Nothing Then
            mnuTag.Enabled = (gv.dsWM.Tables.Contains("tagprompts") AndAlso gv.dsWM.Tables("tagprompts").Rows.Count > 0)
        End If
        If mnuTake.Enabled = False AndAlso Not gv.dsWM Is Nothing Then
            mnuTake.Enabled = (gv.dsWM.Tables.Contains("takeprompts") AndAlso gv.dsWM.Tables("takeprompts").Rows.Count > 0)
        End If

        'work order menu settings
        If SetWoMnu Then

            ' The Work menu exists only while work-order data is loaded.
            If gv.bsWm Is Nothing Then
                If mnuMain.MenuItems.Contains(mnuWork) Then
                    mnuMain.MenuItems.Remove(mnuWork)
                End If
            Else
                If Not mnuMain.MenuItems.Contains(mnuWork) Then
                    ' Tools is removed and added back so that Work is always placed before Tools
                    ' in the menu bar.
                    mnuMain.MenuItems.Remove(mnuTools) : mnuMain.MenuItems.Add(mnuWork) : mnuMain.MenuItems.Add(mnuTools)
                End If
                mnuWork.Enabled = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Polls the stream without blocking and appends the received text to StreamBuffer until a
    ''' token decides the result. The text between StartToken and StopToken gives StopFound. The
    ''' text after StartToken gives StartFound. The transfer-end marker gives CanceledByServer. Any
    ''' other outcome ends the loop through cancel, timeout or error.
    ''' </summary>
    Public Function StreamToBuffer(ByVal tcpStream As NetworkStream, _
        ByRef buf As String, _
        ByVal StartToken As String, _
        ByVal StopToken As String, _
        ByVal TimeOut As Integer, _
        ByVal StatusMsg As String, _
        ByVal FileType As GlobalVars.CustomPopupType) As StreamReadStatus

        '=================<LOGIC>=================
        ' Fill the buffer until:
        ' 1. you get the stopToken or 
        ' 2. you get the starttoken and
        '    then 'yield' the data to the caller  
        '=================</LOGIC>=================

        Dim stoppedBy As TimeSpan
        Dim tcperror As String = Nothing
        Dim StartTokenv2 As String = "<!--File:"
        Dim StartIndexv2 As Integer
        Dim EndTokenV2 As String = "<!--/File:"
        Dim GotFilev2 As Integer, EndingQuotev2 As String = "-->"
        Dim GotEndingQuotev2 As Integer
        Dim GotEndToken As Integer, EndToken2 As String = "-->"
        ' Declaring buffer(2048) gives 2049 bytes, which matches the size TcpStreamRead allocates.
        Dim buffer(2048) As Byte
        Dim StatusMsgModified As String
        Dim numBytesRead As Integer
        Dim index2 As Integer
        Dim index As Integer
        Dim index3 As Integer
        Dim tmpStatus As String
        Dim StartTime As Date = Now : Dim srsReturn As StreamReadStatus
        tmpStatus = "" : Dim tmpStatuslast As String = ""
        If StatusMsg.EndsWith(".") Then
            StatusMsgModified = StatusMsg
        Else
            StatusMsgModified = StatusMsg & "."
        End If

        numBytesRead = 0 : tcperror = Nothing
        Do
            ' Pumping events on every pass keeps the UI responsive, so a cancel tap can set
            ' CancelFileRetrieval while this loop runs.
            System.Windows.Forms.Application.DoEvents()
            If Me.CancelFileRetrieval = True Then : bsMsgBox(Me, 60, "File transfer cancelled by User. Abandoning transfer.", MsgBoxStyle.Critical) : srsReturn = StreamReadStatus.CanceledByUser : Exit Do
            End If

            Try
                ' Read is called only when DataAvailable is True, so the loop never blocks and the
                ' timeout and cancel checks keep running.
                If tcpStream.DataAvailable Then
                    If buffer.Length < 2048 Then
                        buffer = New [Byte](2048) {}
                    Else
                        System.Array.Clear(buffer, 0, buffer.Length)
                    End If
                    numBytesRead = Me.TcpStreamRead(tcpStream, buffer)
                    ' StartTime is reset only when data arrives, so the timeout measures silence,
                    ' not total transfer time.
                    StartTime = Now
                Else
                    numBytesRead = 0

                End If
            Catch iodisp As System.ObjectDisposedException
                tcperror = iodisp.Message
            Catch ex As IO.IOException
                tcperror = ex.Message
            Catch exsocket As System.Net.Sockets.SocketException
                tcperror = exsocket.Message
            Catch xcp As Exception
                tcperror = xcp.Message
            End Try


            ' Any exception from the read ends the call with ErrorFound after a message box is
            ' shown.
            If Not tcperror Is Nothing Then
                bsMsgBox(Me, 61, tcperror, MsgBoxStyle.Critical) : srsReturn = StreamReadStatus.ErrorFound : Exit Do
            End If


            stoppedBy = Now.Subtract(StartTime)

            ' The seconds part of the idle time drives the waiting message. SetStatus is called
            ' only when the text changes, which avoids redrawing on every pass.
            If stoppedBy.Seconds > 5 Then
                tmpStatus = LTrim(StatusMsgModified & " Waiting " & stoppedBy.Seconds.ToString() & " seconds. Tap logo above to cancel...")
                If tmpStatus <> tmpStatuslast Then
                    SetStatus(tmpStatus) : tmpStatuslast = tmpStatus
                End If

            End If

            If stoppedBy.Seconds >= TimeOut Then
                bsMsgBox(Me, 62, "No Stream activity for " & TimeOut & " seconds. Abandoning transfer.", MsgBoxStyle.Critical) : srsReturn = StreamReadStatus.TimeOut : Exit Do
            End If


            If numBytesRead > 0 Then
                ' The bytes are decoded as ASCII and appended, so text from earlier reads and
                ' earlier calls is searched together with the new bytes.
                StreamBuffer &= New String(System.Text.Encoding.ASCII.GetChars(buffer, 0, numBytesRead))
            End If


            If StreamBuffer.Length > 0 Then
                index2 = InStr(StreamBuffer, StartToken, CompareMethod.Text)
                index = InStr(StreamBuffer, StopToken, CompareMethod.Text)
                index3 = InStr(StreamBuffer, "<!--/bscanxfer-->", CompareMethod.Text)
                If FileType = GlobalVars.CustomPopupType.V2 Then
                    StartIndexv2 = InStr(StreamBuffer, StartTokenv2, CompareMethod.Text)
                    GotFilev2 = InStr(StreamBuffer, EndTokenV2, CompareMethod.Text)
                    GotEndingQuotev2 = InStr(StreamBuffer, EndingQuotev2, CompareMethod.Text)
                    GotEndToken = InStr(StreamBuffer, EndToken2, CompareMethod.Text)
                End If

                ' The transfer-end marker is checked before either token, so it wins even when a
                ' start or stop token is also present.
                If index3 > 0 Then : srsReturn = StreamReadStatus.CanceledByServer : Exit Do
                End If



                ' InStr returns positions starting at 1, and 0 means not found.
                If index2 > 0 And index > 0 Then

                    If index2 < index Then
                        ' For StreamBuffer "abc<!--X-->def<!--/X-->", the start token sits at 4
                        ' and the stop token at 15. buf takes 3 characters from position 12,
                        ' giving "def", and StreamBuffer keeps only what follows position 23.
                        buf = Mid(StreamBuffer, index2 + StartToken.Length, index - index2 - StartToken.Length)
                        StreamBuffer = Mid(StreamBuffer, index + StopToken.Length)
                        srsReturn = StreamReadStatus.StopFound : Exit Do
                    Else
                        ' When a stop token comes before the start token, buf and StreamBuffer
                        ' both keep everything after the start token. Text before that point,
                        ' including the stop token, is dropped.
                        buf = Mid(StreamBuffer, index2 + StartToken.Length)
                        StreamBuffer = Mid(StreamBuffer, index2 + StartToken.Length)
                        srsReturn = StreamReadStatus.StartFound : Exit Do
                    End If
                ElseIf index2 > 0 Then

                    buf = Mid(StreamBuffer, index2 + StartToken.Length)
                    StreamBuffer = Mid(StreamBuffer, index2 + StartToken.Length)
                    srsReturn = StreamReadStatus.StartFound : Exit Do
                ElseIf index > 0 Then
                    ' With only a stop token, buf gets the text before it and StreamBuffer keeps
                    ' the text after it.
                    buf = Mid(StreamBuffer, 1, index - 1)
                    StreamBuffer = Mid(StreamBuffer, index + StopToken.Length)
                    srsReturn = StreamReadStatus.StopFound : Exit Do
                Else
                    ' Prepending the caller's previous buf lets the search find a stop token that
                    ' is split across the previous chunk and this one. The remaining start of the
                    ' token is then cut from StreamBuffer up to its first ">".
                    index2 = InStr(buf & StreamBuffer, StartToken, CompareMethod.Text)
                    index = InStr(buf & StreamBuffer, StopToken, CompareMethod.Text)
                    index3 = InStr(buf & StreamBuffer, "<!--/bscanxfer-->", CompareMethod.Text)
                    If index > 0 Then
                        Dim greaterindex As Integer = InStr(StreamBuffer, ">", CompareMethod.Text)
                        buf = Mid(StreamBuffer, 1, greaterindex)
                        StreamBuffer = Mid(StreamBuffer, greaterindex + 1)
                        srsReturn = StreamReadStatus.StopFound
                        Exit Do
                    ElseIf StreamBuffer.Length > 500 Then
                        buf = StreamBuffer : StreamBuffer = "" : srsReturn = StreamReadStatus.DataFound : Exit Do
                    End If
                End If
            End If
        Loop

        ' The progress total grows by whatever was returned in buf, including text that was passed
        ' back again on the StartFound path.
        If Not buf Is Nothing Then
            StreamBufferProgress = StreamBufferProgress + buf.Length
        End If
        Return srsReturn
    End Function

    ''' <summary>
    ''' buffer is ByRef so that a reallocation reaches the caller. The read is limited to the buffer
    ''' length, and the logged text covers only the bytes actually read.
    ''' </summary>
    Public Function TcpStreamRead(ByVal tcpStream As NetworkStream, ByRef buffer() As Byte) As Integer
        If buffer.Length < 2048 Then
            buffer = New [Byte](2048) {}
        End If
        Dim CountBytesRead As Integer = tcpStream.Read(buffer, 0, buffer.Length)
        PushStreamHis("Rcvd:" & New String(System.Text.Encoding.ASCII.GetChars(buffer, 0, CountBytesRead)))
        Return CountBytesRead
    End Function

    Public Sub TcpStreamWrite(ByVal tcpStream As NetworkStream, ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer)
        ' The data is logged before Write runs, so an attempted send appears in the history even
        ' when the write throws.
        PushStreamHis("Sent:" & New String(System.Text.Encoding.ASCII.GetChars(buffer, offset, size)))
        tcpStream.Write(buffer, offset, size)
    End Sub
    ''' <summary>
    ''' Timer callback. It drops a TcpClient that has not reported a connection, counts ticks
    ''' atomically in the shared state, and disposes its own timer once TimerCanceled is set.
    ''' </summary>
    Public Sub TimerTask(ByVal StateObj As Object)
        Dim tmpState As TimerStateClass
        tmpState = DirectCast(StateObj, TimerStateClass)
        If Not tClient Is Nothing AndAlso Not tClientConnected Then
            tClient.Close()
            tClient = Nothing
        End If
        Interlocked.Increment(tmpState.SomeValue)
        If tmpState.TimerCanceled Then
            tmpState.TimerReference.Dispose()
        End If
    End Sub
#End Region

    Private Sub mnuToolsExit_Click(sender As Object, e As System.EventArgs) Handles mnuToolsExit.Click
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Opens the modal Tag, Take or Service entry form and waits for it to close. It stores that
    ''' form's edit row for Tag or Take, and then disposes the form. If the prompt check fails or
    ''' any setup step throws, it returns early and the form is never shown.
    ''' </summary>
    Public Sub TagTakOp(ByVal opType As GlobalVars.TagOrTakeType)
        Dim frmInpt As frmInput3
        Dim sTagOrTakeType As String


        ' Any value other than Tag or Take is treated as Service, which sets the caption and the
        ' default transaction type "SERVICE".
        Select Case opType
            Case GlobalVars.TagOrTakeType.Tag : sTagOrTakeType = "Tag"
            Case GlobalVars.TagOrTakeType.Take : sTagOrTakeType = "Take"
            Case Else : sTagOrTakeType = "Service"
        End Select
        If Not OkToShowPrompts(False) Then : Exit Sub
        End If
        gv.LaunchCount += 1
        ' The incrementing launch counter gives each entry form a distinct ID.
        frmInpt = New frmInput3 : frmInpt.ID = gv.LaunchCount
        ' Initialising form
        '//////////////////
        Me.SuspendLayout()
        frmInpt.Text = "Bar|Scan®-" & sTagOrTakeType : frmInpt.OriginalGrdInputHeight = frmInpt.grdInput.Height : frmInpt.SetupGrid()
        ' StartingUp stays True while the table, row and column widths are built, and is set to
        ' False only just before ShowDialog.
        frmInpt.DefaultTagTakeValue = opType : frmInpt.grdInput.Height = Me.Bounds.Height : frmInpt.StartingUp = True : frmInpt.ExitMethod = GlobalVars.ExitSource.CloseBox
        Main.SetbsTransaDefaultValues(UCase(sTagOrTakeType))

        ' Building Tag Form Table
        '////////////////////////
        Try
            frmInpt.BuildTable(True)
        Catch ex As Exception
            bsMsgBox(Me, 63, "Problem building table. " & vbCrLf & ex.Message, MsgBoxStyle.Critical) : Me.ResumeLayout() : frmInpt.Dispose() : Exit Sub
        End Try

        ' Loading new Data Row
        '/////////////////////
        Try
            frmInpt.LoadRow(-1, False, False)

        Catch ex As Exception
            bsMsgBox(Me, 64, "Problem Loading new Data Row. " & vbCrLf & ex.Message, MsgBoxStyle.Critical) : Me.ResumeLayout() : frmInpt.Dispose() : Exit Sub
        End Try

        ' Label replacement is offered only for takes.
        frmInpt.mnuInputToolsLabelReplacement.Enabled = (opType = GlobalVars.TagOrTakeType.Take)
        frmInpt.grdInput.Focus()


        ' Setting Column Widths
        '//////////////////////
        Try
            frmInpt.SetInputColWidths()

            '//////////////////////
        Catch ex As Exception
            bsMsgBox(Me, 65, "Problem setting InputColWidths. " & vbCrLf & ex.Message, MsgBoxStyle.Critical) : Me.ResumeLayout() : frmInpt.Dispose() : Exit Sub
        End Try
        Me.ResumeLayout()


        ' Show and Wait for Tag or Take to Complete
        '//////////////////////////////////////////
        Try
            ' gv.fInputActive is True only while the entry dialog is open. If ShowDialog throws,
            ' the flag stays True because the reset is skipped.
            gv.fInputActive = True
            frmInpt.StartingUp = False
            frmInpt.ShowDialog()
            gv.fInputActive = False
            If frmInpt.Visible Then
                frmInpt.Visible = False
            End If
            frmInpt.Text = "Disposed"
            '//////////////////////////////////////////
        Catch ex As Exception
            bsMsgBox(Me, 66, "Problem showing " & sTagOrTakeType & " dialog. " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try

        Try
            If frmInpt.Visible = True Then : frmInpt.Visible = False
            End If
            ' Only Tag and Take remember their edit row. A Service entry leaves both fields
            ' unchanged.
            If opType = GlobalVars.TagOrTakeType.Tag Then
                grdEditRow_Tag = frmInpt.grdEditRow
            ElseIf opType = GlobalVars.TagOrTakeType.Take Then
                grdEditRow_Take = frmInpt.grdEditRow
            End If
        Catch ex As Exception
            bsMsgBox(Me, 67, "Problem obtaining current grid row. " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
        ' After Dispose, the form is registered again for finalization, and the wait lets pending
        ' finalizers finish before returning to the main screen.
        frmInpt.Dispose() : GC.ReRegisterForFinalize(frmInpt) : frmInpt = Nothing : GC.WaitForPendingFinalizers()

        Try
            ' The input panel is turned off on return, and any error from doing so is ignored.
            If InpPanelMain.Enabled Then : InpPanelMain.Enabled = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Advances the bar by one and wraps back to Minimum at Maximum, so repeated calls cycle the
    ''' bar as an activity indicator rather than show real progress.
    ''' </summary>
    Public Sub ProgressBarInc()
        If Me.ProgressBar1.Value >= ProgressBar1.Maximum Then : ProgressBar1.Value = ProgressBar1.Minimum
        Else : ProgressBar1.Value += 1
        End If

    End Sub


End Class
End Namespace
