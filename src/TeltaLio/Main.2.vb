Imports System.IO

Namespace TeltaLio
Partial Module Main
    '****************************************************
    '            MAIN MODULE LEVEL VARIABLES 
    '****************************************************
    '****************************************************
    '            END MODULE LEVEL VARIABLES 
    '****************************************************

    ''' <summary>
    ''' The fMain parameter shadows the module-level fMain, so callers choose the form for messages;
    ''' passing Nothing skips the status line but the load still runs and reports errors through
    ''' bsMsgBox.
    ''' </summary>
    Sub IniBsOwner(ByVal fMain As frmMain)
        Dim sMsg As String = "Initializing Owner List"
        If fMain IsNot Nothing Then
            fMain.SetStatus(sMsg, 1)
        End If
        Try
            Dim strTable As String
            Dim da As DraraDor.DataAccess.CSV.CSVDataAdapter
            strTable = "bsowner"
            ' ClearTable runs before the NewToStdCsv check, so if that check returns False and the
            ' routine exits, the owner table stays cleared for this session.
            ClearTable(strTable, gv.bsOwner, gv.bsOwnerView, gv.bsOwnerUserView)
            If Not (NewToStdCsv(gv.bsOwnerCsv, gv.NewbsOwnerCsv, "Owner")) Then Exit Sub
            If System.IO.File.Exists(gv.bsOwnerCsv) Then
                da = New DraraDor.DataAccess.CSV.CSVDataAdapter(gv.bsOwnerCsv, True)
                Try
                    da.Fill(gv.dsMain, strTable, sMsg, fMain)
                    gv.bsOwner = gv.dsMain.Tables(strTable)
                    ' An owner file that parses but has no rows counts as absent: the table is
                    ' taken back out of dsMain so nothing downstream finds an empty 'bsowner'.
                    If gv.bsOwner.Rows.Count <= 0 Then
                        gv.dsMain.Tables.Remove(strTable)
                        gv.bsOwner = Nothing
                    End If
                Catch ex As Exception
                    ' A failed Fill may leave a partly built table in dsMain, so it is removed by
                    ' name before gv.bsOwner is dropped; unlike the status list there is no
                    ' built-in default for owners.
                    If gv.dsMain.Tables.Contains(strTable) Then gv.dsMain.Tables.Remove(strTable)
                    gv.bsOwner = Nothing
                End Try
            End If
            ' With no owner table, neither view is created, so callers must cope with
            ' gv.bsOwnerView and gv.bsOwnerUserView being whatever ClearTable left.
            If gv.bsOwner Is Nothing Then
            Else
                If gv.bsOwner.Columns.Contains("ow_name") Then gv.bsOwner.Columns("ow_name").Caption = "Name"
                If gv.bsOwner.Columns.Contains("ow_t_no") Then gv.bsOwner.Columns("ow_t_no").Caption = "Phone"
                ' AcceptChanges marks the loaded rows as unchanged, so the rows read from the file
                ' are not reported as pending additions.
                gv.bsOwner.AcceptChanges()
                gv.bsOwnerView = New DataView
                gv.bsOwnerView.Table = gv.bsOwner
                gv.bsOwnerView.Sort = "ow_name"
                gv.bsOwnerView.ApplyDefaultSort = True
                gv.bsOwnerUserView = New DataView
                gv.bsOwnerUserView.Table = gv.bsOwner
                gv.bsOwnerUserView.Sort = "ow_name"    'Cannot sort by code (ow_code) as it is both Integer and Alphanumeric
                '                                       'Used for Abandon Code and Cat Owner Code)
                gv.bsOwnerUserView.ApplyDefaultSort = True
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 500, "Problem initializing OWNER table. " & ControlChars.NewLine & ex.Message, vbCritical)
        End Try
    End Sub
    Sub InibsStat(ByVal fmain As frmMain)
        Dim sMsg As String = "Initializing Status List"
        If fmain IsNot Nothing Then
            fmain.SetStatus(sMsg, 1)
        End If
        Try
            Dim strTable As String
            strTable = "bsstat"
            Dim da As DraraDor.DataAccess.CSV.CSVDataAdapter
            ' Follows the same load path as IniBsOwner (clear, NewToStdCsv check, CSV Fill, drop
            ' when empty or failed), but falls back to a built-in list instead of leaving the
            ' table empty.
            ClearTable(strTable, gv.bsStat, gv.bsStatView, gv.bsStatUserView)
            If Not (NewToStdCsv(gv.bsStatCsv, gv.NewbsStatCsv, "Status")) Then Exit Sub
            If System.IO.File.Exists(gv.bsStatCsv) Then
                da = New DraraDor.DataAccess.CSV.CSVDataAdapter(gv.bsStatCsv, True)
                Try
                    da.Fill(gv.dsMain, strTable, sMsg, fmain)
                    gv.bsStat = gv.dsMain.Tables(strTable)
                    If gv.bsStat.Rows.Count <= 0 Then
                        gv.dsMain.Tables.Remove(strTable)
                        gv.bsStat = Nothing
                    End If
                Catch ex As Exception
                    If gv.dsMain.Tables.Contains(strTable) Then gv.dsMain.Tables.Remove(strTable)
                    gv.bsStat = Nothing
                End Try
            End If
            ' The fallback runs whenever no usable file was loaded: missing file, failed Fill or
            ' zero rows. It builds four fixed rows, e.g. code "IU" with text "IN USE". The code "R
            ' " is two characters long, with a trailing space. If NewToStdCsv returned False
            ' above, the routine has already exited and even this default list is not built.
            If gv.bsStat Is Nothing Then
                gv.bsStat = New DataTable(strTable)
                gv.bsStat.Columns.Add("st_code", Type.GetType("System.String"))
                gv.bsStat.Columns.Add("st_desc", Type.GetType("System.String"))
                gv.bsStat.Rows.Add(New String() {"IS", "IN STORAGE"})
                gv.bsStat.Rows.Add(New String() {"IU", "IN USE"})
                gv.bsStat.Rows.Add(New String() {"NA", "NOT APPLICABLE"})
                gv.bsStat.Rows.Add(New String() {"R ", "RESERVED"})
                ' The default table is added to dsMain under 'bsstat' so it sits alongside the
                ' tables loaded from files.
                gv.dsMain.Tables.Add(gv.bsStat)
            End If
            If gv.bsStat Is Nothing Then
            Else
                If gv.bsStat.Columns.Contains("st_code") Then gv.bsStat.Columns("st_code").Caption = "Status"
                If gv.bsStat.Columns.Contains("st_desc") Then gv.bsStat.Columns("st_desc").Caption = "Description"
                gv.bsStat.AcceptChanges()
                gv.bsStatView = New DataView
                gv.bsStatView.Table = gv.bsStat
                gv.bsStatView.Sort = "st_code"
                gv.bsStatView.ApplyDefaultSort = True
                gv.bsStatUserView = New DataView
                gv.bsStatUserView.Table = gv.bsStat
                gv.bsStatUserView.Sort = "st_code"
                gv.bsStatUserView.ApplyDefaultSort = True
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 510, "Problem initializing STATUS table. " & ControlChars.NewLine & ex.Message, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds 'bstransa' either from the transaction CSV or as an empty copy of the readerfields
    ''' layout. It reads gv.bsReaderFields and gv.DefaultTagTake, both set by IniReaderFields, so
    ''' that routine must run first for these to be current.
    ''' </summary>
    Sub InibsTransa(ByVal fMain As frmMain, ByVal ReloadReaderFields As Boolean)
        Dim sMsg As String
        Dim bMustWriteHeader As Boolean = False
        sMsg = "Initializing Transactions"
        If fMain IsNot Nothing Then
            fMain.SetStatus(sMsg, 1)
        End If
        Try
            Dim strTable As String
            strTable = "bstransa"
            ' Any previous transaction table is removed from dsMain first, because both branches
            ' below add or fill a table of the same name.
            If gv.bsTransa IsNot Nothing Then
                If gv.dsMain.Tables.Contains(strTable) Then gv.dsMain.Tables.Remove(strTable)
                gv.bsTransa = Nothing
            End If
            ' When ReloadReaderFields is True and a layout exists, the CSV on disk is ignored and
            ' a fresh table is built from the layout, then its header is written out below.
            If ReloadReaderFields And gv.bsReaderFields IsNot Nothing Then
                ' Must now do a deep copy of the structure as well as the data table itself!!!!!!!!
                gv.bsTransa = gv.bsReaderFields.Clone()
                gv.bsTransa.TableName = strTable        'code below expects same table name as other tables below
                ' Renaming first also avoids a clash: the clone would otherwise carry the
                ' 'readerfields' name, which dsMain already holds, and adding a second table with
                ' that name would throw.
                gv.dsMain.Tables.Add(gv.bsTransa)
                bMustWriteHeader = True
            Else
                ' If the CSV is absent and no layout is loaded either, neither branch runs and
                ' gv.bsTransa stays Nothing.
                If Not (NewToStdCsv(gv.bsTransaCsv, gv.NewbsTransaCsv, "Transaction")) Then Exit Sub
                If System.IO.File.Exists(gv.bsTransaCsv) Then
                    Dim da As DraraDor.DataAccess.CSV.CSVDataAdapter = New DraraDor.DataAccess.CSV.CSVDataAdapter(gv.bsTransaCsv, True)
                    Try
                        da.Fill(gv.dsMain, strTable, sMsg, fMain)
                        gv.bsTransa = gv.dsMain.Tables(strTable)
                    Catch ex As Exception
                        If gv.dsMain.Tables.Contains(strTable) Then gv.dsMain.Tables.Remove(strTable)
                        gv.bsTransa = Nothing
                    End Try
                ElseIf Not (gv.bsReaderFields Is Nothing) Then
                    ' Must now do a deep copy of the structure as well as the data table itself!!!!!!!!
                    gv.bsTransa = gv.bsReaderFields.Clone()
                    gv.bsTransa.TableName = strTable        'code below expects same table name as other tables below
                    gv.dsMain.Tables.Add(gv.bsTransa)
                    bMustWriteHeader = True
                End If
            End If

            ' SetbsTransaDefaultValues runs even when gv.bsTransa is Nothing, with the tag/take
            ' default chosen by IniReaderFields.
            SetbsTransaDefaultValues(gv.DefaultTagTake)

            If gv.bsTransa Is Nothing Then
            Else
                ' A header is written when the table was just cloned from the layout, or when the
                ' file loaded but held no rows. Example: a CSV with only a header line gives 0
                ' rows, so its header is rewritten from the table's current columns.
                If bMustWriteHeader OrElse (gv.bsTransa.Rows.Count = 0) Then
                    Dim da As DraraDor.DataAccess.CSV.CSVDataAdapter = New DraraDor.DataAccess.CSV.CSVDataAdapter(gv.bsTransaCsv, True)
                    Try
                        da.WriteHeader(gv.dsMain, strTable)
                    Catch ex As Exception
                        ' If the header cannot be written, the transaction table is discarded
                        ' completely, so a table that was built from the layout is never kept
                        ' without a matching file.
                        bsMsgBox(Nothing, 590, "There was a problem creating the 'gv.bsTransa' data file. " & ControlChars.NewLine & ex.Message, vbCritical)
                        If gv.dsMain.Tables.Contains(strTable) Then
                            gv.dsMain.Tables.Remove(strTable)
                        End If
                        gv.bsTransa = Nothing
                    End Try
                    da = Nothing
                End If
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 600, "Problem initializing gv.bsTransa table. " & ControlChars.NewLine & ex.Message, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the same "Setting Views for ..." text to the main form and to the splash label, each
    ''' only while that form is visible.
    ''' </summary>
    Sub ShowStatus(ByVal fMain As frmMain, ByVal FormmatedTableName As String, ByVal Extra As String)
        If fMain IsNot Nothing AndAlso fMain.Visible Then fMain.SetStatus("Setting Views for " & FormmatedTableName & Extra)
        If gv.fSplash IsNot Nothing AndAlso gv.fSplash.Visible Then
            gv.fSplash.lbSendStatus.Text = "Setting Views for " & FormmatedTableName & Extra
            ' Refresh repaints the label at once, because the caller keeps working in a loop
            ' without returning to the message loop.
            gv.fSplash.lbSendStatus.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Returns True when custom lookups were loaded, either V2 items into gv.bsLookupsFile or at
    ''' least one non-empty 'lu' table. On True the standard lookup tables are cleared; on False
    ''' they are each loaded from their own files. An early exit from a NewToStdCsv check returns
    ''' False and skips both branches and InibsHrules.
    ''' </summary>
    Function IniLuTables(ByVal fMain As frmMain, ByVal DeleteLuFile As Boolean) As Boolean
        Dim sMsg As String
        Dim strTable As String
        Dim da As DraraDor.DataAccess.CSV.CSVDataAdapter
        Dim i As Integer
        Dim bFastLoadOk As Boolean = False
        sMsg = "Initializing Lookups"
        strTable = "bslookups"
        If fMain IsNot Nothing Then
            fMain.SetStatus(sMsg, 1)
        End If
        Try
            ' Tears down the previous custom lookups: views are dropped, each table is removed
            ' from dsMain by name, and the array is released. This relies on LuViewArr and
            ' LuUserViewArr being at least as long as LuTableArr.
            If Not (gv.LuTableArr Is Nothing) Then
                For i = 0 To gv.LuTableArr.Length - 1
                    gv.LuViewArr(i) = Nothing
                    gv.LuUserViewArr(i) = Nothing
                    If Not (gv.LuTableArr(i) Is Nothing) Then
                        If gv.dsMain.Tables.Contains(gv.LuTableArr(i).TableName) Then gv.dsMain.Tables.Remove(gv.LuTableArr(i).TableName)
                        gv.LuTableArr(i) = Nothing
                    End If
                Next
                gv.LuTableArr = Nothing
            End If

            ' Only the files of the current mode go through NewToStdCsv; mode None does nothing
            ' here.
            Select Case gv.UseCustomPopups
                Case GlobalVars.CustomPopupType.Original
                    If Not (NewToStdCsv(gv.bsLookupsCsv, gv.NewbsLookupsCsv, "Custom Lookups")) Then Exit Function
                Case GlobalVars.CustomPopupType.V2
                    If Not (NewToStdCsv(gv.bsLookupsV2, gv.NewbsLookupsV2, "Fast Lookups")) Then Exit Function
                    If Not (NewToStdCsv(gv.bsLookupsV2Info, gv.NewbsLookupsV2Info, "Lookup Info")) Then Exit Function
                    ' bsLookupsFile is emptied before any file checks, so if the V2 files turn out
                    ' to be missing and the mode falls back, no V2 entries remain from an earlier
                    ' load.
                    gv.bsLookupsFile.Clear()
                Case Else        'Parm.UseCustomPopups = GlobalVars.CustomPopupType.None
                    '                 'LEAVE--up to rest of stuff below to deal with
            End Select
            ' The files to delete are chosen by the mode set before the fallback below, so
            ' deleting the V2 files here leads the existence check to drop V2 mode.
            If DeleteLuFile Then
                Try
                    If gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then       'V2 and none; 
                        DeleteFile(gv.bsLookupsV2Info)      'this helps in case we didn't just
                        DeleteFile(gv.bsLookupsV2)          'Change from another type
                    Else
                        DeleteFile(gv.bsLookupsCsv)
                    End If
                Catch ex As Exception
                    bsMsgBox(Nothing, 539, "Unable to delete Custom Lookup file." & ControlChars.NewLine & ex.Message, vbCritical)
                End Try
            End If
            If gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then
                ' Fallback chain: V2 needs both files, else Original; Original needs the CSV, else
                ' None. Example: V2 mode with the info file present but the data file missing and
                ' the CSV present ends in Original and loads the CSV.
                If Not (System.IO.File.Exists(gv.bsLookupsV2Info)) Or Not (System.IO.File.Exists(gv.bsLookupsV2)) Then
                    gv.UseCustomPopups = GlobalVars.CustomPopupType.Original    'files not found. Fall back to original popup
                End If
            End If
            If gv.UseCustomPopups = GlobalVars.CustomPopupType.Original Then
                If Not (System.IO.File.Exists(gv.bsLookupsCsv)) Then gv.UseCustomPopups = GlobalVars.CustomPopupType.None
            End If
            If gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then
                Dim i2 As Integer = 0
                ' Only the first bytes of the data file are read, as many as tok_BsLookupsV2 is
                ' long, to see whether the file opens with that token.
                Dim fs As BsFileStream = New BsFileStream(FsTracker, gv.bsLookupsV2, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim fHeader(gv.tok_BsLookupsV2.Length - 1) As Byte
                fs.Read(fHeader, 0, fHeader.Length)
                fs.Close()
                fs = Nothing
                If gv.tok_BsLookupsV2.Matches(fHeader, 0, fHeader.Length) Then
                    i2 = gv.tok_BsLookupsV2.Length  'set the start of the records
                End If
                ' In V2 mode LuTableArr stays Nothing, so the view-building block below is skipped
                ' and bFastLoadOk is set here directly.
                gv.bsLookupsFile.Clear()
                Dim xmlDoc As Xml.XmlDocument
                Dim xmlNList As Xml.XmlNodeList
                Dim xmlNode As Xml.XmlNode
                xmlDoc = New Xml.XmlDocument()
                xmlDoc.Load(gv.bsLookupsV2Info)
                xmlNList = xmlDoc.GetElementsByTagName("lookup")
                For Each xmlNode In xmlNList
                    ' One LookupListItem is made per <lookup> element in the info XML; each gets
                    ' the data file path, its element and the start offset i2, which is 0 when the
                    ' token did not match.
                    gv.bsLookupsFile.Add(New LookupListItem(gv.bsLookupsV2, xmlNode, i2))
                Next
                xmlDoc = Nothing
                bFastLoadOk = True
            ElseIf System.IO.File.Exists(gv.bsLookupsCsv) Then
                da = New DraraDor.DataAccess.CSV.CSVDataAdapter(gv.bsLookupsCsv, True)
                Try
                    da.Fill(gv.dsMain, strTable, sMsg, fMain)
                    ' The Fill can create several tables; those whose names start with "lu" are
                    ' collected. The loop runs backwards so RemoveAt does not shift tables not yet
                    ' visited. As a result the array holds the tables in reverse DataSet order.
                    For i = gv.dsMain.Tables.Count - 1 To 0 Step -1
                        If gv.dsMain.Tables(i).TableName.Substring(0, 2) = "lu" Then
                            ' Empty lookup tables are dropped from dsMain. Example: lu_a (5 rows),
                            ' lu_b (0 rows) and lu_c (3 rows) give an array of lu_c then lu_a.
                            If gv.dsMain.Tables(i).Rows.Count <= 0 Then
                                gv.dsMain.Tables.RemoveAt(i)
                            ElseIf gv.LuTableArr Is Nothing Then
                                ReDim gv.LuTableArr(0)
                                gv.LuTableArr(gv.LuTableArr.Length - 1) = gv.dsMain.Tables(i)
                            Else
                                ' ReDim Preserve to the current Length grows the array by one
                                ' element and keeps existing entries; the new last slot takes the
                                ' table.
                                ReDim Preserve gv.LuTableArr(gv.LuTableArr.Length)
                                gv.LuTableArr(gv.LuTableArr.Length - 1) = gv.dsMain.Tables(i)
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' On any failure every 'lu' table is removed, including those loaded earlier
                    ' in this same call, so no partial set is kept.
                    For i = gv.dsMain.Tables.Count - 1 To 0 Step -1
                        If gv.dsMain.Tables(i).TableName.Substring(0, 2) = "lu" Then gv.dsMain.Tables.RemoveAt(i)
                    Next
                    gv.LuTableArr = Nothing
                End Try
            End If
            If Not (gv.LuTableArr Is Nothing) Then
                ' Both view arrays are resized to match LuTableArr, which keeps the index pairing
                ' the teardown loop above relies on.
                ReDim gv.LuViewArr(gv.LuTableArr.Length - 1)
                ReDim gv.LuUserViewArr(gv.LuTableArr.Length - 1)
                For i = 0 To gv.LuTableArr.Length - 1
                    Dim tName As String = FmtTableName(gv.LuTableArr(i).TableName)
                    ' Each of the ten steps per table is preceded by a numbered status ("...1" to
                    ' "...10") and a full collection, so the splash shows which step a large table
                    ' reached.
                    ShowStatus(fMain, tName, "...1")
                    System.GC.GetTotalMemory(True)  'Force compaction 
                    gv.LuTableArr(i).AcceptChanges()
                    ShowStatus(fMain, tName, "...2")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    gv.LuViewArr(i) = New DataView
                    ShowStatus(fMain, tName, "...3")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    gv.LuViewArr(i).Table = gv.LuTableArr(i)
                    ShowStatus(fMain, tName, "...4")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    ' Both views sort on the table's first column, whatever its name, so each
                    ' lookup file's first column serves as its sort key.
                    gv.LuViewArr(i).Sort = gv.LuTableArr(i).Columns(0).ColumnName
                    ShowStatus(fMain, tName, "...5")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    gv.LuViewArr(i).ApplyDefaultSort = True
                    ShowStatus(fMain, tName, "...6")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    gv.LuUserViewArr(i) = New DataView
                    ShowStatus(fMain, tName, "...7")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    gv.LuUserViewArr(i).Table = gv.LuTableArr(i)
                    ShowStatus(fMain, tName, "...8")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    gv.LuUserViewArr(i).Sort = gv.LuTableArr(i).Columns(0).ColumnName
                    ShowStatus(fMain, tName, "...9")
                    System.GC.GetTotalMemory(True)  'Force compaction
                    gv.LuUserViewArr(i).ApplyDefaultSort = True
                    ShowStatus(fMain, tName, "...10")
                    System.GC.GetTotalMemory(True)  'Force compaction
                Next
                bFastLoadOk = True
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 540, "Problem initializing Custom Lookups. " & ControlChars.NewLine & ex.Message, vbCritical)
        End Try
        ' The standard tables are cleared when custom lookups loaded, so the two kinds of lookup
        ' lists are not held at the same time.
        If bFastLoadOk Then
            ClearTable("bscatalog", gv.bsCatalog, gv.bsCatalogView, gv.bsCatalogUserView)
            ClearTable("bscond", gv.bsCond, gv.bsCondView, gv.bsCondUserView)
            ClearTable("bsloc", gv.bsLoc, gv.bsLocView, gv.bsLocUserView)
            ClearTable("bsorg", gv.bsOrg, gv.bsOrgView, gv.bsOrgUserView)
            ClearTable("bsowner", gv.bsOwner, gv.bsOwnerView, gv.bsOwnerUserView)
            ClearTable("bsstat", gv.bsStat, gv.bsStatView, gv.bsStatUserView)
        Else
            ' The warning appears only when neither the standard nor the New version of any of the
            ' six list files exists; the Ini calls below still run and may build defaults, as
            ' InibsStat does.
            If Not System.IO.File.Exists(gv.bsCondCsv) And Not System.IO.File.Exists(gv.NewbsCondCsv) _
            And Not System.IO.File.Exists(gv.bsStatCsv) And Not System.IO.File.Exists(gv.NewbsStatCsv) _
            And Not System.IO.File.Exists(gv.bsCatalogCsv) And Not System.IO.File.Exists(gv.NewbsCatalogCsv) _
            And Not System.IO.File.Exists(gv.bsLocCsv) And Not System.IO.File.Exists(gv.NewbsLocCsv) _
            And Not System.IO.File.Exists(gv.bsOwnerCsv) And Not System.IO.File.Exists(gv.NewbsOwnerCsv) _
            And Not System.IO.File.Exists(gv.bsOrgCsv) And Not System.IO.File.Exists(gv.NewbsOrgCsv) Then
                bsMsgBox(Nothing, 541, "You have not downloaded any lookups. Please retrieve a " & _
                       "configuration with the appropriate list of lookups. Until then the default " & _
                       "list will be used. However, these may not match your actual requirements.", vbCritical)
            End If
            IniBsOrg(fMain)
            InibsStat(fMain)
            InibsCond(fMain)
            IniBsCatalog(fMain)
            InibsLoc(fMain)
            IniBsOwner(fMain)
        End If
        ' InibsHrules runs on both branches, unless an early exit above skipped it.
        InibsHrules(fMain)
        Return bFastLoadOk
    End Function
    ''' <summary>
    ''' Reads the whole file as ASCII text. Any failure (missing file, sharing conflict) is
    ''' swallowed and Nothing is returned.
    ''' </summary>
    Function FileToStr(ByVal Filename As String) As String
        Dim readString As String = Nothing
        Dim oFs As FileStream = Nothing
        Try
            oFs = New BsFileStream(FsTracker, Filename, FileMode.Open, FileAccess.Read, FileShare.None)
            ' The array upper bound is Length - 1, so it holds exactly Length bytes. Example: a
            ' 10-byte file gives readData(9), ten elements; an empty file gives bound -1, a
            ' zero-length array and an empty string.
            Dim maxIndex As Int32 = CInt(oFs.Length - 1)
            Dim readData(maxIndex) As Byte
            oFs.Read(readData, 0, readData.Length)
            readString = System.Text.Encoding.ASCII.GetString(readData, 0, readData.Length)
        Catch ex As Exception
        End Try
        ' Closing happens outside the Try so the stream is released whether or not the read
        ' failed.
        If Not (oFs Is Nothing) Then
            oFs.Flush()
            oFs.Close()
            oFs = Nothing
        End If
        Return readString
    End Function
    ''' <summary>
    ''' Sets gv.IniContents from the device file and decides gv.Authorized; the flag is reset to
    ''' False every call, so a failed or missing read leaves the device unauthorized unless a
    ''' debugger is attached.
    ''' </summary>
    Sub IniRdiFile()
        Dim oFs As FileStream = Nothing
        ' readData(300) has 301 elements; at most that many bytes are read, and the whole buffer,
        ' unused tail included, goes to DecryptString.
        Dim readData(300) As Byte
        ' IniContents starts empty, so when the file is missing or unreadable the devid lookup
        ' below runs against an empty string.
        gv.IniContents = ""
        Try
            If Not (NewToStdCsv(gv.RdiFile, gv.NewRdiFile, gv.RdiExtension)) Then Exit Sub
            If System.IO.File.Exists(gv.RdiFile) Then
                oFs = New BsFileStream(FsTracker, gv.RdiFile, FileMode.Open, FileAccess.Read, FileShare.None)
                Dim noBytes As Int32 = oFs.Read(readData, 0, readData.Length)
                oFs.Close()
                gv.IniContents = DecryptString(readData)
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 490, "Problem initializing " & gv.RdiExtension & " File. " & ControlChars.NewLine & ex.Message, vbCritical)
        End Try
        gv.Authorized = False
        ' Authorization needs the "devid" value from the file contents to equal gv.DeviceID
        ' exactly, using a case-sensitive String.Equals.
        If TagValue("devid", gv.IniContents).Equals(gv.DeviceID) Then gv.Authorized = True
        If System.Diagnostics.Debugger.IsAttached Then gv.Authorized = True
        If Not (oFs Is Nothing) Then
            oFs.Close()
            oFs = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Builds the 'readerfields' table from the tag file followed by the take file, each padded
    ''' with blank rows to a fixed count, then derives field counts, rotate bases and the default
    ''' tag/take value from it.
    ''' </summary>
    Sub IniReaderFields(ByVal fMain As frmMain)
        Dim strTable As String
        Dim sMsg As String = "Initializing Handheld Fields"
        If fMain IsNot Nothing Then
            fMain.SetStatus(sMsg, 1)
        End If
        Dim bMustWriteTakeHeader As Boolean = False
        Try
            Dim nField As Integer = -1
            strTable = "readerfields"
            ' The old table is removed first because both Fills below target the same
            ' 'readerfields' name.
            If gv.bsReaderFields IsNot Nothing Then
                If gv.dsMain.Tables.Contains(strTable) Then gv.dsMain.Tables.Remove(strTable)
                gv.bsReaderFields = Nothing
            End If
            If Not (NewToStdCsv(gv.ReaderTagFieldsCsv, gv.NewReaderTagFieldsCsv, "Handheld Tag Fields")) Then Exit Sub
            If Not (NewToStdCsv(gv.ReaderTakeFieldsCsv, gv.NewReaderTakeFieldsCsv, "Handheld Take Fields")) Then Exit Sub
            ' Both files must exist; with only one present no table is built and the defaults
            ' below leave zero tag and take fields.
            If System.IO.File.Exists(gv.ReaderTagFieldsCsv) And System.IO.File.Exists(gv.ReaderTakeFieldsCsv) Then
                Dim dac1 As DraraDor.DataAccess.CSV.CSVDataAdapter = New DraraDor.DataAccess.CSV.CSVDataAdapter(gv.ReaderTagFieldsCsv, True)
                Dim dac2 As DraraDor.DataAccess.CSV.CSVDataAdapter = New DraraDor.DataAccess.CSV.CSVDataAdapter(gv.ReaderTakeFieldsCsv, True)
                Dim drRow As DataRow
                Try
                    dac1.Fill(gv.dsMain, strTable, sMsg, fMain)
                    gv.bsReaderFields = gv.dsMain.Tables(strTable)
                    ' Pads the tag rows with blank rows up to TagRowTypeCount. Example: two rows
                    ' short gives two blank rows; with more rows than that the loop does not run
                    ' and the count check below rejects the file.
                    For nField = gv.bsReaderFields.Rows.Count + 1 To GlobalVars.TagRowTypeCount
                        drRow = gv.bsReaderFields.NewRow()
                        gv.bsReaderFields.Rows.Add(drRow)
                    Next
                    If gv.bsReaderFields.Rows.Count <> GlobalVars.TagRowTypeCount Then
                        gv.dsMain.Tables.Remove(strTable)
                        gv.bsReaderFields = Nothing
                        bsMsgBox(Nothing, 560, "Tag Handheld Fields file is incomplete. " & _
                            "Unable to initialize READERFIELDS table.", vbCritical)
                        ' Exit Try skips the take-file load and continues at the defaults below
                        ' with gv.bsReaderFields set to Nothing.
                        Exit Try
                    End If
                    ' The take file is filled into the same 'readerfields' table, and the next
                    ' check against the combined count depends on its rows following the tag rows.
                    dac2.Fill(gv.dsMain, strTable, sMsg, True, fMain)
                    If gv.bsReaderFields.Columns.Count > 0 Then
                        For nField = gv.bsReaderFields.Rows.Count + 1 To GlobalVars.TagTakRowTypeCombinedCount
                            drRow = gv.bsReaderFields.NewRow()
                            gv.bsReaderFields.Rows.Add(drRow)
                        Next
                    End If
                    If gv.bsReaderFields.Rows.Count <> GlobalVars.TagTakRowTypeCombinedCount Then
                        gv.dsMain.Tables.Remove(strTable)
                        gv.bsReaderFields = Nothing
                        bsMsgBox(Nothing, 561, "Take Handheld Fields file is incomplete. " & _
                            "Unable to initialize READERFIELDS table.", vbCritical)
                        Exit Try
                    End If
                Catch ex As Exception
                    If gv.dsMain.Tables.Contains(strTable) Then gv.dsMain.Tables.Remove(strTable)
                    gv.bsReaderFields = Nothing
                End Try
            End If
            ' These defaults are set on every call, so if the table was rejected or missing the
            ' counts stay zero and the default stays "TAG".
            gv.NumTagFields = 0     'set these to zero depending on if the reader files are present
            gv.NumTakeFields = 0    ' or not; if they are not then that is the indicator we are waiting for
            gv.TagRotateBase = -1   'use "-1" Then set the base to the first field to use rotate
            gv.TakeRotateBase = -1  'and then Next rotate field so that up always goes up, etc.
            gv.DefaultTagTake = "TAG"
            If gv.bsReaderFields Is Nothing Then
            Else
                gv.bsReaderFields.AcceptChanges()
                Dim valTTo As String
                Dim valT As String
                ' For each column, the value in row 0 drives the tag counters and the value in row
                ' 13 drives the take counters; "1" and "2" both count a field, other values do
                ' not.
                For iCol As Int32 = 0 To gv.bsReaderFields.Columns.Count - 1
                    valTTo = gv.bsReaderFields.Rows(0)(iCol).ToString()
                    valT = gv.bsReaderFields.Rows(13)(iCol).ToString()
                    Select Case valTTo
                        Case "1"
                            gv.NumTagFields += 1
                            ' A "1" sets the rotate base only while it is unset, but a "2" always
                            ' overwrites it. Example: column flags "", "1", "2", "1" give
                            ' NumTagFields 3 and TagRotateBase 2.
                            If gv.TagRotateBase < 0 Then gv.TagRotateBase = iCol
                        Case "2"
                            gv.NumTagFields += 1
                            gv.TagRotateBase = iCol
                    End Select
                    Select Case valT
                        Case "1"
                            gv.NumTakeFields += 1
                            If gv.TakeRotateBase < 0 Then gv.TakeRotateBase = iCol
                        Case "2"
                            gv.NumTakeFields += 1
                            gv.TakeRotateBase = iCol
                    End Select
                    ' The column is matched case-insensitively by name; DefaultTagTakeVal for that
                    ' column replaces the "TAG" default.
                    If LCase(gv.bsReaderFields.Columns(iCol).ColumnName) = "tr_tagtak" Then
                        gv.DefaultTagTake = DefaultTagTakeVal(iCol)
                    End If
                Next
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 570, "Problem initializing READERFIELDS table. " & ControlChars.NewLine & ex.Message, vbCritical)
        End Try
    End Sub
End Module
End Namespace
