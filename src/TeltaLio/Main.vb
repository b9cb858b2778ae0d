Option Strict On
Option Explicit On 

Imports System
Imports System.IO
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Text

Namespace TeltaLio
Partial Module Main

    ''' <summary>
    ''' Windows CE kernel call used only by GetDeviceID. The caller passes the output buffer's size
    ''' twice: in nOutBufSize and in the buffer's first four bytes. On success the call fills the
    ''' buffer. On failure it returns False, and the error code is read afterwards with
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    Public Declare Function KernelIoControl Lib "CoreDll.dll" _
                            Alias "KernelIoControl" _
                            (ByVal dwIoControlCode As Int32, _
                             ByVal lpInBuf As IntPtr, _
                             ByVal nInBufSize As Int32, _
                             ByVal lpOutBuf() As [Byte], _
                             ByVal nOutBufSize As Int32, _
                             ByRef lpBytesReturned As Int32) As Boolean

    ''' <summary>
    ''' gv holds the shared application state: the DataSet dsMain, the CSV and XML paths, the loaded
    ''' tables with their views, and Preferences. Every routine below reads or replaces its members.
    ''' The Ini routines take their own fMain parameter, which hides this module-level field inside
    ''' them.
    ''' </summary>
    Public gv As GlobalVars, fMain As frmMain
    ''' <summary>
    ''' Passed to every BsFileStream opened here, so the file streams this module opens are created
    ''' through the same tracker.
    ''' </summary>
    Public FsTracker As FileStreamTracker
    ''' <summary>
    ''' Control code that GetDeviceID sends to KernelIoControl, with no input buffer and an output
    ''' buffer that the call fills.
    ''' </summary>
    Private Const IOCTL_HAL_GET_DEVICEID As Int32 = &H1010054

    ''' <summary>
    ''' Returns the device ID as a hex string built from the hardware and software byte ranges that
    ''' the kernel reports. It grows the buffer until the call succeeds, then reads the offsets in
    ''' the header. When the result is exactly 32 hex characters, it is formatted with dashes.
    ''' Throws NotSupportedException or Win32Exception instead of returning an empty value.
    ''' </summary>
    Public Function GetDeviceID() As String
        Dim fGotID As Boolean
        Dim tmpErr As Int32
        ' Twenty bytes are just enough for the five Int32 header fields read below, so the first
        ' call usually fails with a size error and the loop retries.
        Dim outBuff() As Byte = New [Byte](19) {}
        Dim cb As Int32
        Dim rc As Boolean
        Dim lastErr As Int32
        Dim startOffset As Int32
        Dim hwByteCount As Int32
        Dim swStartOffset As Int32
        Dim swByteCount As Int32
        Dim sb As StringBuilder
        Dim I As Int32

        fGotID = False
        cb = outBuff.Length
        ' The buffer's own size goes into its first Int32 because the call reads the size from
        ' there, not only from nOutBufSize.
        BitConverter.GetBytes(cb).CopyTo(outBuff, 0)
        tmpErr = 0
        ' Loops until the call succeeds. Each failure either throws or enlarges the buffer, so the
        ' loop only repeats after a resize.
        Do Until fGotID
            rc = KernelIoControl(IOCTL_HAL_GET_DEVICEID, IntPtr.Zero, 0, outBuff, cb, tmpErr)
            If rc Then
                fGotID = True
            Else
                lastErr = Marshal.GetLastWin32Error
                Select Case lastErr
                    ' Code 50 means the device cannot return an ID at all, so retrying is
                    ' pointless and the caller gets NotSupportedException with the Win32 code
                    ' inside.
                    Case 50
                        Throw New NotSupportedException("IOCTL_HAL_GET_DEVICEID is not supported on this device", _
                                                        New Win32Exception(lastErr))
                    ' On code 122 the call has written the size it needs into the first four
                    ' bytes. That value becomes the new buffer length and is written back into the
                    ' new buffer's header before the retry.
                    Case 122
                        cb = BitConverter.ToInt32(outBuff, 0)
                        ' VB array bounds are inclusive, so New Byte(cb) allocates cb + 1 bytes.
                        ' cb itself stays the size passed to the call.
                        outBuff = New [Byte](cb) {}
                        BitConverter.GetBytes(cb).CopyTo(outBuff, 0)
                    Case Else
                        Throw New Win32Exception(lastErr, "Unexpected error")
                End Select
            End If
        Loop


        ' After success the header holds, in order: the size, the hardware ID's offset and byte
        ' count, and the software ID's offset and byte count. All offsets count from the start of
        ' outBuff.
        startOffset = BitConverter.ToInt32(outBuff, 4)
        hwByteCount = BitConverter.ToInt32(outBuff, 8)
        swStartOffset = BitConverter.ToInt32(outBuff, 12)
        swByteCount = BitConverter.ToInt32(outBuff, 16)
        sb = New StringBuilder()
        ' Each byte becomes two uppercase hex digits. Hardware bytes come first and software bytes
        ' follow, so 6 + 10 bytes give 32 characters.
        For I = startOffset To startOffset + hwByteCount - 1
            sb.Append(String.Format("{0:X2}", outBuff(I)))
        Next
        For I = swStartOffset To swStartOffset + swByteCount - 1
            sb.Append(String.Format("{0:X2}", outBuff(I)))
        Next
        ' Keeps only the first 32 hex characters, which is 16 bytes. Any bytes beyond that in the
        ' software part are dropped.
        If sb.Length > 32 Then
            sb.Remove(32, sb.Length - 32)
        End If
        ' Only a result of exactly 32 characters gets dashes. Each insert shifts the later
        ' positions, so dashes at 8, 13, 18 and 23 give an 8-4-4-4-12 layout, such as
        ' 0011...-2233-.... A shorter ID is returned without dashes.
        If sb.Length = 32 Then
            sb.Insert(8, "-")
            sb.Insert(13, "-")
            sb.Insert(18, "-")
            sb.Insert(23, "-")
        End If
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Reads a small settings file of one header line of field names and one line of values,
    ''' matched by column position. It returns the version, popup mode and build date through ByRef
    ''' arguments and writes the config name, e-mail defaults and ID parsing into gv. Returns True
    ''' only when the file exists, has at least two lines and parses without an exception.
    ''' </summary>
    Public Function GetReaderSettingsFromFile(ByVal FileToLoad As String, ByRef BsVersion As String, ByRef UseCusPups As GlobalVars.CustomPopupType, ByRef PcBuildDate As DateTime) As Boolean
        ' b(500) is a 501-byte buffer, and only one Read is made, so anything past the first 501
        ' bytes of the file is never seen.
        Dim b(500) As Byte, bsCfg As String, arrInfo() As String, fsIn As FileStream, StringCount As Integer
        Dim fldTypes() As String, fldValues() As String
        Dim cntr As Integer, useCusPupsStr As String, TmpEMailFrom As String, TmpEMailTo As String, tmpEmailOn As String, tmpUidIntStr As String, tmpBuildDateStr As String
        Dim fOK As Boolean = False

        ' These outputs are reset before the file is read. PcBuildDate is not reset, so the
        ' caller's value stays when the file has no pcbuilddate value.
        BsVersion = ""
        UseCusPups = GlobalVars.CustomPopupType.None
        gv.CurrentConfigName = ""
        Try
            If File.Exists(FileToLoad) Then
                ' The file is opened with FileShare.None, closed right after the single read, and
                ' the reference dropped before any parsing.
                fsIn = New BsFileStream(FsTracker, FileToLoad, FileMode.Open, FileAccess.Read, FileShare.None)
                StringCount = fsIn.Read(b, 0, b.Length)
                fsIn.Close()
                fsIn = Nothing
                bsCfg = System.Text.Encoding.ASCII.GetString(b, 0, StringCount)

                ' Splitting on both CR and LF turns a CRLF line break into an empty entry. With
                ' CRLF endings, arrInfo(1) is "" and the values are in arrInfo(2).
                arrInfo = bsCfg.Split(ControlChars.Lf, ControlChars.Cr)
                If arrInfo.Length > 1 Then
                    fldTypes = arrInfo(0).Split(","c)
                    fldValues = arrInfo(1).Split(","c)
                    ' An empty or short second entry splits into fewer than three values, so the
                    ' third entry is used instead. For "a,b,c" CRLF "1,2,3", arrInfo is {"a,b,c",
                    ' "", "1,2,3"}, and fldValues becomes {"1","2","3"}.
                    If fldValues.Length < 3 Then
                        fldValues = arrInfo(2).Split(","c)
                    End If
                    ' Field names are compared in lower case and their values are taken from the
                    ' same position. Unknown names are skipped. If there are fewer values than
                    ' names, the index throws, and the outer Catch makes the function return
                    ' False.
                    For cntr = 0 To fldTypes.Length - 1
                        Select Case LCase(fldTypes(cntr))
                            Case "pcbsversion"
                                BsVersion = fldValues(cntr).Replace(Chr(34), "")
                            Case "usecuspups"
                                useCusPupsStr = UCase(fldValues(cntr))
                                ' "Y" is tested first, so "YES" and "Y" give Original. "V2"
                                ' contains no Y and so reaches the second test. Any other value,
                                ' such as "NO", gives None.
                                If useCusPupsStr.IndexOf("Y") > -1 Then
                                    UseCusPups = GlobalVars.CustomPopupType.Original
                                ElseIf useCusPupsStr.IndexOf("V2") > -1 Then
                                    UseCusPups = GlobalVars.CustomPopupType.V2
                                Else
                                    UseCusPups = GlobalVars.CustomPopupType.None
                                End If
                            Case "configname"
                                gv.CurrentConfigName = fldValues(cntr).Replace(Chr(34), "")
                            Case "deveaddr"
                                TmpEMailFrom = fldValues(cntr).Replace(Chr(34), "")
                                ' The sender address is overwritten only by a non-blank value, and
                                ' it is stored trimmed and lower-cased. The same applies to the
                                ' admin address below.
                                If TmpEMailFrom.Trim.Length > 0 Then
                                    gv.Preferences.Email_DftSendFrom = TmpEMailFrom.Trim.ToLower
                                End If
                            Case "admeaddr"
                                TmpEMailTo = fldValues(cntr).Replace(Chr(34), "")
                                If TmpEMailTo.Trim.Length > 0 Then
                                    gv.Preferences.Email_DftSendTo = TmpEMailTo.Trim.ToLower
                                End If
                            Case "emailon"
                                tmpEmailOn = fldValues(cntr).Replace(Chr(34), "")
                                If tmpEmailOn.Trim.Length > 0 Then
                                    ' The blank check uses the value without quotes, but the Y
                                    ' test reads the raw value. "Y", "Yes" or "\"y\"" all turn
                                    ' e-mail on, and anything else non-blank turns it off.
                                    gv.Preferences.Email_UseEmail = (UCase(fldValues(cntr)).IndexOf("Y") > -1)
                                End If
                            Case "uidinterpretation"
                                tmpUidIntStr = fldValues(cntr).Replace(Chr(34), "")
                                If tmpUidIntStr.Trim.Length > 0 Then
                                    ' Only "aonly" and "af" are recognised, in any case and after
                                    ' trimming. Any other text leaves the current
                                    ' UIDInterpretation unchanged.
                                    If tmpUidIntStr.Trim.ToLower = "aonly" Then
                                        gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetOnly
                                    ElseIf tmpUidIntStr.Trim.ToLower = "af" Then
                                        gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetAndFields
                                    End If
                                End If
                            Case "pcbuilddate"
                                tmpBuildDateStr = fldValues(cntr).Replace(Chr(34), "")
                                If tmpBuildDateStr.Trim.Length > 0 Then
                                    ' The date is first set to DateTime(0), so a value that cannot
                                    ' be parsed leaves the minimum date and not the caller's
                                    ' earlier value.
                                    PcBuildDate = New DateTime(0)
                                    Try
                                        PcBuildDate = DateTime.Parse(tmpBuildDateStr)
                                    Catch ex As Exception
                                        ' LEAVE DATE =01/01/0001 OF NOTHING
                                    End Try
                                End If
                            ' These width fields are recognised but have no effect here.
                            Case "initialswidth"

                            Case "catcodewidth"

                            Case "catnumwidth"

                        End Select
                    Next
                    ' for PC b.s until March 18, 2014 we used Yes/No to indicate new b.s rules;  
                    ' after that date we use Y and V2 -- this is to allow testing of the new rules before releasing to all
                    If BsVersion >= "02.08.03.01" AndAlso UseCusPups = GlobalVars.CustomPopupType.Original Then
                        UseCusPups = GlobalVars.CustomPopupType.V2
                    End If
                    ' Success needs at least two lines. A one-line file leaves fOK False, with the
                    ' reset defaults still in the outputs.
                    fOK = True
                End If
            End If
        Catch ex As Exception
        End Try
        ' Any exception is swallowed and gives False. Outputs already assigned before the failure
        ' keep their values.
        Return fOK

    End Function

    ''' <summary>
    ''' Drops one lookup table and its two views. The references are ByRef, so the caller's gv
    ''' fields become Nothing. Nothing happens if BaseTable is already Nothing or dsMain does not
    ''' exist. In that case the views are left as they were.
    ''' </summary>
    Public Sub ClearTable(ByVal TableName As String, ByRef BaseTable As DataTable, ByRef BaseView As DataView, ByRef UserView As DataView)
        If BaseTable Is Nothing = False AndAlso gv.dsMain Is Nothing = False Then
            BaseView = Nothing
            UserView = Nothing
            ' Removal is by name, so the table named TableName is taken out of dsMain even if it
            ' is no longer the same object as BaseTable.
            If gv.dsMain.Tables.Contains(TableName) Then
                gv.dsMain.Tables.Remove(TableName)
            End If
            BaseTable = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the catalog table from its CSV file in four steps: clear the old table, load the
    ''' file into dsMain, discard it if it is empty, then set captions and two sorted views. With no
    ''' usable rows, gv.bsCatalog and both views stay Nothing.
    ''' </summary>
    Public Sub IniBsCatalog(ByVal fMain As frmMain)
        Dim tDesc As String, bsTmp As String

        tDesc = "Initializing Catalogs"
        If fMain Is Nothing = False Then
            fMain.SetStatus(tDesc, 1)
        End If
        Try
            bsTmp = "bscatalog"
            ' The old table must be removed before Fill. Otherwise it would still be in dsMain
            ' under the same name when the new data is loaded.
            ClearTable(bsTmp, gv.bsCatalog, gv.bsCatalogView, gv.bsCatalogUserView)

            ' When NewToStdCsv returns False, the routine stops with the old table already cleared
            ' and no new one loaded.
            If Not NewToStdCsv(gv.bsCatalogCsv, gv.NewbsCatalogCsv, "Catalog") Then
                Exit Sub
            End If

            If File.Exists(gv.bsCatalogCsv) Then
                Dim da As Drarador.DataAccess.CSV.CSVDataAdapter
                da = New Drarador.DataAccess.CSV.CSVDataAdapter(gv.bsCatalogCsv, True)
                Try
                    ' Fill creates or fills the table named bscatalog inside dsMain and reports
                    ' progress to fMain with tDesc. The gv field is then pointed at that table by
                    ' name.
                    da.Fill(gv.dsMain, bsTmp, tDesc, fMain)
                    gv.bsCatalog = gv.dsMain.Tables(bsTmp)
                    ' A table with no rows is treated as no catalog at all. Later code can then
                    ' test gv.bsCatalog for Nothing instead of counting rows.
                    If gv.bsCatalog.Rows.Count <= 0 Then
                        gv.dsMain.Tables.Remove(bsTmp)
                        gv.bsCatalog = Nothing
                    End If
                Catch ex As Exception
                    ' A Fill that fails partway may leave a half-loaded table in dsMain. It is
                    ' removed so the next call starts clean and ClearTable is not needed.
                    If gv.dsMain.Tables.Contains(bsTmp) Then
                        gv.dsMain.Tables.Remove(bsTmp)
                    End If
                    gv.bsCatalog = Nothing
                End Try
            End If
            ' Captions are set only for columns the CSV actually has. Missing columns are skipped
            ' rather than added.
            If gv.bsCatalog Is Nothing = False Then
                If gv.bsCatalog.Columns.Contains("ca_no") Then
                    gv.bsCatalog.Columns("ca_no").Caption = "Catalog"
                End If
                If gv.bsCatalog.Columns.Contains("type") Then
                    gv.bsCatalog.Columns("type").Caption = "Type"
                End If
                If gv.bsCatalog.Columns.Contains("desc") Then
                    gv.bsCatalog.Columns("desc").Caption = "Description"
                End If
                If gv.bsCatalog.Columns.Contains("mv_name") Then
                    gv.bsCatalog.Columns("mv_name").Caption = "Mfr"
                End If
                If gv.bsCatalog.Columns.Contains("mv_tagno") Then
                    gv.bsCatalog.Columns("mv_tagno").Caption = "MfrTag#"
                End If
                If gv.bsCatalog.Columns.Contains("mv_partno") Then
                    gv.bsCatalog.Columns("mv_partno").Caption = "MfrPart#"
                End If
                If gv.bsCatalog.Columns.Contains("mv_line") Then
                    gv.bsCatalog.Columns("mv_line").Caption = "MfrLine"
                End If
                If gv.bsCatalog.Columns.Contains("width") Then
                    gv.bsCatalog.Columns("width").Caption = "Width"
                End If
                If gv.bsCatalog.Columns.Contains("depth") Then
                    gv.bsCatalog.Columns("depth").Caption = "Depth"
                End If
                If gv.bsCatalog.Columns.Contains("height") Then
                    gv.bsCatalog.Columns("height").Caption = "Height"
                End If
                ' AcceptChanges marks every loaded row as unchanged, so later edits can be told
                ' apart from the imported data.
                gv.bsCatalog.AcceptChanges()
                ' Two separate DataViews over the same table, both sorted by ca_no. Changing Sort
                ' or RowFilter on the user view leaves bsCatalogView unchanged.
                gv.bsCatalogView = New DataView
                gv.bsCatalogView.Table = gv.bsCatalog
                gv.bsCatalogView.Sort = "ca_no"
                gv.bsCatalogView.ApplyDefaultSort = True
                gv.bsCatalogUserView = New DataView
                gv.bsCatalogUserView.Table = gv.bsCatalog
                gv.bsCatalogUserView.Sort = "ca_no"
                gv.bsCatalogUserView.ApplyDefaultSort = True
            End If
        Catch ex As Exception
            ' Any other failure, including in ClearTable or NewToStdCsv, ends here with a critical
            ' message, and the catalog fields may be left Nothing.
            bsMsgBox(Nothing, 542, "Problem initializing CATALOG table. " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the condition codes the same way as the catalog. If the file is missing, empty or
    ''' unreadable, it builds a built-in four-row list instead, so a condition table exists after
    ''' every run that gets past NewToStdCsv.
    ''' </summary>
    Public Sub InibsCond(ByVal fMain As frmMain)
        Dim tDesc As String, bsTmp As String

        tDesc = "Initializing Condition List"
        If fMain Is Nothing = False Then
            fMain.SetStatus(tDesc, 1)
        End If
        Try
            bsTmp = "bscond"
            ClearTable(bsTmp, gv.bsCond, gv.bsCondView, gv.bsCondUserView)

            If Not NewToStdCsv(gv.bsCondCsv, gv.NewbsCondCsv, "Condition") Then
                Exit Sub
            End If

            If File.Exists(gv.bsCondCsv) Then
                Dim da As Drarador.DataAccess.CSV.CSVDataAdapter
                da = New Drarador.DataAccess.CSV.CSVDataAdapter(gv.bsCondCsv, True)
                Try
                    da.Fill(gv.dsMain, bsTmp, tDesc, fMain)
                    gv.bsCond = gv.dsMain.Tables(bsTmp)
                    If gv.bsCond.Rows.Count <= 0 Then
                        gv.dsMain.Tables.Remove(bsTmp)
                        gv.bsCond = Nothing
                    End If
                Catch ex As Exception
                    If gv.dsMain.Tables.Contains(bsTmp) Then
                        gv.dsMain.Tables.Remove(bsTmp)
                    End If
                    gv.bsCond = Nothing
                End Try
            End If
            ' Reached when the file is missing, had no rows or failed to load. The defaults are
            ' not used when NewToStdCsv returns False, because the routine has already exited.
            If gv.bsCond Is Nothing Then
                ' create new table & add to dsMain
                gv.bsCond = New DataTable(bsTmp)
                gv.bsCond.Columns.Add("cn_code", Type.GetType("System.String"))
                gv.bsCond.Columns.Add("cn_desc", Type.GetType("System.String"))
                ' default descriptions
                gv.bsCond.Rows.Add(New String() {"F", "FAIR"})
                gv.bsCond.Rows.Add(New String() {"G", "GOOD"})
                gv.bsCond.Rows.Add(New String() {"NA", "NOT APPLICABLE"})
                gv.bsCond.Rows.Add(New String() {"P", "POOR"})
                ' The default table is added to dsMain under bscond, so the next ClearTable call
                ' can find it by name and remove it.
                gv.dsMain.Tables.Add(gv.bsCond)
            End If
            ' After the fallback above, this test only fails if the fallback itself threw.
            If gv.bsCond Is Nothing = False Then
                If gv.bsCond.Columns.Contains("cn_code") Then
                    gv.bsCond.Columns("cn_code").Caption = "Condition"
                End If
                If gv.bsCond.Columns.Contains("cn_desc") Then
                    gv.bsCond.Columns("cn_desc").Caption = "Description"
                End If
                gv.bsCond.AcceptChanges()
                ' create new default sort & user view
                gv.bsCondView = New DataView
                gv.bsCondView.Table = gv.bsCond
                ' Sorted by cn_code, the defaults come out as F, G, NA, P.
                gv.bsCondView.Sort = "cn_code"
                gv.bsCondView.ApplyDefaultSort = True
                gv.bsCondUserView = New DataView
                gv.bsCondUserView.Table = gv.bsCond
                gv.bsCondUserView.Sort = "cn_code"
                gv.bsCondUserView.ApplyDefaultSort = True
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 500, "Problem initializing COND table. " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the location list like the catalog but has no fallback. A missing, empty or failed
    ''' file leaves gv.bsLoc and its views Nothing.
    ''' </summary>
    Public Sub InibsLoc(ByVal fMain As frmMain)
        Dim tDesc As String, bsTmp As String

        tDesc = "Initializing Location List"
        If fMain Is Nothing = False Then
            fMain.SetStatus(tDesc, 1)
        End If
        Try
            bsTmp = "bsloc"
            ClearTable(bsTmp, gv.bsLoc, gv.bsLocView, gv.bsLocUserView)

            If Not NewToStdCsv(gv.bsLocCsv, gv.NewbsLocCsv, "Location") Then
                Exit Sub
            End If

            If File.Exists(gv.bsLocCsv) Then
                Dim da As Drarador.DataAccess.CSV.CSVDataAdapter
                da = New Drarador.DataAccess.CSV.CSVDataAdapter(gv.bsLocCsv, True)
                Try
                    da.Fill(gv.dsMain, bsTmp, tDesc, fMain)
                    gv.bsLoc = gv.dsMain.Tables(bsTmp)
                    If gv.bsLoc.Rows.Count <= 0 Then
                        gv.dsMain.Tables.Remove(bsTmp)
                        gv.bsLoc = Nothing
                    End If
                Catch ex As Exception
                    If gv.dsMain.Tables.Contains(bsTmp) Then
                        gv.dsMain.Tables.Remove(bsTmp)
                    End If
                    gv.bsLoc = Nothing
                End Try
            End If
            ' An empty first branch: when there is no table, nothing more is done.
            If gv.bsLoc Is Nothing Then
            Else
                If gv.bsLoc.Columns.Contains("prjreg") Then
                    gv.bsLoc.Columns("prjreg").Caption = "Region"
                End If
                If gv.bsLoc.Columns.Contains("bldg") Then
                    gv.bsLoc.Columns("bldg").Caption = "Bldg"
                End If
                If gv.bsLoc.Columns.Contains("floor") Then
                    gv.bsLoc.Columns("floor").Caption = "Floor"
                End If
                If gv.bsLoc.Columns.Contains("rm_area") Then
                    gv.bsLoc.Columns("rm_area").Caption = "Room"
                End If
                If gv.bsLoc.Columns.Contains("xlo05") Then
                    gv.bsLoc.Columns("xlo05").Caption = "Vault"
                End If
                If gv.bsLoc.Columns.Contains("xlo06") Then
                    gv.bsLoc.Columns("xlo06").Caption = "Row"
                End If
                If gv.bsLoc.Columns.Contains("xlo07") Then
                    gv.bsLoc.Columns("xlo07").Caption = "Bay"
                End If
                If gv.bsLoc.Columns.Contains("xlo08") Then
                    gv.bsLoc.Columns("xlo08").Caption = "Slot"
                End If
                If gv.bsLoc.Columns.Contains("xlo09") Then
                    gv.bsLoc.Columns("xlo09").Caption = "Level"
                End If
                If gv.bsLoc.Columns.Contains("xltype") Then
                    gv.bsLoc.Columns("xltype").Caption = "Type"
                End If
                If gv.bsLoc.Columns.Contains("rm_tag") Then
                    gv.bsLoc.Columns("rm_tag").Caption = "Rm Tag"
                End If
                If gv.bsLoc.Columns.Contains("loc_desc") Then
                    gv.bsLoc.Columns("loc_desc").Caption = "Description"
                End If
                If gv.bsLoc.Columns.Contains("ow_org") Then
                    gv.bsLoc.Columns("ow_org").Caption = "Org"
                End If
                If gv.bsLoc.Columns.Contains("sqft") Then
                    gv.bsLoc.Columns("sqft").Caption = "SqFt"
                End If
                gv.bsLoc.AcceptChanges()

                gv.bsLocView = New DataView
                gv.bsLocView.Table = gv.bsLoc
                ' The views sort by whatever column comes first in the CSV, not by a fixed name,
                ' so changing the column order in the file changes the sort.
                gv.bsLocView.Sort = gv.bsLoc.Columns(0).ColumnName
                gv.bsLocView.ApplyDefaultSort = True
                gv.bsLocUserView = New DataView
                gv.bsLocUserView.Table = gv.bsLoc
                gv.bsLocUserView.Sort = gv.bsLoc.Columns(0).ColumnName
                gv.bsLocUserView.ApplyDefaultSort = True
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 505, "Problem initializing gv.bsLoc table. " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the organization list in the same clear, load, discard-if-empty, caption and views
    ''' sequence as the catalog, sorted by ow_org and with no fallback.
    ''' </summary>
    Public Sub IniBsOrg(ByVal fMain As frmMain)
        Dim tDesc As String, bsTmp As String

        tDesc = "Initializing Organizations"
        If fMain Is Nothing = False Then
            fMain.SetStatus(tDesc, 1)
        End If

        Try
            bsTmp = "bsorg"
            ClearTable(bsTmp, gv.bsOrg, gv.bsOrgView, gv.bsOrgUserView)

            If Not NewToStdCsv(gv.bsOrgCsv, gv.NewbsOrgCsv, "Organization") Then
                Exit Sub
            End If

            If File.Exists(gv.bsOrgCsv) Then
                Dim da As Drarador.DataAccess.CSV.CSVDataAdapter
                da = New Drarador.DataAccess.CSV.CSVDataAdapter(gv.bsOrgCsv, True)
                Try
                    da.Fill(gv.dsMain, bsTmp, tDesc, fMain)
                    gv.bsOrg = gv.dsMain.Tables(bsTmp)
                    If gv.bsOrg.Rows.Count <= 0 Then
                        gv.dsMain.Tables.Remove(bsTmp)
                        gv.bsOrg = Nothing
                    End If
                Catch ex As Exception
                    If gv.dsMain.Tables.Contains(bsTmp) Then
                        gv.dsMain.Tables.Remove(bsTmp)
                    End If
                    gv.bsOrg = Nothing
                End Try
            End If
            If gv.bsOrg Is Nothing = False Then
                If gv.bsOrg.Columns.Contains("ow_org") Then
                    gv.bsOrg.Columns("ow_org").Caption = "Org"
                End If
                If gv.bsOrg.Columns.Contains("ow_orgl1") Then
                    gv.bsOrg.Columns("ow_orgl1").Caption = "Division"
                End If
                If gv.bsOrg.Columns.Contains("ow_orgl2") Then
                    gv.bsOrg.Columns("ow_orgl2").Caption = "Dept"
                End If
                If gv.bsOrg.Columns.Contains("ow_orgl3") Then
                    gv.bsOrg.Columns("ow_orgl3").Caption = "Unit"
                End If
                gv.bsOrg.AcceptChanges()
                gv.bsOrgView = New DataView
                gv.bsOrgView.Table = gv.bsOrg
                ' Sorting by ow_org requires that column. If the CSV lacks it, setting Sort
                ' throws, and the outer Catch shows the message with the views not fully built.
                gv.bsOrgView.Sort = "ow_org"
                gv.bsOrgView.ApplyDefaultSort = True
                gv.bsOrgUserView = New DataView
                gv.bsOrgUserView.Table = gv.bsOrg
                gv.bsOrgUserView.Sort = "ow_org"
                gv.bsOrgUserView.ApplyDefaultSort = True
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 530, "Problem initializing Org table. " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure a column exists with a caption. A missing column is created with the default
    ''' value, maximum length and caption. An existing column only gets its caption changed.
    ''' </summary>
    Public Sub SetupStdColumn(ByRef pTable As System.Data.DataTable, ByVal pFldName As String, ByVal pDefaultValue As String, ByVal pMaxLength As Integer, ByVal pCaption As String, Optional ByVal pType As String = "System.String")
        Dim dc As System.Data.DataColumn
        If pTable.Columns.Contains(pFldName) = False Then
            ' The new column is always created as a String, whatever pType holds.
            dc = New DataColumn(pFldName, Type.GetType("System.String"))
            dc.DefaultValue = pDefaultValue
            dc.MaxLength = pMaxLength
            dc.Caption = pCaption
            pTable.Columns.Add(dc)
        Else
            ' An existing column keeps the type, default and MaxLength that it already had, for
            ' example from schema inference.
            pTable.Columns(pFldName).Caption = pCaption
        End If
    End Sub

    ''' <summary>
    ''' Loads the validation rules from XML into dsMain and then makes sure all twenty rule columns
    ''' exist. Missing columns are added with defaults, so code using rules can rely on every column
    ''' name. The views sort by TAGTAKE and then FLDNAME.
    ''' </summary>
    Public Sub InibsHrules(ByVal fMain As frmMain)
        Dim tDesc As String, bsTmp As String

        tDesc = "Initializing Validation Rules"
        If fMain Is Nothing = False Then
            fMain.SetStatus(tDesc, 1)
        End If
        Try
            ' The table is looked up by the name "rule", which comes from the XML element names
            ' that ReadXml infers.
            bsTmp = "rule"
            ClearTable(bsTmp, gv.bsHrulesTable, gv.bsHrulesView, gv.bsHrulesUserView)

            If Not NewToStdCsv(gv.bsHrulesPath, gv.NewbsHrulesPath, "Validation Rule") Then
                Exit Sub
            End If

            If File.Exists(gv.bsHrulesPath) Then
                Try
                    ' ReadXml with InferSchema adds the tables and columns it infers to the shared
                    ' dsMain, alongside the tables already there.
                    gv.dsMain.ReadXml(gv.bsHrulesPath, XmlReadMode.InferSchema)
                    ' If the XML has no "rule" table, this gives Nothing. Reading Rows then
                    ' throws, and the Catch below leaves bsHrulesTable Nothing.
                    gv.bsHrulesTable = gv.dsMain.Tables(bsTmp)
                    If gv.bsHrulesTable.Rows.Count <= 0 Then
                        gv.dsMain.Tables.Remove(bsTmp)
                        gv.bsHrulesTable = Nothing
                    End If
                Catch ex As Exception
                    If gv.dsMain.Tables.Contains(bsTmp) Then
                        gv.dsMain.Tables.Remove(bsTmp)
                    End If
                    gv.bsHrulesTable = Nothing
                End Try
            End If
            If gv.bsHrulesTable Is Nothing = False Then
                ' After these calls every rule column exists. For example, a rule file without
                ' ENABLED gets that column with default "Y", and one without FILTEROP gets "=".
                SetupStdColumn(gv.bsHrulesTable, "RULEDESC", "", 250, "Rule", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "RULEID", "", 10, "Rule Id", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "TAGTAKE", "", 15, "Tag/Take/Etc", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FLDNAME", "", 20, "Field", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FLDDESC", "", 50, "Field Caption", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FLDTYPE", "", 1, "Field Type", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FILTERFLD", "", 20, "Criteria Field", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FILTERDESC", "", 50, "Criteria Field Description", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FILTEROP", "=", 10, "Criteria Op", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FILTERVAL", "", 250, "Criteria Value", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "FILTERTYPE", "", 1, "Filter Type", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "VALTEST", "1", 2, "Validation Test", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "VALTESTOP", "=", 10, "Validation Op", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "VALTESTVAL", "", 250, "Validation Value", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "BLANKTEST", "1", 2, "Blank Test", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "DEFAULTSRC", "PRIOR", 20, "Default From", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "DEFAULTVAL", "", 250, "Default Value", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "NOTE", "", 250, "Note", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "READONLY", "N", 1, "Read Only", "System.String")
                SetupStdColumn(gv.bsHrulesTable, "ENABLED", "Y", 1, "Enabled", "System.String")

                ' AcceptChanges runs after the columns are added, so the loaded rules are marked
                ' unchanged.
                gv.bsHrulesTable.AcceptChanges()
                gv.bsHrulesView = New DataView
                gv.bsHrulesView.Table = gv.bsHrulesTable
                ' Both sort columns are guaranteed by SetupStdColumn above, so this Sort cannot
                ' fail for a missing column.
                gv.bsHrulesView.Sort = "TAGTAKE,FLDNAME"
                gv.bsHrulesView.ApplyDefaultSort = True
                gv.bsHrulesUserView = New DataView
                gv.bsHrulesUserView.Table = gv.bsHrulesTable
                gv.bsHrulesUserView.Sort = "TAGTAKE,FLDNAME"
                gv.bsHrulesUserView.ApplyDefaultSort = True
            End If
        Catch ex As Exception
            ' Failures outside the inner load, such as in ClearTable, NewToStdCsv or
            ' SetupStdColumn, end here with a critical message.
            bsMsgBox(Nothing, 531, "Problem initializing Validation Rules table. " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

End Module
End Namespace
