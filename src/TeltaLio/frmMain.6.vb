Imports TeltaLio.DraraDor.DataAccess.CSV
Imports TeltaLio.DraraDor.Utility

Namespace TeltaLio
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region " Windows Form Designer generated code "


#End Region
#Region "single form started for each tag take or service op"

    ''' <summary>
    ''' Opens the modal service-order screen for OpType and cleans it up afterwards. It stops early
    ''' if GetInitials returns No or OkToShowPrompts(False) fails. Each launch raises gv.LaunchCount
    ''' and uses the new count as the form ID. The success path makes eleven ProgressBarInc calls,
    ''' which matches the Maximum set here.
    ''' </summary>
    Sub ServiceOrderOp(ByVal OpType As GlobalVars.TagOrTakeType) 'PARENT-CHILD

        Dim fCheck As Microsoft.VisualBasic.MsgBoxResult = GetInitials()
        If fCheck = MsgBoxResult.No Then Exit Sub
        If Not OkToShowPrompts(False) Then Exit Sub
        Dim Prompt As String = "Service"
        gv.LaunchCount += 1
        ProgressBar1.Maximum = 11
        ProgressBar1.Minimum = 0
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        Dim frm As New frmParentChild
        frm.ID = gv.LaunchCount
        ProgressBarInc()
        frm.Text = "Bar|Scan®-" & Prompt
        frm.StartingUp = True
        frm.ExitMethod = GlobalVars.ExitSource.CloseBox
        gv.fWorkActive = True
        'modify the captions in the grids
        With frm.lstParent.ForcedColumnNameOrder
            ' These thirteen names fix the column order of the parent list grid. The same thirteen
            ' names are taken out of the hidden-name list further down, so any change here must be
            ' made there as well.
            .Add("complete")
            .Add("l_movenum")
            .Add("asset_no")
            .Add("l_prjreg")
            .Add("l_bldg")
            .Add("l_floor")
            .Add("l_rm_area")
            .Add("l_xlo05")
            .Add("l_xlo06")
            .Add("l_xlo07")
            .Add("l_xlo08")
            .Add("l_xlo09")
            .Add("l_rm_tag")
        End With
        ProgressBarInc()
        ' Every column of the "wm" table becomes read-only in the list grid. Names are lowercased
        ' before they are added, so matching depends on lowercase comparison.
        For Each column As DataColumn In gv.dsWM.Tables("wm").Columns
            frm.lstParent.ReadOnlyColumnNames.Add(column.ColumnName.ToLower)
        Next
        ' The list and the singleton parent grid both bind to gv.bsWmView with the "wmprompts"
        ' table, so they show the same rows. Only the singleton gets the lookup grid and the wm
        ' CSV path. The child grid uses the wd view, its prompts and its CSV.
        frm.lstParent.Init(gv.bsWmView, gv.dsWM.Tables("wmprompts"), OpType, frm.lbWoAs, Nothing, Nothing)
        frm.dgParentSingleton.Init(gv.bsWmView, gv.dsWM.Tables("wmprompts"), OpType, frm.lbWoAs, frm.grdLookupWm, gv.bsWmCsv)
        frm.dgChild.Init(gv.bsWdView, gv.dsWM.Tables("wdprompts"), OpType, Nothing, frm.grdLookupWd, gv.bsWdCsv)
        ProgressBarInc()

        frm.lstParent.ReadOnlyColumns.Clear()
        frm.lstParent.ReadOnlyColumns.Add(-1)
        ' Removing each forced-order name from the hidden list keeps all thirteen columns visible.
        ' The Contains check means Remove only runs for names that are actually in the list.
        With frm.lstParent.DoNotDisplayColumnNames
            If .Contains("l_movenum") Then .Remove("l_movenum")
            If .Contains("complete") Then .Remove("complete")
            If .Contains("l_rm_tag") Then .Remove("l_rm_tag")
            If .Contains("asset_no") Then .Remove("asset_no")
            If .Contains("l_prjreg") Then .Remove("l_prjreg")
            If .Contains("l_bldg") Then .Remove("l_bldg")
            If .Contains("l_floor") Then .Remove("l_floor")
            If .Contains("l_rm_area") Then .Remove("l_rm_area")
            If .Contains("l_xlo05") Then .Remove("l_xlo05")
            If .Contains("l_xlo06") Then .Remove("l_xlo06")
            If .Contains("l_xlo07") Then .Remove("l_xlo07")
            If .Contains("l_xlo08") Then .Remove("l_xlo08")
            If .Contains("l_xlo09") Then .Remove("l_xlo09")
        End With
        frm.lstParent.ColumnDisplayStyle = ColumnDisplayStyle.BasicList
        frm.lstParent.AllowSorting = True
        ProgressBarInc()
        frm.SetAllFonts(gv.Preferences.FontHeight)
        frm.SetScanActionMenu(gv.Preferences.ScanHow_P)
        frm.dgParentSingleton.NeverAutoAdvance = True
        frm.dgParentSingleton.ColumnDisplayStyle = ColumnDisplayStyle.Columns2
        frm.dgChild.AllowSorting = True
        frm.dgChild.ColumnDisplayStyle = ColumnDisplayStyle.Natural
        'set the read-only columns
        ProgressBarInc()
        ' The names must be collected before SetReadOnlyColumns applies them. l_movenum is added
        ' only if the configured list lacks it, so it appears once.
        frm.dgParentSingleton.ReadOnlyColumnNames.AddRange(gv.WmReadOnlyFields)
        If Not frm.dgParentSingleton.ReadOnlyColumnNames.Contains("l_movenum") Then
            frm.dgParentSingleton.ReadOnlyColumnNames.Add("l_movenum")
        End If
        frm.dgParentSingleton.SetReadOnlyColumns()
        ' For the child grid, both l_movenum and l_lineno are forced read-only on top of the
        ' configured gv.WdReadOnlyFields.
        frm.dgChild.ReadOnlyColumnNames.AddRange(gv.WdReadOnlyFields)
        If Not frm.dgChild.ReadOnlyColumnNames.Contains("l_movenum") Then
            frm.dgChild.ReadOnlyColumnNames.Add("l_movenum")
        End If
        If Not frm.dgChild.ReadOnlyColumnNames.Contains("l_lineno") Then
            frm.dgChild.ReadOnlyColumnNames.Add("l_lineno")
        End If
        frm.dgChild.SetReadOnlyColumns()

        'set the tool tip text and other text where necessary
        ProgressBarInc()
        ' The instructions box is bound to wm_other only when that column exists. Changes push
        ' back to the source as each property changes, and a null value displays as an empty
        ' string.
        If gv.bsWmView.Table.Columns.Contains("wm_other") Then
            frm.txtInstructions.DataBindings.Add( _
                "text", _
                gv.bsWmView, _
                "wm_other", _
                False, _
                DataSourceUpdateMode.OnPropertyChanged, "")
        End If
        'set the data grid at the bottom to follow the current grid row
        If gv.bsWmView.Count = 0 Then
            ' With an empty view, the singleton grid gets row -1 and the filters are set.
            ' Otherwise row 0 is loaded and the list's current cell is placed on it, so the bottom
            ' grid follows the first list row.
            frm.dgParentSingleton.dvDataRowNumber = -1
            frm.SetFilters()
        Else
            frm.dgParentSingleton.dvDataRowNumber = 0
            frm.dgParentSingleton.SetTableRow(0, True)
            frm.lstParent.CurrentCell = New DataGridCell(0, 0)
        End If
        ProgressBarInc()
        'tell DataTables that the dataview rewrite of underlying datatable is now accepted
        Try
            ' Accepting changes here means the rewrites made during setup are not treated as user
            ' edits. The same call runs again after the dialog closes.
            frm.dgParentSingleton.dvData.Table.AcceptChanges()
            frm.dgChild.dvData.Table.AcceptChanges()
            ProgressBarInc()
            frm.SetFilters()
            ' StartingUp stays True until the filters are set, then is cleared before orientation
            ' and display state are applied.
            frm.StartingUp = False
            ProgressBarInc()
            frm.SetOrientation()
            ProgressBarInc()
            'Now set the display mode
            frm.DisplayState = gv.Preferences.InitialDisplayState
            gv.fWorkActive = True
            ProgressBarInc()
            ProgressBar1.Value = ProgressBar1.Maximum
            ProgressBar1.Visible = False
            frm.SetFocus()
            Dim OKCancel As System.Windows.Forms.DialogResult = 0
            ' A ShowDialog failure only shows a message. Control still falls through to reset
            ' fWorkActive and accept the tables' changes.
            Try
                OKCancel = frm.ShowDialog()
            Catch ex As System.Exception
                bsMsgBox(Me, 68, "There was a problem dislaying the form")
            End Try
            gv.fWorkActive = False
            frm.dgParentSingleton.dvData.Table.AcceptChanges()
            frm.dgChild.dvData.Table.AcceptChanges()
            If frm.Visible Then
                frm.Visible = False
            End If
            frm.Text = "Disposed"
        Catch ex As Exception
            bsMsgBox(Me, 69, "Problem showing " & Prompt & " dialog. " & vbNewLine & ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical)
        End Try
        ' The form is hidden again here whatever happened in the block above, including when that
        ' block failed part-way.
        Try
            If frm.Visible Then
                frm.Visible = False
            End If
        Catch ex As Exception
            bsMsgBox(Me, 70, "Problem obtaining current grid row. " & vbNewLine & ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical)
        End Try
        ' The binding to gv.bsWmView is cleared before Dispose so the shared view no longer refers
        ' to the disposed text box.
        If frm.txtInstructions.DataBindings.Count > 0 Then
            frm.txtInstructions.DataBindings.Clear()
        End If
        frm.Dispose()
        System.GC.ReRegisterForFinalize(frm)
        frm = Nothing
        System.GC.WaitForPendingFinalizers()
        Try
            ' Any error while turning off the input panel is ignored.
            If Me.InpPanelMain.Enabled = True Then
                Me.InpPanelMain.Enabled = False
            End If
        Catch ex As System.Exception
        End Try

    End Sub

    Sub AllOps(ByVal OpType As GlobalVars.TagOrTakeType)

        ' The program's version string, parsed as a date, is the first baseline for the date
        ' check. DateTime.Parse throws if that string is not a date.
        Dim bsVersion As String = BsInfoVersion()
        Dim dtVersion As DateTime = DateTime.Parse(bsVersion)
        ' When the Tag/Take table has rows and an invtime column, the first row's invtime replaces
        ' the baseline. A parse failure keeps the version date.
        If Not gv.bsTransa Is Nothing Then
            If gv.bsTransa.Rows.Count > 0 Then
                If gv.bsTransa.Columns.Contains("invtime") Then
                    Try
                        dtVersion = DateValue("#" & gv.bsTransa.Rows(0).Item("invtime").ToString & "#")
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        ' Only the date part is compared. For example, if the first row's invtime falls one day
        ' after today's device date, the warning appears. The operation still goes ahead after the
        ' warning.
        If DateTime.Today < dtVersion.Date Then
            bsMsgBox(Me, 71, "Please check the System Date and Time. They appear to be incorrect. They are critical to a valid inventory.", MsgBoxStyle.Critical)
        End If
        System.GC.Collect()
        System.Windows.Forms.Application.DoEvents()


        ' DoEvents lets the splash form paint before the long operation starts.
        gv.fSplash.WindowState = FormWindowState.Normal
        gv.fSplash.Visible = True
        gv.fSplash.Focus()
        System.Windows.Forms.Application.DoEvents()

        ' Tag and Take both go to TagTakOp. Service goes to ServiceOrderOp. Any other value runs
        ' no operation but still restores the main form.
        Select Case OpType
            Case GlobalVars.TagOrTakeType.Tag
                TagTakOp(GlobalVars.TagOrTakeType.Tag)
            Case GlobalVars.TagOrTakeType.Take
                TagTakOp(GlobalVars.TagOrTakeType.Take)

            Case GlobalVars.TagOrTakeType.Service
                ServiceOrderOp(GlobalVars.TagOrTakeType.Service)

        End Select
        WinApi.IsRunning(Me.Text)

        Me.Focus()
        Me.BringToFront()
        ' Host difference: with no window manager (Xvfb) the desktop activates no form, so the
        ' return here raises Activated (counts, splash) as the device does.
        If Form.ActiveForm Is Nothing Then Me.OnActivated(EventArgs.Empty)
        ' Once the operation returns, the splash is hidden, the main form is shown and the status
        ' is reset.
        If gv.fSplash.Visible Then
            gv.fSplash.Visible = False
        End If
        Me.Show()
        System.GC.Collect()
        Me.SetStatus(Nothing)
    End Sub


    ''' <summary>
    ''' Returns True only when all three tables are missing or empty.
    ''' </summary>
    Function NothingToClear() As Boolean
        Dim fTransa, fWm, fWd As Integer
        If Not gv.bsTransa Is Nothing AndAlso gv.bsTransa.Rows.Count <> 0 Then
            fTransa = 0
        Else
            fTransa = 1
        End If
        If Not gv.bsWm Is Nothing AndAlso gv.bsWm.Rows.Count <> 0 Then
            fWm = 0
        Else
            fWm = 1
        End If
        If Not gv.bsWd Is Nothing AndAlso gv.bsWd.Rows.Count <> 0 Then
            fWd = 0
        Else
            fWd = 1
        End If

        ' Each flag is 1 for a missing or empty table, and a bitwise And of 0s and 1s gives 1 only
        ' if all are 1. For example, fTransa=1, fWm=0, fWd=1 gives 0, so the result is False.
        If (fTransa And fWm And fWd) <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Yes when there were no rows to clear or the clear worked. It returns No only when
    ''' the user declines a retry.
    ''' </summary>
    Function ClearBsTransa() As MsgBoxResult
        ClearBsTransa = MsgBoxResult.Yes
        SetStatus("Clearing Tags/Takes", 1)
        If Not gv.bsTransa Is Nothing AndAlso gv.bsTransa.Rows.Count > 0 Then
            ClearBsTransa = MsgBoxResult.No
            While True
                Try
                    ' The in-memory table is emptied first. The CSV is then rewritten holding only
                    ' the header from the table's columns.
                    gv.bsTransa.Clear()
                    'now clear the csv file
                    Dim csvWriter As New CSVDataAdapter(gv.bsTransaCsv, True)
                    csvWriter.WriteHeader(gv.bsTransa, "")
                    csvWriter = Nothing
                    ClearBsTransa = MsgBoxResult.Yes
                Catch ex As Exception
                    ' Yes repeats the whole clear. No leaves the loop and returns No.
                    ClearBsTransa = bsMsgBox(Me, 72, "Unable to properly clear Tag/Take data. Retry? " & vbNewLine & ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.YesNo + MsgBoxStyle.Critical)
                    If ClearBsTransa = MsgBoxResult.No Then Exit While
                    Continue While
                End Try
                Exit While
            End While
        End If
    End Function

    ''' <summary>
    ''' The result starts as No and becomes Yes only on success. A file that does not exist counts
    ''' as success.
    ''' </summary>
    Function ClearWorkOrdersFromTable(ByVal CsvFile As String, ByVal TableName As String, ByVal WoAlreadySentBack As ArrayList) As MsgBoxResult
        Dim fExists As Boolean
        ClearWorkOrdersFromTable = MsgBoxResult.No 'assume the worst -- that it doesn't exist
        SetStatus("Clearing Service Orders", 1)
        fExists = System.IO.File.Exists(CsvFile)
        ' With SendCompletedSosOnly set and the file present, the CSV is loaded and passed with
        ' WoAlreadySentBack to RemoveWorkOrders. All remaining rows are then written back. In
        ' every other case the file is deleted.
        If gv.Preferences.SendCompletedSosOnly And fExists Then
            Try
                Dim dsSo As New DataSet
                Dim csvin As CSVDataAdapter
                csvin = New CSVDataAdapter(CsvFile, True)
                csvin.Fill(Me, dsSo, TableName, Nothing, False)
                RemoveWorkOrders(dsSo.Tables(TableName), WoAlreadySentBack, False)
                csvin.Update(dsSo, TableName, CsvWriting.WriteAll)
                dsSo.Dispose()
                csvin = Nothing
                ClearWorkOrdersFromTable = MsgBoxResult.Yes
            Catch ex As Exception
                ClearWorkOrdersFromTable = MsgBoxResult.No
                bsMsgBox(Me, 73, "Unable to properly clear '" & TableName & "' Service Order data." & _
                    vbNewLine & ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical)
            End Try
        Else
            Try
                If fExists Then
                    IO.File.Delete(CsvFile)
                End If
                ClearWorkOrdersFromTable = MsgBoxResult.Yes
            Catch ex As Exception
                ' A failed delete returns No without showing a message.
                ClearWorkOrdersFromTable = MsgBoxResult.No
            End Try
        End If
    End Function

    Function ClearWorkOrders(ByVal WoAlreadySentBack As ArrayList) As MsgBoxResult
        ' The second file is processed only if the first one returns Yes. Otherwise that file is
        ' left alone and No is returned.
        ClearWorkOrders = ClearWorkOrdersFromTable(gv.bsWmCsv, "wm", WoAlreadySentBack)
        If ClearWorkOrders = MsgBoxResult.Yes Then
            ClearWorkOrders = ClearWorkOrdersFromTable(gv.bsWdCsv, "wd", WoAlreadySentBack)
        End If
    End Function

    Function IniWmXml() As Boolean
        ' Calls the overload that takes a Boolean, passing False, and returns its result.
        IniWmXml = IniWmXml(False)
    End Function

#End Region
End Class
End Namespace
