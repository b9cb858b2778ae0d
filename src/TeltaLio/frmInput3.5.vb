Imports InTheHand.WindowsCE
Imports InTheHand.Windows.Forms
Imports InTheHand.WindowsMobile.Forms

Imports TeltaLio.DraraDor.DataAccess.CSV
Imports TeltaLio.DraraDor.DataAccess.SQL
Imports TeltaLio.DraraDor.Popups

Imports Symbol.ResourceCoordination

Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

#Region " Navigation and movement "


    ''' <summary>
    ''' Picks the cell to return to: row 0 of the value column when no transactions are held or the
    ''' type is Unknown; otherwise the row found by FindTopRowGivenFields for the key column chosen
    ''' by TagRotateBase or TakeRotateBase. It then reselects that row and syncs grdEditRow.
    ''' </summary>
    Private Sub RotateToTopCell(ByVal TagTake As GlobalVars.TagOrTakeType)

        Dim dc As DataGridCell
        Dim ex As Exception
        Dim sKeyField As String
        Dim iFirstRow As Integer

        If gv.bsTransa.Rows.Count = 0 Then   'This is after first launch, so just go to first field

            If grdInput.CurrentCell.RowNumber <> 0 Or grdInput.CurrentCell.ColumnNumber <> 1 Then

                dc = New DataGridCell(0, 1)
                ' A failed move is logged and reported, and the method carries on with whatever
                ' cell is current.
                Try
                    grdInput.CurrentCell = dc
                Catch ex
                    LogErr(ex)
                    bsMsgBox(Me, 714, ex.ToString)
                End Try
            End If

        Else
            If TagTake = GlobalVars.TagOrTakeType.Unknown Then
                grdInput.CurrentCell = New DataGridCell(0, 1)  'Move to top cell, next field
            Else
                Select Case TagTake  'Otherwise move to the top cell of this row in the next base
                    Case Is = GlobalVars.TagOrTakeType.Tag
                        ' The rotate base is a column index into gv.bsReaderFields; its column
                        ' name is the key field that is searched for.
                        sKeyField = gv.bsReaderFields.Columns(gv.TagRotateBase).ColumnName
                    Case Else
                        sKeyField = gv.bsReaderFields.Columns(gv.TakeRotateBase).ColumnName
                End Select
                iFirstRow = FindTopRowGivenFields(TagTake, sKeyField)
                ' A negative result means no row was found, so the cursor falls back to the top
                ' row, e.g. -1 becomes 0.
                If iFirstRow < 0 Then iFirstRow = 0
                grdInput.CurrentCell = New DataGridCell(iFirstRow, 1)
            End If
        End If

        UnselectRows()
        ' grdEditRow must follow the cursor, because the popups and SaveThenTurnOffPopups all
        ' address grdEditRow rather than the grid's current cell.
        grdEditRow = grdInput.CurrentRowIndex
        If grdEditRow > -1 Then grdInput.Select(grdEditRow)

        If grdInput.Visible = False Then grdInput.Visible = True
        ' Refresh and focus happen only while gv.fInputActive is set.
        If gv.fInputActive Then
            grdInput.Refresh()
            grdInput.Focus()  'Stop it jumping off the screen.
        End If
    End Sub

    ''' <summary>
    ''' Shared teardown for every popup. It commits a visible text box's edit unless DoCancel is
    ''' set, then hides the text box and lookup grid, closes the calendar, frees the binding list,
    ''' and restores the grid, input panel, lookup flag, power policy and save button.
    ''' </summary>
    Public Sub SaveThenTurnOffPopups(ByVal DoCancel As Boolean)
        'Store value changed and then make the popup objects invisible.

        If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then
            DatePopup.Close()
        End If

        If TextBox1.Visible Then   'Ensure that we've stored any edits in the array (VERY NEEDED)
            ' Trailing blanks are trimmed when the value is stored, so text "ABC " against a
            ' stored "ABC" still counts as a change and is written back as "ABC". Related fields
            ' are filled from the lookup only after the new value is in place.
            If DoCancel = False AndAlso grdInputDataRow(grdEditRow).Item("value").ToString <> TextBox1.Text Then  'If the text box is visible, then transfer any changes to it
                grdInputDataRow(grdEditRow).Item("value") = TextBox1.Text.TrimEnd
                FillInRelatedFieldsFromLookup(grdEditRow, -1, True)
            End If
            TextBox1.Visible = False
        End If
        If grdLookup.Visible Then grdLookup.Visible = False

        If Not v2BindingList Is Nothing Then
            v2BindingList.Clear()
            v2BindingList.Dispose()
            v2BindingList = Nothing
        End If

        If Me.grdInput.Visible = False Then Me.grdInput.Visible = True

        ' The flag is cleared right away, so the panel is restored once per lookup.
        If grdLookupRestoreInpPanelOnExit Then
            If Not InpPanelInput.Enabled Then InpPanelInput.Enabled = True
            grdLookupRestoreInpPanelOnExit = False
        End If

        gv.grdLookupActive = False
        ' Passes False to undo the True that ShowFieldPopup passes when a popup opens.
        PowerManagement.PowerPolicyNotify(PowerManagement.PolicyNotify.UserActivityTimerMultiplier, False)
        RestoreBtnSave()


    End Sub

