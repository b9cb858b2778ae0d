' Moves handheld data between the device and a server or email: it requests files over a TCP
' stream framed by ASCII start and stop tags, saves the local tables to CSV and builds an XML
' transfer file, sends that file by email, and pulls configuration attachments from the Pocket
' Outlook inbox. Send2 drives the email path: CreateTransferFiles first, then the email send, then
' recording which work orders were sent, then optionally UpdateSettingsFromEmail followed by
' Reload_New_Files. State is shared through gv (datasets, file paths, preferences, device id), the
' form's ProgressBar1 and status label, and the CancelFileRetrieval flag that RqstFile clears.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports InTheHand.WindowsMobile.PocketOutlook
Imports TeltaLio.DraraDor

Namespace TeltaLio
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends the start tag for FileID and then reads tagged chunks into TargetFile until the
    ''' matching stop tag arrives. It returns True only when the last read status is StopFound. For
    ''' example, FileID "Lookups" gives the tags "&lt;!--lookups--&gt;" and "&lt;!--/lookups--&gt;".
    ''' The loop relies on StreamToBuffer leaving the latest chunk in ParseInput, or a file name
    ''' when a multi-file start is reported.
    ''' </summary>
    Public Function RqstFile(ByVal tcpStream As System.Net.Sockets.NetworkStream, ByVal ServerIP As System.Net.IPAddress, ByVal FileID As String, ByVal TargetFile As String, ByVal FileDesc As String, ByVal FileType As GlobalVars.CustomPopupType, ByVal KnownSize As Integer) As Boolean
        Dim ParseInput As String = Nothing
        Dim ByteBuf() As Byte
        Dim DataLen As Integer
        Dim FS As FileStream = Nothing
        Dim MultiFileName As String = Nothing
        Dim MultiFilePath As String


        ' Passed unchanged to every StreamToBuffer call in the loop.
        Dim TimeOut As Integer = 45
        Dim TotalBytesWritten As Integer = 0
        ' Starting at ErrorFound means that if an exception occurs before any read, the final
        ' check below still deletes TargetFile.
        Dim ReadStatus As StreamReadStatus = StreamReadStatus.ErrorFound
        CancelFileRetrieval = False

        If Not tcpStream.CanRead Then
            Main.bsMsgBox(Me, 13, "Network stream not readable.", MsgBoxStyle.Critical)
            Return False
        End If

        If Not tcpStream.CanWrite Then
            Main.bsMsgBox(Me, 14, "Network stream not writeable.", MsgBoxStyle.Critical)
            Return False
        End If

        ' Lower-casing makes the tags independent of how the caller cased FileID.
        FileID = FileID.ToLower
        Dim StopSwitchString As String = "<!--/" & FileID & "-->"
        Dim StartSwitchString As String = "<!--" & FileID & "-->"
        ' Sent back to the server only when the user cancels, so that the server stops sending.
        Dim StopAllTransfer As String = "<!--/bscanxfer-->"

        Dim ProgressText As String = "Downloading " & FileDesc & " from " & ServerIP.ToString

        SetStatus(ProgressText)

        Try
            ' The bar runs from 0 to 10 and wraps back to 0 at the maximum, so it shows activity
            ' rather than a percentage.
            ProgressBar1.Maximum = 10  'size
            ProgressBar1.Minimum = 0
            ProgressBar1.Value = 0
            ProgressBar1.Visible = True

            ' The start tag, sent as ASCII, is the request itself; the reply is read between this
            ' same start tag and its stop tag.
            ByteBuf = System.Text.Encoding.ASCII.GetBytes(StartSwitchString)
            TcpStreamWrite(tcpStream, ByteBuf, 0, ByteBuf.Length)

            ' V2 popup files go through DownloadData instead. The early exit skips the file
            ' cleanup, the closing status text and the progress bar reset at the end of this
            ' function.
            If FileType = GlobalVars.CustomPopupType.V2 Then
                RqstFile = (DownloadData(tcpStream, StartSwitchString, Path.GetDirectoryName(TargetFile), "new", "Lookups", KnownSize, ServerIP, TargetFile) = DownloadStatus.DownloadComplete)
                Exit Function
            End If

            Do
                ReadStatus = StreamToBuffer(tcpStream, ParseInput, StartSwitchString, StopSwitchString, TimeOut, ProgressText, FileType)
                ' Cleared on every pass, so the function can only return True by leaving the loop
                ' on StopFound.
                RqstFile = False
                If ReadStatus = StreamReadStatus.CanceledByUser Then
                    ByteBuf = System.Text.Encoding.ASCII.GetBytes(StopAllTransfer)
                    TcpStreamWrite(tcpStream, ByteBuf, 0, ByteBuf.Length)
                End If
                ' All four statuses end the transfer, with the result still False.
                If (ReadStatus = StreamReadStatus.CanceledByUser) Or _
                   (ReadStatus = StreamReadStatus.ErrorFound) Or _
                   (ReadStatus = StreamReadStatus.TimeOut) Or _
                   (ReadStatus = StreamReadStatus.CanceledByServer) Then Exit Do

                ' A file is opened on StartFound. It is also opened on StopFound when none is open
                ' yet, so a reply whose only chunk arrives with the stop tag is still written
                ' before the loop ends.
                If (ReadStatus = StreamReadStatus.StartFound) Or (FS Is Nothing And (ReadStatus = StreamReadStatus.StopFound)) Then
                    If FS IsNot Nothing Then
                        FS.Flush()
                        FS.Close()
                        FS = Nothing
                    End If
                    Try
                        ' FileMode.Create truncates any existing TargetFile, so a second
                        ' StartFound restarts the file from empty.
                        FS = New BsFileStream(FsTracker, TargetFile, FileMode.Create, FileAccess.Write, FileShare.Write)
                    Catch ex As Exception
                        Main.bsMsgBox(Me, 15, "Unable to create temp file. " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                        Exit Do
                    End Try
                End If

                ' For a multi-file start, ParseInput holds the file name and the file goes into
                ' TargetFile's folder; TargetFile "\Data\a.xml" with ParseInput "b.csv" gives
                ' "\Data\b.csv".
                If ReadStatus = StreamReadStatus.MultiFileStartFound Then
                    If FS IsNot Nothing Then
                        FS.Flush()
                        FS.Close()
                        FS = Nothing
                    End If
                    MultiFilePath = Path.GetDirectoryName(TargetFile)
                    MultiFileName = MultiFilePath & "\" & ParseInput
                    Try
                        FS = New BsFileStream(FsTracker, MultiFileName, FileMode.Create, FileAccess.Write, FileShare.Write)
                    Catch ex As Exception
                        Main.bsMsgBox(Me, 16, "Unable to create temp file. " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                        Exit Do
                    End Try
                End If

                '(ReadStatus = StreamReadStatus.MultiFileStopFound) is handled with a ReadStatus=FileReadStatus.StopFound as far as this function is concerned.
                If ((ReadStatus = StreamReadStatus.DataFound) Or (ReadStatus = StreamReadStatus.StopFound)) AndAlso ((FS IsNot Nothing) And (Not ParseInput Is Nothing)) Then
                    If Not lbSendStatus.Text = ProgressText Then SetStatus(ProgressText)
                    ' Under ASCII the byte count equals the character count, and characters
                    ' outside ASCII are written as '?'.
                    DataLen = Encoding.ASCII.GetByteCount(ParseInput)
                    If DataLen > 0 Then
                        ByteBuf = Encoding.ASCII.GetBytes(ParseInput)
                        FS.Write(ByteBuf, 0, DataLen)
                    End If
                    ' Counts characters, which matches the bytes written under ASCII; the total is
                    ' only checked against zero at the end.
                    TotalBytesWritten += ParseInput.Length
                    ' Advancing the bar one step per chunk and wrapping at the maximum keeps it
                    ' moving however many chunks arrive.
                    If ProgressBar1.Value >= ProgressBar1.Maximum Then ProgressBar1.Value = ProgressBar1.Minimum Else ProgressBar1.Value += 1
                End If

                ' StopFound is the only success exit, and it fires after the final chunk has been
                ' written above.
                If ReadStatus = StreamReadStatus.StopFound Then RqstFile = True : Exit Do
            Loop

        Catch ex As Exception
            Main.bsMsgBox(Me, 17, FileDesc & " Request interrupted. " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            RqstFile = False
        End Try

        ' Runs on every exit from the loop or the Try, so the open file is always released.
        If Not FS Is Nothing Then
            FS.Flush()
            FS.Close()
            FS = Nothing
        End If
        ' Only TargetFile is removed here; files created under multi-file names stay on disk even
        ' when the transfer fails.
        If (TotalBytesWritten = 0) Or (ReadStatus <> StreamReadStatus.StopFound) Then Main.DeleteFile(TargetFile)

        SetStatus("Closing " & FileDesc & " file")
        ' Leaves the bar full as the final visible state.
        ProgressBar1.Value = ProgressBar1.Maximum

    End Function

    ''' <summary>
    ''' When email is not preferred this defers to Send. Otherwise it builds the transfer file,
    ''' emails it, and then offers to fetch a new configuration from the inbox.
    ''' </summary>
    Private Sub Send2()
        Dim EmailSupported As Boolean = gv.EmailSupported
        Dim EmailPreferred As Boolean = gv.Preferences.Email_UseEmail

        If Not EmailPreferred Then
            Send()
            Exit Sub
        End If

        If EmailSupported = False Then
            Main.bsMsgBox(Me, 18, "Email is not supported on this device. Please use a different connection type.")
            Exit Sub
        End If


        Dim WoSend As New ArrayList
        Dim ThereIsSomethingToSend As Boolean = False
        ' Also fills WoSend with the work orders placed in the XML. EmailOk is False if saving or
        ' building the file failed.
        Dim EmailOk As Boolean = CreateTransferFiles(WoSend, ThereIsSomethingToSend, False)


        ' With no transaction rows and no work-order rows nothing is emailed. EmailOk is still set
        ' to True so that the configuration check below is offered.
        If (gv.bsTransa Is Nothing OrElse gv.bsTransa.Rows.Count = 0) And (gv.bsWm Is Nothing OrElse gv.bsWm.Rows.Count = 0) Then
            Main.bsMsgBox(Me, 19, "There is nothing to send.")
            EmailOk = True
        ElseIf EmailOk Then
            'There is something to send
            Dim PpcVsCeStuff As New PPcVsCe_Stuff
            EmailOk = PpcVsCeStuff.SendByEmail()
            PpcVsCeStuff = Nothing
            If EmailOk Then
                Dim WoSendIdx As Integer
                ' Records each sent work order once in the preferences, skipping any that are
                ' already listed.
                For WoSendIdx = 0 To WoSend.Count - 1
                    If Not gv.Preferences.WoAlreadySentBack.Contains(WoSend(WoSendIdx)) Then
                        gv.Preferences.WoAlreadySentBack.Add(WoSend(WoSendIdx))
                    End If
                Next
            End If
        End If

        If EmailOk Then
            ' Offered only after a successful send or the nothing-to-send case; a failure to build
            ' or send skips it.
            If Main.bsMsgBox(Me, 20, "Do you want to look for a new Configuration in your Email Inbox?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                If UpdateSettingsFromEmail() Then
                    'Reload New Configuration Settings
                    Main.IniRdiFile()
                    ' Called with LastXferOk True, so the user is prompted about clearing data.
                    Reload_New_Files(LastXferOk:=True, ReasonLastXferNOTok:=Nothing)
                Else
                    'No New Configuration Settings found to reload
                    Main.bsMsgBox(Me, 21, "No new Configurations found in your Email Inbox.")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as any account name lacks "activesync" (case-insensitive). It returns
    ''' False when there are no accounts or when the session cannot be opened.
    ''' </summary>
    Public Function DraraDorEmailAcctExists(ByVal oSession As OutlookSession) As Boolean
        Dim ea As EmailAccount
        Dim FoundDraraDorAcct As Boolean = False

        If oSession Is Nothing Then
            Try
                oSession = New OutlookSession()
            Catch ex As Exception
                Main.bsMsgBox(Me, 22, "There was a problem accessing Pocket Outlook." & vbCrLf & ex.ToString & vbCrLf & "Unable to determine if there is a DraraDor Email account.", MsgBoxStyle.Critical)
                Return False
            End Try
        End If

        For Each ea In oSession.EmailAccounts
            If ea.Name.ToLower.IndexOf("activesync") < 0 Then
                FoundDraraDorAcct = True : Exit For
            End If
        Next

        ' The session is disposed even when the caller passed it in, so the caller must not use it
        ' afterwards.
        oSession.Dispose()

        Return FoundDraraDorAcct

    End Function

    ''' <summary>
    ''' Saves into gv.CardPath the attachments of unread messages in one fixed account whose subject
    ''' starts with "drarador:" and names this device. It returns True in every case that does not
    ''' throw.
    ''' </summary>
    Public Function UpdateSettingsFromEmail_test() As Boolean
        Dim oSession As New OutlookSession()
        Dim ea As EmailAccount
        Dim em As EmailMessage
        Dim IsBsEmail As Boolean
        Dim Track As Boolean

        Dim IsBsEmailReader As Boolean
        Dim FileName As String
        Dim ok As Boolean
        Dim att As Attachment

        ea = oSession.EmailAccounts("belvirio.com")

        For Each em In ea.Inbox
            IsBsEmail = em.Subject.ToLower.StartsWith("drarador:")
            Track = em.Subject.ToLower.IndexOf("handheld computer id:") > -1
            If IsBsEmail Then
                If Track Then
                    ' The id must follow the tag directly in lower case; DeviceID "AB12" needs
                    ' "handheld computer id:ab12" in the subject. Messages without the tag are
                    ' skipped here.
                    IsBsEmailReader = em.Subject.ToLower.IndexOf("handheld computer id:" & gv.DeviceID.ToLower) > -1
                    ok = IsBsEmailReader And (em.Read = False)
                    If ok Then
                        For Each att In em.Attachments
                            FileName = gv.CardPath & Path.GetFileName(att.Name)
                            SetStatus("Saving attachment '" & att.Name & "'")
                            Main.DeleteFile(FileName)
                            ' The existing file is deleted first so that Save writes a fresh copy.
                            att.Save(FileName)
                        Next
                    End If
                End If
            End If
        Next
        ea = Nothing
        oSession.Dispose()

        Return True
    End Function

    ''' <summary>
    ''' Picks one configuration message across all inboxes, saves its attachments to gv.CardPath and
    ''' deletes it. It returns True only when every attachment was saved and the message was
    ''' deleted.
    ''' </summary>
    Public Function UpdateSettingsFromEmail() As Boolean
        Dim oSession As OutlookSession
        Dim ea As EmailAccount
        Dim em As EmailMessage
        Dim m As EmailMessage
        Dim IsBsEmail As Boolean
        Dim Track As Boolean
        Dim FromBsEmail As Boolean
        Dim att As Attachment
        Dim AttName As String = Nothing
        Dim FullFileName As String = Nothing

        UpdateSettingsFromEmail = False

        oSession = Nothing
        em = Nothing
        Try
            oSession = New OutlookSession()
            ' No accounts is treated as a failure, so it shares the same error message as a
            ' session that cannot be created.
            If oSession.EmailAccounts.Count = 0 Then Throw New Exception("There is no email access.")
        Catch ex As Exception
            Main.bsMsgBox(Me, 23, "There was a problem accessing Pocket Outlook. Either it is not available right now or is not installed on this device.", MsgBoxStyle.Critical)
            Return False
        End Try

        For Each ea In oSession.EmailAccounts
            If ea.Inbox.Count > 0 Then
                Dim i As Integer
                ' The inbox is walked from the last index to the first; if an index cannot be
                ' read, scanning of that account stops.
                For i = ea.Inbox.Count - 1 To 0 Step -1
                    Try
                        m = ea.Inbox(i)
                    Catch ex As Exception
                        Exit For
                    End Try
                    IsBsEmail = m.Subject.ToLower.StartsWith("drarador:")
                    Track = m.Subject.ToLower.IndexOf("handheld computer id:") > -1
                    FromBsEmail = m.Subject.ToLower.IndexOf("handheld computer id:" & gv.DeviceID.ToLower) > -1
                    ' Accepts "drarador:" subjects that either carry no device id tag or carry
                    ' this device's id. A message tagged for another device is ignored.
                    If IsBsEmail AndAlso ((Not Track) Or (Track And FromBsEmail)) Then
                        If em Is Nothing Then
                            em = m
                        ElseIf em.LastModified > m.LastModified Then
                            em = m
                        End If
                    End If
                Next
            End If
        Next

        If em IsNot Nothing Then
            ' Attachments are read only from messages whose download is complete.
            If em.DownloadState = DownloadState.Complete Then
                Try
                    For Each att In em.Attachments
                        AttName = att.Name
                        FullFileName = gv.CardPath & Path.GetFileName(AttName)
                        SetStatus("Saving attachment '" & AttName & "'")
                        Main.DeleteFile(FullFileName)
                        Dim AttInfo() As Byte
                        Dim AttIs As IO.Stream = Nothing
                        Dim AttFs As FileStream = Nothing
                        ' ReDim with 20000 gives 20001 elements; each read fills at most 20000 of
                        ' them.
                        ReDim AttInfo(20000)
                        Dim BytesRead As Integer = 0
                        Try
                            AttIs = att.AttachmentData
                            AttFs = New BsFileStream(FsTracker, FullFileName, IO.FileMode.Create, IO.FileAccess.Write, FileShare.None)
                            AttIs.Seek(0, SeekOrigin.Begin)
                            Dim ReadCount As Integer = AttIs.Read(AttInfo, 0, 20000)
                            BytesRead += ReadCount
                            ' Copies in blocks until Read returns 0, and BytesRead keeps the
                            ' running total.
                            Do While ReadCount > 0
                                AttFs.Write(AttInfo, 0, ReadCount)
                                ReadCount = AttIs.Read(AttInfo, 0, 20000)
                                BytesRead += ReadCount
                            Loop
                            AttIs.Close()
                            AttFs.Flush() : AttFs.Close()
                            AttIs = Nothing : AttFs = Nothing
                        Catch ex As Exception
                        End Try
                        ' Closes whatever the inner Try left open, since its Catch swallows the
                        ' error.
                        If Not AttIs Is Nothing Then AttIs.Close() : AttIs = Nothing
                        If Not AttFs Is Nothing Then AttFs.Flush() : AttFs.Close() : AttFs = Nothing
                        ' A total of zero, whether from a failed copy or an empty attachment,
                        ' stops the loop. The message is then not deleted and the function returns
                        ' False.
                        If BytesRead = 0 Then Throw New Exception(vbCrLf & vbCrLf & "File likely in use by another program. Please close all other programs, especially Pocket Outlook, and try again.")
                    Next
                    ' Deleting only after every attachment is saved means a failed run leaves the
                    ' message to be picked again.
                    em.Delete()
                    UpdateSettingsFromEmail = True
                Catch ex As Exception
                    Main.bsMsgBox(Me, 24, "Unable to retrieve email attachment [" & FullFileName & "]. " & ex.Message)
                End Try
            Else
                Main.bsMsgBox(Me, 25, "The email has not been fully downloaded. Please download the entire email with attachments.")
            End If
        End If

        ' The result is carried by the function name: False unless the save-and-delete step above
        ' completed.
        oSession.Dispose()

    End Function

    ''' <summary>
    ''' Returns True when there are no transaction rows, otherwise the result of sending the
    ''' transaction XML file as "rdrfile".
    ''' </summary>
    Private Function SendBsTransaData(ByVal tcpStream As System.Net.Sockets.NetworkStream) As Boolean
        SendBsTransaData = True

        If (Not gv.bsTransa Is Nothing) AndAlso (gv.bsTransa.Rows.Count > 0) Then
            SetStatus("Sending Handheld data.")
            SendBsTransaData = SendFile(tcpStream, gv.bsTransaXml, gv.ServerIP, "rdrfile", False, "Handheld Data")
        End If

    End Function


    ''' <summary>
    ''' Writes the in-memory tables back to their CSV files, then writes the transaction XML file
    ''' that Send2 emails. It returns False on any failure. ThereIsSomethingToSend is set from the
    ''' row counts in the XML dataset.
    ''' </summary>
    Private Function CreateTransferFiles(ByRef WoSend As ArrayList, ByRef ThereIsSomethingToSend As Boolean, ByVal IsUsbSend As Boolean) As Boolean
        SetStatus("Saving data")
        lbSendStatus.Visible = True
        ThereIsSomethingToSend = False

        Try    'Make sure data written to disk
            ' The bstransa table is saved only when the main dataset holds it; wm and wd are saved
            ' when their globals exist.
            If gv.dsMain.Tables.Contains("bstransa") Then
                Dim TblName As String = "bstransa"
                Dim AdapterTransa As DataAccess.CSV.CSVDataAdapter
                AdapterTransa = New DataAccess.CSV.CSVDataAdapter(gv.bsTransaCsv, True)
                AdapterTransa.Update(gv.dsMain, TblName)
            End If

            If Not gv.bsWm Is Nothing Then
                Dim AdapterTransa As DataAccess.CSV.CSVDataAdapter
                AdapterTransa = New DataAccess.CSV.CSVDataAdapter(gv.bsWmCsv, True)
                AdapterTransa.UseHeaderDescription = True
                AdapterTransa.Update(gv.dsWM, "wm")
            End If

            If Not gv.bsWd Is Nothing Then
                Dim AdapterTransa As DataAccess.CSV.CSVDataAdapter
                AdapterTransa = New DataAccess.CSV.CSVDataAdapter(gv.bsWdCsv, True)
                AdapterTransa.UseHeaderDescription = True
                AdapterTransa.Update(gv.dsWM, "wd")
            End If

        Catch ex As Exception
            Main.bsMsgBox(Me, 26, "Unable to verify data saved! " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try

        ' Without a transactions table no XML is built; the USB path still reports ready, while
        ' the other paths fail.
        If Not gv.bsTransa Is Nothing Then
            Dim Ds As DataSet
            Dim fs As FileStream = Nothing
            Dim XmlStg As XmlWriterSettings
            Dim xw As XmlWriter = Nothing
            XmlStg = Nothing

            Try
                SetStatus("Creating XML to send")

                ' Clone copies the schema without rows; the transaction rows are imported below.
                Ds = gv.dsMain.Clone

                ' The dataset name becomes the root element of the XML.
                Ds.DataSetName = "reader"

                RemoveAllButTable(Ds, "bstransa")

                ' *************** READONLY FIELD INCLUDE DESCRIPTION ******
                Ds.Tables.Add("readonlyfield")
                ' The table gets only its two string columns here; this method adds no rows to it.
                With Ds.Tables("readonlyfield")
                    .Columns.Add(New DataColumn("dtable", System.Type.GetType("System.String")))
                    .Columns.Add(New DataColumn("dfield", System.Type.GetType("System.String")))
                End With
                ' *******************************************************

                ' *************** WORK ORDER INCLUDE AS XML *************

                WoSend = AddWorkOrderDataToXML(Ds)


                ' *******************************************************

                Dim DrsTransa() As DataRow
                Dim DrTransa As DataRow
                ' Select with no filter returns all rows, and ImportRow copies each row with its
                ' values and row state.
                DrsTransa = gv.dsMain.Tables("bstransa").Select()
                Dim dt As DataTable = Ds.Tables("bstransa")
                For Each DrTransa In DrsTransa
                    dt.ImportRow(DrTransa)
                Next
                BuildRdrIntroTable(Ds)


                ' Deleted before recreating so that a failed write cannot leave an older file in
                ' place as if it were new.
                Main.DeleteFile(gv.bsTransaXml)

                fs = New FileStream(gv.bsTransaXml, FileMode.Create)

                XmlStg = New XmlWriterSettings
                XmlStg.Indent = True
                XmlStg.Encoding = System.Text.Encoding.ASCII
                xw = XmlWriter.Create(fs, XmlStg)

                ' WriteSchema puts the table definitions in the file along with the data.
                Ds.WriteXml(xw, XmlWriteMode.WriteSchema)

                xw.Flush()
                xw.Close()
                xw = Nothing

                fs.Flush()
                fs.Close()
                fs = Nothing

                ' wm and wd count only if they are present in Ds at this point.
                ThereIsSomethingToSend = ThereIsSomethingToSend OrElse (Ds.Tables.Contains("bstransa") AndAlso (Ds.Tables("bstransa").Rows.Count > 0))
                ThereIsSomethingToSend = ThereIsSomethingToSend OrElse (Ds.Tables.Contains("wm") AndAlso (Ds.Tables("wm").Rows.Count > 0))
                ThereIsSomethingToSend = ThereIsSomethingToSend OrElse (Ds.Tables.Contains("wd") AndAlso (Ds.Tables("wd").Rows.Count > 0))

                XmlStg = Nothing

                Ds.Clear()
                Ds = Nothing

                GC.Collect()
                Application.DoEvents()

            Catch ex As Exception

                ' Releases the writer and the file before reporting, so the XML path is not left
                ' locked.
                If Not xw Is Nothing Then xw.Flush() : xw.Close()
                If Not fs Is Nothing Then fs.Flush() : fs.Close()
                If Not XmlStg Is Nothing Then XmlStg = Nothing
                Main.bsMsgBox(Me, 27, "Unable to create Transfer file. " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Return False

            End Try
        Else
            If IsUsbSend Then
                SetStatus("Ready for Direct USB")
                Return True
            End If
            SetStatus("Unable to create Transfer file.")
            Return False
        End If

        If IsUsbSend Then
            SetStatus("Ready for Direct USB")
        Else
            SetStatus("Transfer File created")
        End If
        Return True

    End Function

    ''' <summary>
    ''' Runs after a transfer: it asks about clearing data, rereads the settings file, and reloads
    ''' lookups and work orders when new files exist. New files are deleted at the end in every
    ''' case. It returns Not UserWantsToClear.
    ''' </summary>
    Private Function Reload_New_Files(ByVal LastXferOk As Boolean, ByVal ReasonLastXferNOTok As String) As Boolean
        Dim UserWantsToClear As Boolean = False
        Dim UserDecisionToClear As MsgBoxResult
        Dim ClearMsg As String
        Dim NewFilesExistMsg As String
        Dim PrevFilesExistMsg As String

        'Reload New Configuration Settings
        ProgressBar1.Visible = False
        SetStatus(Nothing)

        If Not LastXferOk Then
            If String.IsNullOrEmpty(ReasonLastXferNOTok) Then
                ReasonLastXferNOTok = "there was a problem"
            End If
            Main.bsMsgBox(Me, 28, "Since " & ReasonLastXferNOTok & " you will not be prompted to clear data. All downloaded data was discarded.", MsgBoxStyle.Critical)
        Else
            Dim AnyNewFilesPresent As Boolean

            AnyNewFilesPresent = AnyNewFilesExist()

            UserDecisionToClear = ClearData("SEND", Nothing)
            ' True for any answer other than Yes or Cancel, such as No. That leads to the "Prior
            ' ..." messages and a False return.
            UserWantsToClear = (UserDecisionToClear <> MsgBoxResult.Yes) And (UserDecisionToClear <> MsgBoxResult.Cancel)
            ClearMsg = "All Data cleared."
            NewFilesExistMsg = "Popups updated."
            PrevFilesExistMsg = "Prompts reset."

            SetStatus("Reading " & gv.RdiExtension & " file", 1)
            Main.IniRdiFile()
            lbLicense.Text = RTrim(Main.TagValue("customer", gv.IniContents))

            If UserWantsToClear Then
                ClearMsg = "Prior data still present."
                NewFilesExistMsg = "Prior Popups remain."
                PrevFilesExistMsg = "Prior Prompts remain."
            Else
                If Not AnyNewFilesPresent Then
                    NewFilesExistMsg = "Prior Popups remain."
                    PrevFilesExistMsg = "Prior Prompts remain."
                Else
                    ' Reached only when the answer was Yes or Cancel and new files exist: old
                    ' files are removed, then settings, lookups and work orders are reloaded.
                    DeleteMostOldFiles(True)

                    ProgressBar1.Maximum = 11  'size
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Value = 0
                    ProgressBar1.Visible = True
                    Main.IniReaderSettings(Me)
                    ' The second argument is True only when no custom popups are configured.
                    Main.IniLuTables(Me, (gv.UseCustomPopups = GlobalVars.CustomPopupType.None))
                    ProgressBarInc()
                    IniWmXml()
                    ProgressBar1.Value = ProgressBar1.Maximum
                    ProgressBar1.Visible = False
                    SetStatus(Nothing)

                    If UserWantsToClear Then
                        ClearMsg = "Prior data still present."
                    End If

                    ' Setting NewFilesExistMsg to Nothing switches the final message to the
                    ' Critical form, which omits the popup text.
                    If Not gv.Authorized Then
                        NewFilesExistMsg = Nothing
                        PrevFilesExistMsg = Main.UnauthorizedMsg(False) & " Retry SYNCH if you had connection problems."
                    Else
                        If Not OkToShowPrompts(True) Then
                            NewFilesExistMsg = Nothing
                            PrevFilesExistMsg = "Problem loading prompts. Retry SYNCH. If problem persists please contact your Bar|Scan® Administrator for help."
                        End If
                    End If

                End If

            End If

            If NewFilesExistMsg Is Nothing Then
                Main.bsMsgBox(Me, 29, ClearMsg & " " & PrevFilesExistMsg, MsgBoxStyle.Critical)
            Else
                Main.bsMsgBox(Me, 30, ClearMsg & " " & NewFilesExistMsg & " " & PrevFilesExistMsg, MsgBoxStyle.Information)
            End If
        End If

        ' Runs on every path, including a failed transfer, so downloaded files never carry over to
        ' the next run.
        DeleteAllNewFiles(False)

        Return Not UserWantsToClear

    End Function

    ''' <summary>
    ''' Checks, in order, the To address, the From address, that the transaction XML exists and that
    ''' a usable account exists. It stops at the first failure with a message. An address passes if
    ''' it is not blank and contains "@": "abc" fails, while "a@b" passes.
    ''' </summary>
    Public Function OkToSendByEmail(ByVal AddrFrom As String, ByVal AddrTo As String, ByVal AddrType As String) As Boolean
        If (AddrTo Is Nothing) OrElse (AddrTo.Trim.Length = 0) OrElse (AddrTo.IndexOf("@") < 0) Then
            Main.bsMsgBox(Me, 31, "The " & AddrType & " administrator email address (To:) is invalid. Please enter a valid email address.", MsgBoxStyle.Exclamation)
            Return False
        End If

        If (AddrFrom Is Nothing) OrElse (AddrFrom.Trim.Length = 0) OrElse (AddrFrom.IndexOf("@") < 0) Then
            Main.bsMsgBox(Me, 32, "Handheld email address (From:) is invalid. Please enter a valid email address.", MsgBoxStyle.Exclamation)
            Return False
        End If

        If IO.File.Exists(gv.bsTransaXml) = False Then
            Main.bsMsgBox(Me, 33, "There is no data to send by Email. Unable to send.", MsgBoxStyle.Exclamation)
            Return False
        End If

        ' Passing Nothing makes the check open and dispose its own Outlook session.
        If DraraDorEmailAcctExists(Nothing) = False Then
            Main.bsMsgBox(Me, 34, "There is no Email account that Bar|Scan can use to send Email. It cannot use the default ActiveSync account. Please create an account. Unable to send Email.")
            Return False
        End If
        Return True
    End Function

End Class
End Namespace
