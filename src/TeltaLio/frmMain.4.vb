Imports System.IO
Imports System.Text

Imports TeltaLio.DraraDor

Namespace TeltaLio
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Loads the work order header (wm) and detail (wd) CSV files into dsSender. Column names
    ''' listed in gv.WmReadOnlyFields or gv.WdReadOnlyFields are marked read-only and also recorded
    ''' in dsSender's readonlyfield table, and the id columns are hidden from the XML. When
    ''' SendCompletedSosOnly is set, it drops every work order that is not complete. It returns the
    ''' lower-cased move numbers it kept; the list is empty when that option is off or no wm file
    ''' was loaded.
    ''' </summary>
    Private Function AddWorkOrderDataToXML(ByRef dsSender As DataSet) As ArrayList
        Dim csvDataAdapter As DataAccess.CSV.CSVDataAdapter

        ' Lower-cased l_movenum values whose first-seen wm row was complete. Their remaining rows
        ' are kept without testing them again.
        Dim arKeepWoidLower As New ArrayList
        ' Lower-cased l_movenum values judged incomplete. The wd pass reuses this list so that
        ' detail rows follow their header's fate.
        Dim arRejectWoidLower As New ArrayList

        ' Both the wm table in gv.dsWM's schema and its CSV file must exist; otherwise dsSender
        ' gets no wm table, the reject list stays empty and no wd rows are filtered out.
        If gv.dsWM.Tables.Contains("wm") AndAlso _
                File.Exists(gv.bsWmCsv) = True Then

            csvDataAdapter = New DataAccess.CSV.CSVDataAdapter(gv.bsWmCsv, True)
            csvDataAdapter.Fill(Me, dsSender, "wm", Nothing, False)

            Dim wmColumn As DataColumn
            With dsSender.Tables("wm")
                For Each wmColumn In .Columns
                    ' Precondition: dsSender already has a readonlyfield table with dtable and
                    ' dfield columns. Send adds it before calling here; without it
                    ' Tables("readonlyfield") is Nothing and adding the row fails.
                    If gv.WmReadOnlyFields.Contains(wmColumn.ColumnName) = True Then
                        wmColumn.ReadOnly = True

                        With dsSender.Tables("readonlyfield")
                            Dim dsrow As DataRow
                            dsrow = .NewRow
                            dsrow.Item("dtable") = "wm"
                            dsrow.Item("dfield") = wmColumn.ColumnName
                            .Rows.Add(dsrow)
                            .AcceptChanges()
                        End With
                    End If
                Next

                If .Columns.Contains("wm_id") = True Then
                    ' DataSet.WriteXml omits columns mapped as Hidden, so the internal row ids
                    ' stay out of the uploaded XML.
                    .Columns("wm_id").ColumnMapping = MappingType.Hidden
                End If
                If .Columns.Contains("wd_id") = True Then
                    .Columns("wd_id").ColumnMapping = MappingType.Hidden
                End If

                If gv.Preferences.SendCompletedSosOnly Then
                    Dim dtWm As DataTable = dsSender.Tables("wm")
                    Dim drWm As DataRow
                    Dim idx As Integer
                    Dim currId As String
                    ' Walks backwards so that RemoveAt only shifts rows that have already been
                    ' visited.
                    For idx = dtWm.Rows.Count - 1 To 0 Step -1
                        drWm = dtWm.Rows(idx)
                        ' The first row met for a move number decides for all its rows,
                        ' case-insensitively. Example: idx1 is "a" with complete true and idx0 is
                        ' "A" with complete false. "a" goes into the keep list, so "A" is kept at
                        ' idx0 even though it is incomplete.
                        currId = drWm("l_movenum").ToString.ToLower

                        If arKeepWoidLower.Contains(currId) Then Continue For
                        If arRejectWoidLower.Contains(currId) Then
                            dtWm.Rows.RemoveAt(idx)
                            Continue For
                        End If

                        ' Only rows whose complete text IsTrue accepts add their move number to
                        ' the keep list. Every other move number is rejected and its row removed.
                        If IsTrue(drWm("complete").ToString) Then
                            arKeepWoidLower.Add(currId)
                        Else
                            arRejectWoidLower.Add(currId)
                            dtWm.Rows.RemoveAt(idx)
                        End If
                    Next
                End If

                .AcceptChanges()
            End With
        End If

        If gv.dsWM.Tables.Contains("wd") AndAlso _
                File.Exists(gv.bsWdCsv) = True Then

            csvDataAdapter = New DataAccess.CSV.CSVDataAdapter(gv.bsWdCsv, True)
            csvDataAdapter.Fill(Me, dsSender, "wd", Nothing, False)

            Dim wdColumn As DataColumn
            With dsSender.Tables("wd")
                For Each wdColumn In .Columns
                    If gv.WdReadOnlyFields.Contains(wdColumn.ColumnName) = True Then
                        wdColumn.ReadOnly = True

                        With dsSender.Tables("readonlyfield")
                            Dim dsrow As DataRow
                            dsrow = .NewRow
                            dsrow.Item("dtable") = "wd"
                            dsrow.Item("dfield") = wdColumn.ColumnName
                            .Rows.Add(dsrow)
                            .AcceptChanges()
                        End With
                    End If
                Next

                If .Columns.Contains("wm_id") = True Then
                    .Columns("wm_id").ColumnMapping = MappingType.Hidden
                End If
                If .Columns.Contains("wd_id") = True Then
                    .Columns("wd_id").ColumnMapping = MappingType.Hidden
                End If
                ' wd rows are removed only when their move number is in the reject list. Detail
                ' rows with no matching wm row at all stay in the upload.
                If gv.Preferences.SendCompletedSosOnly Then
                    Dim drWd As DataRow
                    Dim idx As Integer
                    Dim currId As String
                    For idx = .Rows.Count - 1 To 0 Step -1
                        drWd = .Rows(idx)
                        currId = drWd("l_movenum").ToString.ToLower

                        If arRejectWoidLower.Contains(currId) Then
                            dsSender.Tables("wd").Rows.RemoveAt(idx)
                        End If
                    Next
                End If

                .AcceptChanges()
            End With
        End If

        ' Send adds these ids to WoAlreadySentBack only after the whole session succeeds.
        Return arKeepWoidLower
    End Function

    ''' <summary>
    ''' Runs one full upload session. It resolves the server, saves the in-memory tables to CSV and
    ''' writes the bstransa, wm and wd data to an XML transfer file. It then connects, sends an
    ''' intro and requests settings, lookups, field layouts, service orders and rules. Each request
    ''' runs only while every earlier one succeeded. Handheld data is sent last. Any failure that
    ''' jumps to CleanUp skips both the record of sent work orders and Reload_New_Files.
    ''' </summary>
    Private Sub Send()
        ' Chain flag for the network exchange. The first failed SendFile or RqstFile clears it and
        ' every later gated request is skipped.
        Dim bIsUploadSettingsGood As Boolean = True
        Dim bIsTransferGood As Boolean = True

        Dim sConnect As String 'DraraDor Server's IP address
        Dim bytBuffer(1024) As Byte 'data buffer received from socket

        Dim csvDataAdapter As DataAccess.CSV.CSVDataAdapter
        Dim tcpStream As Net.Sockets.NetworkStream
        ' Set True when the transfer XML holds any rows. It gates the final SendFile of the
        ' handheld data.
        Dim bNoData As Boolean

        Dim arWoidLowerUploaded As New ArrayList
        bNoData = False

        'Save our preferences just in case we get tRdrPrefCsv from PC
        Dim PcBuildDate As DateTime = gv.PcBuildDate
        Dim sPcBsVersion As String = gv.PcBsVersion
        Dim CustomPopupType As GlobalVars.CustomPopupType = gv.UseCustomPopups

        ' The lookup list reference is kept as well, because the Fast Lookups branch replaces
        ' gv.NewbsLookupsFile with a new empty list before its request.
        Dim alNewbsLookuups As List(Of LookupListItem) = gv.NewbsLookupsFile

        StreamBuffer = ""
        tClientConnected = False

        If gv.Preferences.UseCustomIpAddress Then
            sConnect = gv.Preferences.CustomIpAddress
        Else
            sConnect = gv.DraraDorServerIPAddress
        End If

        If sConnect Is Nothing OrElse _
                Len(RTrim(sConnect)) = 0 OrElse _
                sConnect = "0.0.0.0" Then
            bsMsgBox(Me, 35, "Please set the Bar|Scan® server IP address. This is done in Tools/About in tab 'Ip Address'.", MsgBoxStyle.Exclamation)
        Else
            Dim sPCName As String = ""
            Dim hostinfo As Net.IPHostEntry
            Dim tServerAddr As Net.IPAddress = Nothing
            Dim sDt As DateTime

            SetStatus("Resolving " & sConnect)
            Try
                ' A literal IP address is used directly. Only when parsing throws is the text
                ' resolved through DNS, and then the first address returned is used.
                tServerAddr = Net.IPAddress.Parse(sConnect)

            Catch excep As Exception
                Try
                    hostinfo = Net.Dns.GetHostEntry(sConnect)
                    tServerAddr = hostinfo.AddressList(0) 'Nokia does not support this :-(

                Catch excepSec As System.Security.SecurityException
                    bsMsgBox(Me, 36, "You don't have enough privileges to connect to '" & sConnect & "'. " & Microsoft.VisualBasic.vbCrLf & excepSec.Message, MsgBoxStyle.Critical)
                    GoTo CleanUp

                Catch excepSock As Net.Sockets.SocketException
                    If excepSock.ErrorCode = 10050 Then ' <errno.h> : WSAENETDOWN
                        bsMsgBox(Me, 37, "Make sure the handheld is firmly plugged into the cradle before uploading. Unable to see the network. Error " & excepSock.ErrorCode & ". " & Microsoft.VisualBasic.vbCrLf & excepSock.Message, MsgBoxStyle.Critical)
                    Else
                        bsMsgBox(Me, 38, "Unable to resolve '" & sConnect & "'." & Microsoft.VisualBasic.vbCrLf & "Error " & excepSock.ErrorCode & ". " & Microsoft.VisualBasic.vbCrLf & excepSock.Message, MsgBoxStyle.Critical)
                    End If
                    GoTo CleanUp

                Catch excepArgNull As ArgumentNullException
                    bsMsgBox(Me, 39, "IP address is blank. Please enter a valid address.", MsgBoxStyle.Critical)
                    GoTo CleanUp

                Catch excep2 As Exception
                    bsMsgBox(Me, 40, "There was a problem resolving '" & sConnect & "'. " & Microsoft.VisualBasic.vbCrLf & excep2.Message, MsgBoxStyle.Critical)
                    GoTo CleanUp
                End Try
            End Try

            Me.DeleteAllNewFiles(False)
            bIsTransferGood = Me.CreateTransferFiles(arWoidLowerUploaded, bNoData, False)

            '.....Save all data ......
            SetStatus("Saving data")
            lbSendStatus.Visible = True

            ' The tables are saved before the XML is built because AddWorkOrderDataToXML re-reads
            ' wm and wd from these CSV files. Built the other way round, it would upload stale
            ' work order data.
            Try
                If gv.dsMain.Tables.Contains("bstransa") Then
                    csvDataAdapter = New DataAccess.CSV.CSVDataAdapter(gv.bsTransaCsv, True)
                    csvDataAdapter.Update(gv.dsMain, "bstransa")
                End If

                If Not gv.bsWm Is Nothing Then
                    csvDataAdapter = New DataAccess.CSV.CSVDataAdapter(gv.bsWmCsv, True)
                    csvDataAdapter.UseHeaderDescription = True
                    csvDataAdapter.Update(gv.dsWM, "wm")
                End If

                If Not gv.bsWd Is Nothing Then
                    csvDataAdapter = New DataAccess.CSV.CSVDataAdapter(gv.bsWdCsv, True)
                    csvDataAdapter.UseHeaderDescription = True
                    csvDataAdapter.Update(gv.dsWM, "wd")
                End If
            Catch exVerify As Exception
                bsMsgBox(Me, 41, "Unable to verify data saved! " & Microsoft.VisualBasic.vbCrLf & exVerify.Message, MsgBoxStyle.Critical)
                GoTo CleanUp
            End Try
            '..... Saving is done ......

            '.....Create transfer file ......
            If Not gv.bsTransa Is Nothing Then

                Dim fs As FileStream = Nothing
                Dim writer As Xml.XmlWriter = Nothing
                Dim xmlWriterSettings As Xml.XmlWriterSettings = Nothing

                Try
                    SetStatus("Creating XML to send")

                    Dim tempds As DataSet
                    ' Clone copies only the schema. RemoveAllButTable leaves the bstransa
                    ' structure, and its rows are imported further down. The DataSetName becomes
                    ' the root element name of the written XML.
                    tempds = gv.dsMain.Clone
                    tempds.DataSetName = "reader"

                    RemoveAllButTable(tempds, "bstransa")

                    ' Must exist before AddWorkOrderDataToXML runs, because that method adds rows
                    ' to it for every read-only column.
                    tempds.Tables.Add("readonlyfield")
                    With tempds.Tables("readonlyfield")
                        .Columns.Add(New DataColumn("dtable", Type.GetType("System.String")))
                        .Columns.Add(New DataColumn("dfield", Type.GetType("System.String")))
                    End With

                    'arWoidLowerUploaded will only contain WO entries if Gv.Preferences.SendCompletedSosOnly is True
                    arWoidLowerUploaded = AddWorkOrderDataToXML(tempds)
                    '..... End Work Order Data .....

                    Dim drOldDataRow As DataRow
                    ' Select with no filter returns all current rows, which are copied one by one
                    ' into the schema-only table.
                    Dim oldBsTransaRows() As DataRow = gv.dsMain.Tables("bstransa").Select
                    With tempds.Tables("bstransa")
                        For Each drOldDataRow In oldBsTransaRows
                            .ImportRow(drOldDataRow)
                        Next
                    End With

                    '..... Need to add RDRINTRO table .....
                    Main.BuildRdrIntroTable(tempds)

                    ' The old transfer file is removed first. FileMode.Create also truncates any
                    ' existing file.
                    Main.DeleteFile(gv.bsTransaXml)

                    fs = New FileStream(gv.bsTransaXml, FileMode.Create)
                    xmlWriterSettings = New Xml.XmlWriterSettings()
                    xmlWriterSettings.Indent = True
                    xmlWriterSettings.Encoding = System.Text.Encoding.ASCII
                    writer = Xml.XmlWriter.Create(fs, xmlWriterSettings)
                    ' IgnoreSchema writes only the data with no inline XSD; the hidden id columns
                    ' are left out.
                    tempds.WriteXml(writer, XmlWriteMode.IgnoreSchema)

                    ' The writer is flushed and closed before the stream so that its buffered
                    ' output reaches the file.
                    writer.Flush()
                    writer.Close()

                    fs.Flush()
                    fs.Close()

                    'Flag that there is data to send if any of the tables has rows
                    If tempds.Tables.Contains("bstransa") AndAlso tempds.Tables("bstransa").Rows.Count > 0 Then bNoData = True
                    ' Any wm or wd rows also count as data, so completed work orders are sent even
                    ' when there are no bstransa rows.
                    If tempds.Tables.Contains("wm") AndAlso tempds.Tables("wm").Rows.Count > 0 Then bNoData = True
                    If tempds.Tables.Contains("wd") AndAlso tempds.Tables("wd").Rows.Count > 0 Then bNoData = True

                    xmlWriterSettings = Nothing

                    tempds.Clear()
                    tempds = Nothing
                Catch excp4 As Exception
                    ' On failure the writer and the stream are closed so that the file handle is
                    ' released before the jump to CleanUp. Whatever was partly written stays on
                    ' disk.
                    If writer IsNot Nothing Then
                        writer.Flush()
                        writer.Close()
                    End If

                    If fs IsNot Nothing Then
                        fs.Flush()
                        fs.Close()
                    End If

                    If xmlWriterSettings IsNot Nothing Then
                        xmlWriterSettings = Nothing
                    End If

                    bsMsgBox(Me, 42, "Unable to create Transfer file. " & Microsoft.VisualBasic.vbCrLf & excp4.Message, MsgBoxStyle.Critical)
                    GoTo CleanUp
                End Try
                '..... Transfer file created .....
            End If

            Try
                SetStatus("Creating socket")
                tClient = New Net.Sockets.TcpClient()
            Catch excep As Exception
                bsMsgBox(Me, 43, "Unable to create TcpClient socket. " & Microsoft.VisualBasic.vbCrLf & excep.Message, MsgBoxStyle.Critical)
                GoTo CleanUp
            End Try

            ' tServerAddr is set here, because every path that failed to resolve it has already
            ' jumped to CleanUp.
            SetStatus("Please wait... Connecting to " & tServerAddr.ToString)
            Dim QUICK As New TimerStateClass()
            Try
                QUICK.TimerCanceled = False
                QUICK.SomeValue = 1
                ' Connect blocks until the PC accepts on gv.DraraDorServerIPPort or throws. All
                ' later traffic shares this one stream.
                tClient.Connect(New Net.IPEndPoint(tServerAddr, gv.DraraDorServerIPPort))
                tClientConnected = True
            Catch excep As Exception
                bsMsgBox(Me, 44, "Unable to connect to the PC. Please check these common issues:" & Microsoft.VisualBasic.vbCrLf & "1. DraraDor is not 'Waiting for Upload' on the PC." & Microsoft.VisualBasic.vbCrLf & "2. Handheld is not firmly seated in the cradle." & Microsoft.VisualBasic.vbCrLf & "3. Connection cable is loose." & Microsoft.VisualBasic.vbCrLf & "4. Mobile Device Center on the PC does not report a connection." & Microsoft.VisualBasic.vbCrLf & "5. PC firewall is blocking the connection.", MsgBoxStyle.Critical)
                ' The socket is closed here because CleanUp only drops the reference.
                tClient.Close()
                tClient = Nothing
                tClientConnected = False
                GoTo CleanUp
            End Try
            QUICK.TimerCanceled = True

            SetStatus("Creating data stream")
            Try
                tcpStream = tClient.GetStream()
            Catch excep5 As Exception
                tClient.Close()
                bsMsgBox(Me, 45, "Unable to establish data stream. " & Microsoft.VisualBasic.vbCrLf & excep5.Message, MsgBoxStyle.Critical)
                GoTo CleanUp
            End Try

            ' The intro string is passed to SendFile with True. The handheld data later passes a
            ' file path with False.
            Dim sUniqueString As String = Main.CreateRdrIntro()

            SetStatus("Sending Intro.")
            If bIsUploadSettingsGood Then _
                    bIsUploadSettingsGood = SendFile(tcpStream, sUniqueString, tServerAddr, "rdrintro", True, "Intro")

            ' Settings are requested first because the PC version, build date and popup type they
            ' carry decide which later files are requested.
            If bIsUploadSettingsGood Then _
                    bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "readersettings", gv.NewReaderSettingsCsv, "Handheld Settings", GlobalVars.CustomPopupType.None)

            If bIsUploadSettingsGood Then
                Dim newPcBuildDate As DateTime = Nothing
                Dim pcBsVersion1 As String = Nothing
                Dim newCustomPopupType As GlobalVars.CustomPopupType
                ' When the settings file cannot be read, the version becomes empty. Every later
                ' version comparison then fails, and the old-version check shows message 50.
                If Main.GetReaderSettingsFromFile(gv.NewReaderSettingsCsv, pcBsVersion1, newCustomPopupType, newPcBuildDate) Then
                    gv.PcBsVersion = pcBsVersion1
                    gv.UseCustomPopups = newCustomPopupType
                    gv.PcBuildDate = newPcBuildDate
                Else
                    gv.PcBsVersion = ""
                    gv.UseCustomPopups = GlobalVars.CustomPopupType.None
                    gv.PcBuildDate = Nothing
                End If
            Else
                ' After a failed settings transfer, PcBuildDate keeps its previous value, while
                ' the version and popup type are reset.
                gv.PcBsVersion = ""
                gv.UseCustomPopups = GlobalVars.CustomPopupType.None

            End If

            '....Request files....
            If bIsUploadSettingsGood Then _
                    bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "rdifile", gv.NewRdiFile, "Handheld " & gv.RdiExtension & " File", GlobalVars.CustomPopupType.None)

            ' Even if it is set to use the V2 file it may not get used if the file fails to load

            If gv.PcBsVersion >= "02.08.03.01" AndAlso _
                    gv.UseCustomPopups <> GlobalVars.CustomPopupType.None Then
                ' -1 marks "size unknown" and keeps the Fast Lookups download from starting.
                Dim iSize As Integer = -1
                If bIsUploadSettingsGood Then
                    bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bslookupsv2info", gv.NewbsLookupsV2Info, "Lookup Info", GlobalVars.CustomPopupType.None)
                    If bIsUploadSettingsGood Then
                        Dim sInfo As String = Main.FileToStr(gv.NewbsLookupsV2Info)
                        If Not sInfo Is Nothing Then
                            ' Parses the number between the filesize tags. The 10 is the length of
                            ' "<filesize>". Example: "<filesize>5000</filesize>" gives iStart 0
                            ' and takes 4 characters from offset 10, which is 5000; two token
                            ' lengths plus 1 are then added.
                            Dim iStart As Integer = sInfo.IndexOf("<filesize>")
                            Dim iStop As Integer = sInfo.IndexOf("</filesize>")

                            If iStart > -1 AndAlso iStop > -1 AndAlso iStop > iStart Then
                                iSize = CType(sInfo.Substring(iStart + 10, iStop - iStart - 10), Integer) _
                                        + (2 * gv.tok_BsLookupsV2.Length) + 1
                            End If
                        End If
                    End If
                End If

                ' Use twice the size as it is compressed when it is sent and when it is being unpacked
                Dim lNeeded As Long = iSize * 2L
                ' When iSize is -1, lNeeded is -2, but that case is caught by the iSize test
                ' before the space test.
                Dim lAvailable As ULong = Main.AvailableDiskSpace(Path.GetDirectoryName(gv.NewbsLookupsV2))

                ' A failed info request resets the chain flag to True, so the standard lookup
                ' requests below still run.
                If Not bIsUploadSettingsGood Then
                    bsMsgBox(Me, 46, "Unable to obtain Fast lookup information. Will attempt attempt to obtain standard lookup data.", MsgBoxStyle.Exclamation)
                    bIsUploadSettingsGood = True
                ElseIf iSize = -1 Then
                    bsMsgBox(Me, 47, "Unable to determine file size for the Fast lookup information. Will attempt attempt to obtain standard lookup data.", MsgBoxStyle.Exclamation)
                ElseIf lAvailable < lNeeded Then
                    bsMsgBox(Me, 48, "Insufficient room in folder [" & _
                                        Path.GetDirectoryName(gv.NewbsLookupsV2) & _
                                        "] to hold all of the Fast lookup information." & Microsoft.VisualBasic.vbCrLf & Microsoft.VisualBasic.vbCrLf & _
                                        Format(lAvailable, "###,###,###,###,##0") & " available" & Microsoft.VisualBasic.vbCrLf & _
                                        Format(lNeeded, "###,###,###,###,##0") & " needed" & Microsoft.VisualBasic.vbCrLf & Microsoft.VisualBasic.vbCrLf & _
                                        "Will attempt attempt to obtain standard lookup data.", MsgBoxStyle.Exclamation)
                Else
                    ' gv.UseCustomPopups is restored at the end only if something fails to sent
                    gv.UseCustomPopups = GlobalVars.CustomPopupType.V2
                    ' The current lookup list is replaced before the download. The saved reference
                    ' is put back at the end if Reload_New_Files returns False.
                    gv.NewbsLookupsFile = New List(Of LookupListItem)
                    bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bslookupsv2", gv.NewbsLookupsV2, "Fast Lookups", GlobalVars.CustomPopupType.V2, iSize)
                    If Not bIsUploadSettingsGood Then
                        ' Switching to Original makes the next block's version and type test
                        ' match, and the chain flag is reset so that block runs unless the user
                        ' cancelled.
                        gv.UseCustomPopups = GlobalVars.CustomPopupType.Original
                        bsMsgBox(Me, 49, "Unable to obtain Fast lookup information. Will attempt attempt to obtain standard lookup data.", MsgBoxStyle.Exclamation)
                        bIsUploadSettingsGood = Not CancelFileRetrieval
                    End If
                End If
            End If

            ' Versions are compared as strings. That ordering matches numeric order only while
            ' every part keeps its two-digit form.
            If gv.PcBsVersion > "02.03.03.00" AndAlso _
                    gv.UseCustomPopups = GlobalVars.CustomPopupType.Original Then
                If bIsUploadSettingsGood Then
                    bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bslookupscsv", gv.NewbsLookupsCsv, "Custom Lookups", GlobalVars.CustomPopupType.Original)
                    If Not bIsUploadSettingsGood Then gv.UseCustomPopups = GlobalVars.CustomPopupType.None
                End If
            End If

            ' An empty version compares below any version string, which is how a failed settings
            ' read reaches message 50.
            If gv.PcBsVersion < "02.03.03.13" Then
                If gv.PcBsVersion.Length = 0 Then
                    bsMsgBox(Me, 50, "The configuration on the PC is set to NOT send Lookup, Tag and Take information. Unable to determine PC version number.", MsgBoxStyle.Critical)
                Else
                    bsMsgBox(Me, 51, "The version of Bar|Scan on the PC is too old to work properly with this Handheld program. Please contact your Bar|Scan administrator and update the PC to the latest version or you will lose data.", MsgBoxStyle.Critical)
                End If
            End If

            ' Check to see if the PC should be able to set options in Windows preferences.
            sDt = New Date(2012, 9, 19)
            ' AndAlso short-circuits, so RqstFile runs only when the version and build date
            ' qualify. Its result does not touch the chain flag, so a failure here never stops the
            ' later requests.
            If gv.PcBsVersion >= "02.08.03.01" AndAlso _
                    gv.PcBuildDate <> Nothing AndAlso _
                    gv.PcBuildDate >= sDt AndAlso _
                    RqstFile(tcpStream, tServerAddr, "uploadinfo", gv.NewUploadInfoXml, "Upload Information", GlobalVars.CustomPopupType.None) Then
                Main.ProcessUploadInfo(gv.NewUploadInfoXml, True)
            End If


            ' The individual lookup CSVs are requested only when neither the Fast nor the Custom
            ' lookups are in use.
            If gv.UseCustomPopups = GlobalVars.CustomPopupType.None Then
                '....Request file CONDITION.CSV....
                If bIsUploadSettingsGood Then _
                        bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bscondcsv", gv.NewbsCondCsv, "Condition", GlobalVars.CustomPopupType.None)

                '....Request file STATUS.CSV.....
                If bIsUploadSettingsGood Then _
                        bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bsstatcsv", gv.NewbsStatCsv, "Status", GlobalVars.CustomPopupType.None)

                '....Request file ORG.CSV.....
                If bIsUploadSettingsGood Then _
                        bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bsorgcsv", gv.NewbsOrgCsv, "Organization", GlobalVars.CustomPopupType.None)

                '....Request file CATALOG.CSV.....
                If bIsUploadSettingsGood Then _
                        bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bscatalogcsv", gv.NewbsCatalogCsv, "Catalog", GlobalVars.CustomPopupType.None)

                ' Location and Owner lists exist only for PC versions above this one.
                If gv.PcBsVersion > "02.03.02.01" Then
                    '....Request file LOC.CSV.....
                    If bIsUploadSettingsGood Then _
                            bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bsloccsv", gv.NewbsLocCsv, "Location", GlobalVars.CustomPopupType.None)

                    '....Request file OWNER.CSV.....
                    If bIsUploadSettingsGood Then _
                            bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bsownercsv", gv.NewbsOwnerCsv, "Owner", GlobalVars.CustomPopupType.None)
                End If
            End If

            If bIsUploadSettingsGood Then _
                    bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "readertagfields", gv.NewReaderTagFieldsCsv, "Handheld Fields-Tag", GlobalVars.CustomPopupType.None)

            If bIsUploadSettingsGood Then _
                    bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "readertakfields", gv.NewReaderTakeFieldsCsv, "Handheld Fields-Take", GlobalVars.CustomPopupType.None)

            If gv.PcBsVersion >= "02.09.02.01" Then
                If bIsUploadSettingsGood Then _
                        bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bswoxml", gv.NewbsWoXml, "Service Order", GlobalVars.CustomPopupType.None)
            End If

            If gv.PcBsVersion >= "03.02.02.01" Then
                If bIsUploadSettingsGood Then _
                        bIsUploadSettingsGood = RqstFile(tcpStream, tServerAddr, "bshrules", gv.NewbsHrulesPath, "Validation Rules", GlobalVars.CustomPopupType.None)
            End If

            ' Handheld data goes last and only when every gated request succeeded and bNoData
            ' marks rows to send.
            If bIsUploadSettingsGood Then
                '....Transfer the BsTransa ....
                If bNoData Then
                    SetStatus("Sending Handheld data.")
                    bIsUploadSettingsGood = SendFile(tcpStream, gv.bsTransaXml, tServerAddr, "rdrfile", False, "Handheld Data")
                End If
            End If

            SetStatus("Closing data stream")
            ' The stream is closed before the client; CleanUp then releases the reference.
            tcpStream.Close()
            tClient.Close()
        End If

        ' Work orders count as sent back only after a fully successful session, so a failed send
        ' uploads them again next time. Duplicates are not added.
        If bIsUploadSettingsGood Then
            For i As Integer = 0 To arWoidLowerUploaded.Count - 1
                If gv.Preferences.WoAlreadySentBack.Contains(arWoidLowerUploaded(i)) = False Then
                    gv.Preferences.WoAlreadySentBack.Add(arWoidLowerUploaded(i))
                End If
            Next
        End If

        ' If the newly received files fail to load, the version, build date, popup type and lookup
        ' list saved at entry are restored. This undoes the changes made during the exchange.
        If Not Reload_New_Files(bIsUploadSettingsGood, Nothing) Then
            gv.PcBsVersion = sPcBsVersion
            gv.PcBuildDate = PcBuildDate
            gv.UseCustomPopups = CustomPopupType
            gv.NewbsLookupsFile = alNewbsLookuups
        End If

' Reached by every early failure, which skips the bookkeeping and reload above, and also by the
' normal path.
CleanUp:
        tClient = Nothing
        tClientConnected = False

        SetStatus(Nothing)
    End Sub

End Class
End Namespace