#End Region

#Region " Get and Set command "

    ''' <summary>
    ''' Scans dtInput for a field name, ignoring case, so "Asset_No" matches a row whose field is
    ''' "asset_no". Returns the first match's value with trailing blanks trimmed, or Nothing when no
    ''' row matches.
    ''' </summary>
    Public Function GetInputFldValue(ByVal pFldName As String) As String
        'Find a row by field name, irrespective of currently entered data
        Dim sFld As String
        Dim sVal As String
        Dim sType As String
        pFldName = pFldName.ToUpper

        Dim dr As DataRow

        For Each dr In dtInput.Rows
            sFld = dr.Item("field").ToString.ToUpper
            If sFld = pFldName Then
                sVal = dr.Item("value").ToString.TrimEnd
                sType = dr.Item("type").ToString
                Return sVal
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same case-insensitive scan as GetInputFldValue, but returns the index of the first matching
    ''' row, or -1.
    ''' </summary>
    Public Function GetInputFldRowNumber(ByVal pFldName As String) As Integer
        'Find the index on a row by field name, irrespective of currently entered data
        Dim sFld As String
        Dim i As Integer

        pFldName = pFldName.ToUpper
        Dim dr As DataRow

        For i = 0 To dtInput.Rows.Count - 1
            dr = dtInput.Rows(i)
            sFld = dr.Item("field").ToString.ToUpper
            If sFld = pFldName Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Copies every dtInput value into a gv.bsTransa row, either a new one or the row at
    ''' RowBeingEdited. It stamps time, date, device and signatures, then writes the whole bstransa
    ''' table to the CSV file. Returns Yes on success; any exception gives a beep, a message and No.
    ''' </summary>
    Public Function SaveTableRow() As MsgBoxResult
        'Get data from form and save to dbase (or CSV file)
        Dim dr As DataRow = Nothing
        Dim Fld As DataRow

        Try
            If RowBeingEdited = -1 Then   'New record
                dr = gv.bsTransa.NewRow
                ' Only new rows get TR_TAGTAK; an edited row keeps the value it already has.
                Select Case DefaultTagTakeValue
                    Case Is = GlobalVars.TagOrTakeType.Tag
                        dr("TR_TAGTAK") = "TAG"
                    Case Is = GlobalVars.TagOrTakeType.Take
                        dr("TR_TAGTAK") = "TAKE"
                    Case Else
                        dr("TR_TAGTAK") = "UNKNOWN"
                End Select

            Else
                dr = gv.bsTransa.Rows(RowBeingEdited)
                ' BeginEdit lets the Catch roll an existing row back with CancelEdit if a later
                ' step throws.
                dr.BeginEdit()
            End If

            Dim fldname As String
            Dim fldval As String
            Dim flddata As String
            Dim FieldType As String

            Dim sig_string As String = ""

            For Each Fld In dtInput.Rows
                ' Each dtInput field name is used as a bsTransa column name; a field with no
                ' matching column makes dr.Item throw, and the save fails through the Catch.
                flddata = Fld.Item("value").ToString.TrimEnd
                fldname = Fld.Item("field").ToString
                FieldType = Fld.Item("type").ToString

                ' A date whose fifth character is "-", "/" or "." is taken as already year-first
                ' and kept as typed. Any other date goes through CDate and is reformatted as
                ' yyyy-MM-dd; if CDate throws, the text is saved unchanged.
                If FieldType = "D" AndAlso flddata.Trim.Length > 0 Then
                    If flddata.IndexOf("-") = 4 Or flddata.IndexOf("/") = 4 Or flddata.IndexOf(".") = 4 Then
                        'OK YYYY-MM-DD  - Schweet!
                    Else
                        Try
                            flddata = Format(CDate(flddata), "yyyy-MM-dd")
                        Catch ex As Exception
                        End Try
                    End If
                End If

                fldval = dr.Item(fldname).ToString

                If fldval Is Nothing Then
                    dr.Item(fldname) = flddata
                Else
                    ' The column is written only when its text differs from the new value.
                    If fldval <> flddata Then
                        dr.Item(fldname) = flddata
                    End If
                End If

                'If the row has a signature...

                If Not String.IsNullOrEmpty(Fld.Item("signature").ToString) Then
                    ' Each signed field adds one element holding the field name, the saved value
                    ' and the stroke data, in the form
                    ' <signature><fldname>…</fldname><fldvalue>…</fldvalue><strokes>…</strokes></signature>.
                    ' All the elements are wrapped in <signatures> further down.
                    sig_string &= "<signature><fldname>" & fldname & "</fldname>" _
                        & "<fldvalue>" & flddata.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;") & "</fldvalue><strokes>" _
                        & Fld.Item("signature").ToString & "</strokes></signature>"
                End If
            Next

            ' One timestamp is taken, so invtime ("s" sortable format), inv_date and inv_time all
            ' describe the same moment.
            Dim Now As DateTime = DateAndTime.Now

            ' Optional columns are written only when the table has them.
            If gv.bsTransa.Columns.Contains("invtime") Then dr.Item("invtime") = Now.ToString("s")
            If gv.bsTransa.Columns.Contains("inv_date") Then dr.Item("inv_date") = Format(Now, "yyyy-MM-dd")

            If Not String.IsNullOrEmpty(sig_string) Then
                sig_string = "<signatures>" & sig_string & "</signatures>"
                If gv.bsTransa.Columns.Contains("signatures") Then dr.Item("signatures") = sig_string
            End If

            'Duplicates of inv_time
            If gv.bsTransa.Columns.Contains("inv_time") Then
                ' Six digits, e.g. 14:05:09 becomes "140509".
                Dim sTimeStamp As String = Format(Now, "HHmmss")
                dr.Item("inv_time") = sTimeStamp
            End If


            If gv.bsTransa.Columns.Contains("rdrid") Then
                dr.Item("rdrid") = gv.DeviceID
            End If

            If AssetNoToReplace IsNot Nothing Then
                ' Unlike the optional columns, rm_as_gs and tr_repas are written without a
                ' Contains check, so they must exist whenever a replacement is pending.
                dr.Item("rm_as_gs") = AssetNoToReplace
                dr.Item("tr_repas") = "Y"
            End If

            If gv.bsTransa.Columns.Contains("tr_access") Then
                Dim sTrAccess As String = dr.Item("tr_access").ToString
                ' tr_access defaults to "Y" only when blank; an existing value is kept.
                If sTrAccess.Trim.Length = 0 Then dr.Item("tr_access") = "Y"
            End If

            If RowBeingEdited = -1 Then
                ' A new row joins the table only after all its columns are set; an edited row is
                ' committed with EndEdit.
                gv.bsTransa.Rows.Add(dr)
            Else
                dr.EndEdit()
            End If

            dr = Nothing

            Dim dta As New CSVDataAdapter(gv.bsTransaCsv, True)
            ' The table is written to gv.bsTransaCsv only after the in-memory row is final.
            dta.Update(gv.dsMain, "bstransa")
            dta = Nothing
            AssetNoToReplace = Nothing

            Main.MakeBeep(GlobalVars.BeepType.AssetSaved)
            Return MsgBoxResult.Yes

        Catch ex As Exception
            LogErr(ex)
            Main.MakeBeep(GlobalVars.BeepType.AssetNotSaved)
            ' A failure before dr is set to Nothing rolls back an edited row. If the CSV write
            ' itself fails, dr is already Nothing, so the in-memory change stays. A new row that
            ' fails before Add is never added.
            If RowBeingEdited >= 0 AndAlso Not dr Is Nothing Then dr.CancelEdit()
            bsMsgBox(Me, 716, "Unable to save Asset. " & ex.Message, MsgBoxStyle.Critical)
            Return MsgBoxResult.No
        End Try

    End Function

    ''' <summary>
    ''' Scrolls only when NewRow lies outside FirstVisibleRow to LastVisibleRow and a visible
    ''' vertical scroll bar exists. The scroll bar value is set to the row, clamped to Maximum, e.g.
    ''' row 25 with Maximum 20 sets 20 and returns True. A row of -1 or an already visible row
    ''' returns False.
    ''' </summary>
    Public Function MakeGridRowVisible(ByVal grdObj As DataGridExposed, ByVal NewRow As Integer) As Boolean
        'Checks to see if the specified grid row is visible, and if not switches the vertical scroll bar so that it is at the top
        'Returns True if a move has been done, otherwise False.

        Dim ValueChanged As Boolean = False

        If NewRow > -1 Then
            With grdObj
                If (NewRow < .FirstVisibleRow Or NewRow > .LastVisibleRow) AndAlso Not (.VertScrollBar Is Nothing) Then
                    If .VertScrollBar.Visible Then
                        If NewRow > .VertScrollBar.Maximum Then
                            .VertScrollBar.Value = .VertScrollBar.Maximum
                            ValueChanged = True
                        Else
                            .VertScrollBar.Value = NewRow
                            ValueChanged = True
                        End If
                    End If
                End If
            End With
        End If
        Return ValueChanged

    End Function

    ''' <summary>
    ''' Saves the size in preferences, checks only the chosen item under mnuInputFont, applies the
    ''' size to the grid, then recomputes column widths; SetInputColWidths also repositions any open
    ''' popup.
    ''' </summary>
    Public Sub SetGridFont(ByVal NewSize As Integer, ByVal mnuItem As MenuItem)
        gv.Preferences.FontHeight = NewSize

        Dim iCtrl As Integer

        For iCtrl = 0 To mnuInputFont.MenuItems.Count - 1
            If mnuInputFont.MenuItems(iCtrl).Equals(mnuItem) Then
                mnuInputFont.MenuItems(iCtrl).Checked = True
            Else
                mnuInputFont.MenuItems(iCtrl).Checked = False
            End If
        Next

        grdInput.FontSize = NewSize
        grdInput.Refresh()
        Me.SetInputColWidths()

    End Sub

    ''' <summary>
    ''' Shows the lookup grid over the current cell. DataView.Find looks up the cell's value in the
    ''' view's sort key, so the view must be sorted. When found, the grid is sized from that row's
    ''' cell bounds and the cursor is put on that row.
    ''' </summary>
    Public Sub SetGrdLookup(ByVal Cellbounds As Rectangle, ByVal CurrentDataView As DataView)
        'Displays down in the lookup grid and sets it deplay settings to match the inpot grid
        If TextBox1.Visible Then TextBox1.Visible = False
        grdLookup.Visible = False

        RestoreBtnSave()

        Dim iFound As Integer = CurrentDataView.Find(grdInput.Item(grdEditRow, 1))

        grdLookup.DataSource = CurrentDataView
        If iFound < 0 Then
            If grdLookup.CurrentRowIndex >= 0 Then grdLookup.CurrentCell = New DataGridCell(0, 0) 'Go to top row
            grdLookup.Location = Cellbounds.Location
        Else
            Dim bounds As Rectangle = grdLookup.GetCellBounds(iFound, 0)
            ' Rectangle.Inflate adds 5 row heights both above and below, so a 20-pixel row gives a
            ' grid 220 pixels high. The location is then overwritten with the cell's position.
            bounds.Inflate(0, 5 * bounds.Height) 'Size enough to cover 5 extra rows
            bounds.Location = Cellbounds.Location

            grdLookup.Bounds = bounds
            grdLookup.CurrentCell = New DataGridCell(iFound, 0)
        End If
        grdLookup.BringToFront()
        grdLookup.Visible = True
        grdLookup.Focus()
    End Sub

    ''' <summary>
    ''' Splits the grid's available column width between the caption and value columns, then keeps
    ''' any visible text box or calendar aligned to the current cell and gives the lookup grid the
    ''' input grid's font.
    ''' </summary>
    Public Sub SetInputColWidths()
        'Handles screen resizing
        'NB this one resets widths

        If Not grdInput Is Nothing Then

            Dim iColWidth As Integer
            Dim iSecondWidth As Integer

            ' Integer assignment rounds to even, so a width of 241 gives 120 here and 121 for the
            ' second column; both are then reduced by one grid line width.
            iColWidth = grdInput.AvailableColumnAreaWidth / 2
            iSecondWidth = grdInput.AvailableColumnAreaWidth - iColWidth

            'but to avoid the horizontal scroll bar, we subtract a bit more.
            iColWidth = iColWidth - grdInput.DefaultGridLineWidth
            iSecondWidth = iSecondWidth - grdInput.DefaultGridLineWidth

            ' The widths apply only when the "input" table style exists.
            If grdInput.TableStyles.Contains("input") Then
                grdInput.TableStyles("input").GridColumnStyles(0).Width = iColWidth
                grdInput.TableStyles("input").GridColumnStyles(1).Width = iSecondWidth
            End If

            grdInput.Visible = True

            If Not TextBox1 Is Nothing AndAlso TextBox1.Visible Then
                TextBox1.Bounds = CalcPopupEditBounds(grdInput.GetCellBounds(grdInput.CurrentRowIndex, 1))
            End If

            If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then
                DatePopup.ShowCalendar(Me, CalcPopupEditBounds(grdInput.GetCellBounds(grdInput.CurrentRowIndex, 1)))
            End If

        End If

        If Not grdLookup Is Nothing AndAlso grdLookup.Visible Then
            grdLookup.FontTemplate = grdInput.Font
        End If

        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Rebuilds the asset_no caption. Any "(…)" suffix is cut off first, so repeated calls never
    ''' stack, e.g. "Asset No (New) Old=123" with a pending "456" becomes "Asset No (New) Old=456".
    ''' The field match is exact and case-sensitive, unlike GetInputFldValue.
    ''' </summary>
    Public Sub SetLabelReplacementMark()
        'Sets the asset number label to show string like "Asset No.(new)"
        Dim dr As DataRow
        Dim sLabel As String = ""

        Dim iBracket As Integer = -1

        If AssetNoToReplace Is Nothing OrElse AssetNoToReplace.Trim.Length = 0 Then
            For Each dr In dtInput.Rows
                If dr.Item("field").ToString = "asset_no" Then
                    sLabel = dr.Item("caption").ToString
                    iBracket = sLabel.IndexOf("(")
                    If iBracket > -1 Then sLabel = sLabel.Substring(0, iBracket).TrimEnd
                    dr.Item("caption") = sLabel
                End If
            Next
        Else
            For Each dr In dtInput.Rows
                If dr.Item("field").ToString = "asset_no" Then
                    sLabel = dr.Item("caption").ToString
                    iBracket = sLabel.IndexOf("(")
                    If iBracket > -1 Then sLabel = sLabel.Substring(0, iBracket).TrimEnd
                    dr.Item("caption") = sLabel & " (New) Old=" & AssetNoToReplace
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs before moving to NewRow. It saves when the record is new or dsInput has changes,
    ''' prompting unless auto-save or SilentSave applies. Validation failure moves to the offending
    ''' cell instead. A successful save, or having nothing to save, loads NewRow.
    ''' </summary>
    Public Function SetTableRow(ByVal NewRow As Integer, ByVal SilentSave As Boolean) As MsgBoxResult

        ' A new record always goes through the save path, even when nothing was typed.
        If (RowBeingEdited = -1 Or dsInput.HasChanges) Then   'Is there something to save?
            Dim yn As MsgBoxResult

            If gv.AutoSave Or SilentSave Then
                yn = MsgBoxResult.Yes
            ElseIf RowBeingEdited = -1 Then  'This is a new record.  New records get saved first time only with confirmation
                yn = Ync(330, "Save new Asset?")
            Else
                yn = Ync(340, "Save changes?")
            End If

            If yn = MsgBoxResult.Yes Then
                If TextBox1.Visible Then
                    ' A pending text box edit is committed first so that validation and the save
                    ' see it.
                    AssignGrdInputCellFromTextBox()
                    TextBox1.Visible = False
                End If

                ' -1 means everything passed; any other value is the row index that MoveToCell
                ' sends the cursor to.
                Dim iStuck As Integer = ValidateData() 'This also may throw up a message or take action

                If iStuck = -1 Then     'If passed validation, proceed
                    yn = SaveTableRow()  'Save asset

                    If yn = MsgBoxResult.Yes Then
                        IsFirstTagOrTakeAfterLaunch = False
                        ' RowBeingEdited moves to NewRow only after a successful save, so a failed
                        ' save leaves the current record loaded.
                        RowBeingEdited = NewRow

                        LoadRow(RowBeingEdited, False, False)
                        Return MsgBoxResult.Yes
                    Else
                        Return yn
                    End If
                Else
                    Return MoveToCell(iStuck)
                End If
            Else
                Return yn   'Return if the user said sod off
            End If
        Else  'No changes
            SetTableRow = MsgBoxResult.Yes
            RowBeingEdited = NewRow
            LoadRow(RowBeingEdited, False, False)


        End If
    End Function

    Public Sub SetupGrid()
        'Scoot both scroll bars the same distance away from the RH edge

        grdLookup.ColumnHeadersVisible = True   'We always want column headers on 
        grdLookup.RowHeadersVisible = False

        Dim iScrollWidth As Integer = 0

        If iScrollWidth Then
            With grdInput.VertScrollBar
                .Width -= iScrollWidth
                .Left -= iScrollWidth
            End With
            With grdLookup.VertScrollBar
                .Width = grdInput.VertScrollBar.Width
                .Left = grdInput.VertScrollBar.Left

            End With
        End If

    End Sub

#End Region

#Region " DataCellBeginEdit and popup functions. "

    ''' <summary>
    ''' Opens a popup chosen by field type. Type "L" and the four flag fields ask yes/no and store
    ''' "Y" or "N"; "D" opens the calendar; "N" and "I" open a numeric-filtered text box; other
    ''' types open a plain text box. DisableLookup forces the text box. Returns the GetYN result,
    ''' otherwise Ok.
    ''' </summary>
    Private Function ShowBasePopup(ByVal InsertedString As String, ByVal DisableLookup As Boolean) As MsgBoxResult
        'Shows string popup window.  Picks the popup type from the data source

        Dim SourceRow As DataRow
        Dim Bounds As Rectangle
        Dim sFldType As String
        Dim sFieldName As String
        Dim sCaption As String
        Dim yn As MsgBoxResult = MsgBoxResult.Ok

        SourceRow = grdInputDataRow(grdEditRow)

        Bounds = CalcPopupEditBounds(grdInput.GetCellBounds(grdEditRow, 1))

        sFldType = UCase(SourceRow.Item("type").ToString)
        sFieldName = LCase(SourceRow.Item("field").ToString)
        sCaption = SourceRow.Item("caption").ToString

        If DisableLookup Then 'No popups
            ShowPopupTextBox(Bounds, InsertedString)
        Else
            If sFldType = "L" OrElse sFieldName = "tr_access" OrElse sFieldName = "hold" _
                OrElse sFieldName = "tr_repas" OrElse sFieldName = "printed" Then
                ' Yes and No store the value and advance; Abort, Ignore and anything else leave
                ' the value and the cursor unchanged.
                yn = GetYN(sCaption & "?", InsertedString)
                Select Case yn
                    Case Is = MsgBoxResult.Yes
                        SourceRow.Item("value") = "Y"
                        MoveToNextCell(1)
                    Case Is = MsgBoxResult.No
                        SourceRow.Item("value") = "N"
                        MoveToNextCell(1)
                    Case Is = MsgBoxResult.Abort   'Esc
                    Case Is = MsgBoxResult.Ignore  'dunno, we're not returning it.
                    Case Else
                End Select
            ElseIf sFldType = "D" Then  'Date
                Dim InsertedKey As String 'Keys inserted by barcode read to set the initial date value
                ' The calendar is seeded from the cell's current text, not from InsertedString:
                ' "NOW" or empty gives Today, and other text goes through CDate, which throws on
                ' unparsable text and lands in the Catch.
                InsertedKey = UCase(LTrim(RTrim(grdInput.Item(grdEditRow, 1).ToString)))
                Try
                    If InpPanelInput.Enabled Then InpPanelInput.Enabled = False

                    If InsertedKey = "NOW" Or Len(InsertedKey) = 0 Then
                        If Not DatePopup Is Nothing Then DatePopup.Value = Today
                    Else
                        If Not DatePopup Is Nothing Then DatePopup.Value = CDate(InsertedKey)
                    End If
                    If Not DatePopup Is Nothing Then DatePopup.ShowCalendar(Me, Bounds)
                Catch ex As Exception
                    ' Fallback when the calendar can't open: the date is typed as digits only,
                    ' e.g. "12/0A3" becomes "1203".
                    If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then DatePopup.Visible = False
                    Dim chr As String
                    Dim i As Integer
                    Dim sOut As String = ""
                    If InsertedString IsNot Nothing Then
                        For i = 0 To InsertedString.Length - 1
                            chr = InsertedString.Substring(i, 1)
                            If chr >= "0" And chr <= "9" Then sOut &= chr
                        Next
                    End If
                    ShowPopupTextBox(Bounds, sOut)
                End Try

            ElseIf sFldType = "N" OrElse sFldType = "I" Then 'Nunmerics
                ' Only digits and dots are kept, e.g. "-1,234.5kg" becomes "1234.5"; repeated dots
                ' survive, as in "1.2.3". A Nothing string passes through unchanged.
                If InsertedString IsNot Nothing Then
                    Dim sOut As String = ""
                    Dim chr As String

                    Dim i As Integer
                    For i = 0 To InsertedString.Length - 1
                        chr = InsertedString.Substring(i, 1)
                        If chr >= "0" And chr <= "9" Then
                            sOut &= chr
                        ElseIf chr = "." Then
                            sOut &= chr
                        End If
                    Next
                    InsertedString = sOut

                End If
                ShowPopupTextBox(Bounds, InsertedString)
            Else
                ShowPopupTextBox(Bounds, InsertedString)
            End If
        End If
        Return yn
    End Function

    ''' <summary>
    ''' Entry point for editing the current row. It closes any open popup, raises the power timer
    ''' multiplier, reads the row's type, name, caption and lookup number, then routes by
    ''' gv.UseCustomPopups to built-in lookups, V2 popups or V1 numbered lookups.
    ''' </summary>
    Private Sub ShowFieldPopup(ByVal InsertedString As String, ByVal DisableLookup As Boolean)

        'Decide which popup window to show and shows it

        Dim SourceRow As DataRow

        Dim Bounds As Rectangle

        Dim sFldType As String, LookupNum As Integer
        Dim sFieldName As String
        Dim sCaption As String

        Dim SelectedPopup As LookupListItem = Nothing

        PowerManagement.PowerPolicyNotify(PowerManagement.PolicyNotify.UserActivityTimerMultiplier, True)

        If grdLookup.Visible Then grdLookup.Visible = False
        RestoreBtnSave()

        If TextBox1.Visible Then TextBox1.Visible = False
        If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then DatePopup.Close()
        PleaseShowPopup = False

        Bounds = CalcPopupEditBounds(grdInput.GetCellBounds(grdEditRow, 1))

        SourceRow = grdInputDataRow(grdEditRow)

        sFldType = UCase(SourceRow.Item("type").ToString)
        sFieldName = LCase(SourceRow.Item("field").ToString)
        sCaption = SourceRow.Item("caption").ToString

        ' The lookup column is converted implicitly to Integer; -1 means the field has no numbered
        ' lookup.
        LookupNum = SourceRow.Item("lookup").ToString

        ' Takes the first LookupListItem whose PopupName matches the field name, ignoring case; it
        ' is used only on the V2 path.
        For Each eachPopup As LookupListItem In gv.bsLookupsFile
            If sFieldName = eachPopup.PopupName.ToLower Then
                SelectedPopup = eachPopup
                Exit For
            End If
        Next

        ' The built-in path runs when the setting is not V2 and either the setting is None or
        ' LookupNum is -1. For example, V1 with lookup 3 uses the V1 path, V1 with -1 uses the
        ' built-in path, and None always uses the built-in path.
        If gv.UseCustomPopups <> GlobalVars.CustomPopupType.V2 And Not (gv.UseCustomPopups <> GlobalVars.CustomPopupType.None AndAlso LookupNum <> -1) Then  'Lookups

            Dim luView As DataView = Nothing
            Dim luBaseView As DataView = Nothing

            Dim luName As String = sFieldName

            If DisableLookup Then
            ElseIf sFldType = "L" OrElse sFldType = "D" OrElse sFldType = "N" OrElse sFldType = "I" _
            OrElse sFieldName = "tr_access" OrElse sFieldName = "hold" _
            OrElse sFieldName = "tr_repas" OrElse sFieldName = "printed" Then
                ' Yes/no, date, numeric and flag fields get no list, so they reach ShowBasePopup.
                luView = Nothing : luBaseView = Nothing

            ElseIf sFieldName = "cond" Then
                luView = gv.bsCondUserView
                luBaseView = gv.bsCondView
                ' luName is the key column that the base table must contain; cond, status and the
                ' three location fields map to fixed codes, and other fields use their own name.
                luName = "cn_code"
            ElseIf sFieldName = "ow_org" Then
                luView = gv.bsOrgUserView
                luBaseView = gv.bsOrgView
            ElseIf sFieldName = "status" Then
                luView = gv.bsStatUserView
                luBaseView = gv.bsStatView
                luName = "st_code"
            ElseIf sFieldName = "rm_tag" OrElse sFieldName = "l_rm_tag" OrElse sFieldName = "o_rm_tag" Then
                luView = gv.bsLocUserView
                luBaseView = gv.bsLocView
                luName = "rm_tag"
            ElseIf sFieldName = "ow_name" Then
                luView = gv.bsOwnerUserView
                luBaseView = gv.bsOwnerView
            ElseIf sFieldName = "ca_no" Then
                luView = gv.bsCatalogUserView
                luBaseView = gv.bsCatalogView
            Else
                luView = Nothing
                luBaseView = Nothing
            End If

            If DisableLookup Then   'We've already saved the table row 
                ShowPopupTextBox(Bounds, InsertedString)
            Else
                ' A list is shown only when both views exist, the user view has rows, and the base
                ' table has the key column; otherwise the type-based popup is used.
                If luView IsNot Nothing AndAlso luBaseView IsNot Nothing AndAlso luView.Count <> 0 _
                AndAlso luBaseView.Table.Columns.Contains(luName) Then
                    ShowPopupDialog(luView, luBaseView, luName, InsertedString, Nothing)
                Else
                    ShowBasePopup(InsertedString, False)
                End If
            End If

        ElseIf DisableLookup Then           'SQL lookups
            ShowPopupTextBox(Bounds, InsertedString)
        ElseIf gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then  '''' version 2 popup '
            If Not SelectedPopup Is Nothing Then
                ' V2 popups get no views, only the field name and the matched popup item.
                ShowPopupDialog(Nothing, Nothing, sFieldName, InsertedString, SelectedPopup)
            Else 'Nothing found, show free text box
                ShowBasePopup(InsertedString, False)
            End If

        Else                      'Version 1 popup
            ' V1 lookups are indexed by LookupNum. A missing or empty user view falls back to the
            ' text box; otherwise the first column of LuTableArr is the key.
            If gv.LuUserViewArr(LookupNum) Is Nothing Then
                ShowPopupTextBox(Bounds, InsertedString)
            ElseIf gv.LuUserViewArr(LookupNum).Count = 0 Or DisableLookup Then  '(No choices available) or insert failed
                ShowPopupTextBox(Bounds, InsertedString)
            Else
                ShowPopupDialog(gv.LuUserViewArr(LookupNum), gv.LuViewArr(LookupNum), gv.LuTableArr(LookupNum).Columns(0).ColumnName, InsertedString, Nothing)
            End If
        End If

        debug1()

    End Sub


#End Region

End Class
End Namespace
