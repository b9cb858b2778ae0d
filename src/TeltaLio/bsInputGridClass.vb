Imports Microsoft.WindowsCE.Forms
Imports TeltaLio.DraraDor.DataAccess.CSV

Namespace TeltaLio
''' <summary>
''' Edits one record of dvData as a vertical list of caption/value rows held in dtInput. Init binds
''' the record view, the prompts, the header label, the lookup grid and the CSV path, then
''' LoadPromptsToInputTable fills one input row per prompt. Taps and keys open an editor, a lookup
''' list, a yes/no choice or a calendar through ShowFieldPopup. Moving past the last row goes
''' through MoveToCell and SetTableRow, which validate and save the record with SaveToFile and then
''' load the next record.
''' </summary>
Public Class bsInputGridClass

    Inherits bsBaseDataGridClass
    ''' <summary>
    ''' Calendar shown for "D" fields by ShowBasePopup. Its CloseUp and Enter handlers write the
    ''' picked short date into column 1 of the row at dtInputRowNumber, and the scroll handlers move
    ''' it along with that cell.
    ''' </summary>
    Private WithEvents DatePopup As TeltaLio.DraraDor.Popups.DayPickerPopup
    ''' <summary>
    ''' Soft keyboard panel. ShowBasePopup turns it off before it shows the calendar, and Dispose
    ''' releases it.
    ''' </summary>
    Friend WithEvents InpPanel As Microsoft.WindowsCE.Forms.InputPanel

#Region "Declarations"

    ''' <summary>
    ''' CurrentCellChanged sets this to True and KeyDown always resets it to False on exit, so a
    ''' Down arrow that arrives while a row change is still being handled is ignored rather than
    ''' moving a second row.
    ''' </summary>
    Public OnNewRow As Boolean = False          'Used to detect holding down of arrow keys.
    Public AlwaysSilentSave As Boolean = False  'Asset Hunt always saves, no popup for
    '                                           'on cell change.
    Public NeverAutoAdvance As Boolean = False  'If true, entry is NOT advanced to next
    '                                           'asset after save.

    Private RotationField As String
    ''' <summary>
    ''' Input row of the prompt whose fldflags has bit value 2 set, or -1 when no prompt has it.
    ''' RotateUp puts the cursor on this row after every reload so scans feed the same field, and it
    ''' clamps the value to the last row.
    ''' </summary>
    Private RotationRow As Integer = -1

    ''' <summary>
    ''' Index in dvData of the record on screen. -1 means a new record that SaveInputScreenToDataRow
    ''' appends to the table only after all checks pass.
    ''' </summary>
    Public dvDataRowNumber As Integer = -1

    ''' <summary>
    ''' Read after a row change to reopen the field popup on the new row. ShowFieldPopup resets it
    ''' to False each time it runs.
    ''' </summary>
    Private PleaseShowPopup As Boolean = False

    ''' <summary>
    ''' Holds dtInput. SetTableRow checks dsInput.HasChanges to decide whether the record on screen
    ''' needs saving.
    ''' </summary>
    Private dsInput As DataSet
    ''' <summary>
    ''' One row per prompt, with the columns made in BuildInputTable. Column 0 (caption) is
    ''' read-only and column 1 (value) is the edit column.
    ''' </summary>
    Public dtInput As DataTable
    ''' <summary>
    ''' Source records. Its table also takes the housekeeping columns and is what SaveToFile writes
    ''' to the CSV.
    ''' </summary>
    Public dvData As DataView
    ''' <summary>
    ''' Prompt definitions, one row per field. LoadPromptsToInputTable reads fldname, fldflags,
    ''' fldlength, fldtype, fldcaption, flddefault, flddftsrc, fldfillreq, fldorder, fldregex and
    ''' fldrdonly, and reads the signature columns only if they exist.
    ''' </summary>
    Public dtPrompts As DataTable
    ''' <summary>
    ''' Also the MappingName that SetTwoColumnTableStyle gives its table style, so both names must
    ''' stay the same.
    ''' </summary>
    Private dtInputTableName As String = "input"
    Private grdLookupRestoreInpPanelOnExit As Boolean = False 'True if grdLookup turns 
    '                  'ON inppanel.enabled and we  don't turn it back OFF before
    ' showing itself

    'Lookup grid for Tag and Take. grdPicklist grid is declared in bsBaseDatagrid.
    Private CsvFilename As String
    ''' <summary>
    ''' Header label. LoadPromptsToInputTable sets its text to the work order and asset numbers, or
    ''' to the tag/take label.
    ''' </summary>
    Public lbWoas As bslabel
    ''' <summary>
    ''' Shared lookup popup grid passed in by Init. ShowFieldPopup fills and shows it, and
    ''' CloseAllPopups saves column 0 of its current row.
    ''' </summary>
    Public grdLookup As bsLookupGridClass
    ''' <summary>
    ''' Not Nothing while the record replaces another asset. It is loaded from rm_as_gs when
    ''' tr_repas is "Y", written back with tr_repas "Y" on save, cleared after a successful save,
    ''' and it makes SetLabelReplacementMark add "(New)" to the asset_no caption.
    ''' </summary>
    Public AssetNoToReplace As String

    'Tick differential between time cell is tapped down to time it is released. Below 
    'this value SelectFieldType=Lookup; above this value, SelectFieldType=BaseAll,
    'meaning that a pop-list shows and also an edit box shows. If you tap an item on
    'the list, the editbox shows that item, then you can tap the 'done' button on the 
    'keyboard or you can edit the item value and type 'done'. If you tap the done 
    'button while the editbox has focus the changed value is saved, otherwise the item
    'selected from the pop list is saved.

    Private TicksForPopup As Integer = 700

#End Region 'Declarations

#Region "Constructors and Destructors"

    ''' <summary>
    ''' Makes the caption column read-only and locks edits to column 1, so every popup in this class
    ''' targets the value column. The input table is built before anything binds to it, and the
    ''' calendar is added as a child control so it can be positioned over a cell.
    ''' </summary>
    Sub New()
        MyBase.New()
        GridStyle = GridType.InputGrid

        ReadOnlyColumns.Add(0)
        Me.RowHeadersVisible = False
        Me.ColumnHeadersVisible = False
        LockEditsToColumn = 1

        dsInput = New DataSet
        Call BuildInputTable()

        InpPanel = New Microsoft.WindowsCE.Forms.InputPanel
        ColumnDisplayStyle = ColumnDisplayStyle.Columns2
        DatePopup = New TeltaLio.DraraDor.Popups.DayPickerPopup
        Me.Controls.Add(DatePopup)
    End Sub

    ''' <summary>
    ''' Only a single-day selection is saved. Direction.None keeps the cursor on the same row, and
    ''' focus goes back to the grid so the following key events reach its handlers.
    ''' </summary>
    Private Sub DatePopup_CloseUp(ByVal sender As Object, ByVal fe As DraraDor.Popups.CloseUpEventArgs) _
    Handles DatePopup.CloseUp
        If fe.SingleDaySelected Then
            Me.SaveToCell(New DataGridCell(dtInputRowNumber, 1), DatePopup.Value.ToShortDateString, Direction.None)
        End If
        DatePopup.Hide()
        If Me.Visible Then Me.Focus()
    End Sub 'DatePopup_CloseUp

    ''' <summary>
    ''' Enter writes the date only when its short-date text differs from the cell, then moves down
    ''' one row. Enter is marked handled even when nothing changed.
    ''' </summary>
    Private Sub DatePopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles DatePopup.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                If DatePopup.Value.ToShortDateString <> Me.Item(dtInputRowNumber, 1).ToString Then
                    Me.SaveToCell(New DataGridCell(dtInputRowNumber, 1), DatePopup.Value.ToShortDateString, Direction.Down)
                End If
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' The grid is detached from its data source before the input tables are cleared and disposed.
    ''' The lookup grid and header label are only set to Nothing, not disposed, because Init
    ''' received them from the caller.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not Me.DataSource Is Nothing Then Me.DataSource = Nothing
            If Not DatePopup Is Nothing Then
                DatePopup.Dispose()
                DatePopup = Nothing
            End If
            dtInput = Nothing
            dsInput.Tables.Clear()
            dsInput.Dispose()
            grdLookup = Nothing
            lbWoas = Nothing
            dvData = Nothing
            dtInput = Nothing
            InpPanel.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub 'Dispose

#End Region 'Constructors and Destructors

#Region " Events "

    ''' <summary>
    ''' A click on the caption column does nothing. Any other click on a cell, or below the last row
    ''' where HitInfo is Nothing, opens the editor or popup for the current value.
    ''' </summary>
    Private Sub bsInputGridClass_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        If Me.LastCellHit.HitInfo Is Nothing OrElse _
        Me.LastCellHit.HitInfo.Type = Windows.Forms.DataGrid.HitTestType.Cell Then
            'If click was on a grid cell...
            'Could come here if click was in grid but below last row. In this case, 
            'hittype = Nothing.
            'If popup is not displayed then display it
            If Me.CurrentCell.ColumnNumber = 0 Then
                Exit Sub
            Else
                Me.ShowFieldPopup()
            End If
        End If
    End Sub 'bsInputGridClass_Click

    ''' <summary>
    ''' Runs only when the grid's row differs from dtInputRowNumber, the row last left through
    ''' MoveToCell. MoveToCell closes and saves any open popup, then updates dtInputRowNumber. A
    ''' Cancel result closes the form with DialogResult.Cancel. Exceptions are logged and shown in a
    ''' message box instead of being raised out of the event.
    ''' </summary>
    Private Sub bsInputGridClass_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CurrentCellChanged
        Try
            If Me.CurrentRowIndex <> dtInputRowNumber Then
                Call UnselectRows()
                OnNewRow = True
                Select Case MoveToCell(Me.CurrentRowIndex)
                    Case MsgBoxResult.Yes
                    Case MsgBoxResult.No
                    Case MsgBoxResult.Cancel
                        Me.ThisForm.DialogResult = DialogResult.Cancel
                End Select
                Me.Select(Me.CurrentRowIndex)
                If PleaseShowPopup Then Me.ShowFieldPopup()
            End If
        Catch ex As Exception
            Main.LogErr(ex)
            Main.bsMsgBox(ThisForm, 200, ex.Message)
            Exit Sub
        End Try
    End Sub 'bsInputGridClass_CurrentCellChanged

    ''' <summary>
    ''' Letters and digits open the editor with the key as its first character. A Down arrow on the
    ''' last row tries to advance to the next record. Enter is swallowed here and handled in KeyUp,
    ''' and Escape raises OnCancel.
    ''' </summary>
    Public Sub bsInputGridClass_KeyDown(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
            Case Keys.Down
                'If down arrow key is held down, this event fires repeatedly.
                'If it's already fired, ignore the next event, as we're just moving
                'one row down, and if we don't it zooms through the table.
                If OnNewRow Then
                    'repeat down arrow - ignore
                Else
                    ' Down on the last row asks MoveToNextCell(1) for one row past the bottom. For
                    ' example, with 8 prompt rows and dtInputRowNumber 7 the target is 8, which is
                    ' not below RowCount 8, so MoveToCell takes its save-and-advance branch.
                    OnNewRow = True
                    'Save existing values, if any changed
                    If CurrentRowIndex = RowCount - 1 Then
                        'Bottom of page already - try to move to next ticket
                        Select Case MoveToNextCell(1)
                            Case MsgBoxResult.Yes
                            Case MsgBoxResult.No
                            Case MsgBoxResult.Cancel
                                Me.ThisForm.DialogResult = DialogResult.Cancel
                        End Select
                        e.Handled = True
                    End If
                End If
            Case Keys.A To Keys.Z, Keys.D0 To Keys.D9, _
            Keys.NumPad0 To Keys.NumPad9 'Note: Alt+a sends Keys.a

                ' Skipped while the editor is open so that typing in it is not caught here. For
                ' Keys.A to Z and D0 to D9 the key code equals the character code, so Chr gives
                ' the typed capital letter or digit as the editor's first character.
                If Not Me.TextBox1.Visible Then
                    'Save current cell to dtInput and move to specified row
                    Select Case MoveToCell(CurrentRowIndex)
                        Case MsgBoxResult.Yes
                            Me.ShowFieldPopup(Chr(e.KeyCode))
                            'uses grdDataRow, grdLookupRow
                        Case MsgBoxResult.No
                        Case MsgBoxResult.Cancel
                            Me.ThisForm.DialogResult = DialogResult.Cancel
                    End Select
                    e.Handled = True
                End If
            ' F5 and Backspace reopen the editor or popup on the value column, showing the stored
            ' value.
            Case Keys.F5, Keys.Back


                If Me.CurrentCell.ColumnNumber = 0 Then
                Else
                    Me.ShowFieldPopup()
                    'uses grdDataRow, grdLookupRow
                End If
            Case Keys.Enter
                e.Handled = True
            Case Keys.Escape
                RaiseEvent OnCancel(Me)
            Case Else
        End Select
        OnNewRow = False
        Exit Sub
    End Sub  'bsInputGridClass_KeyDown

    ''' <summary>
    ''' Enter saves any open popup and stays on the same row. If the last tap recorded a press time,
    ''' a press that LastCellHit.EnoughTimeForPopup accepts opens the full popup, and a shorter one
    ''' opens only the plain textbox by passing DisableLookup True.
    ''' </summary>
    Private Sub bsInputGridClass_KeyUp(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Keys.Enter
                Select Case MoveToCell(CurrentRowIndex)
                    Case MsgBoxResult.Yes
                        If Me.LastCellHit.DnTime <> 0 Then
                            If Me.LastCellHit.EnoughTimeForPopup Then
                                Me.ShowFieldPopup()
                            Else
                                Me.ShowFieldPopup(Nothing, True)
                            End If
                        End If
                        e.Handled = True
                    Case MsgBoxResult.No
                    Case MsgBoxResult.Cancel
                        Me.ThisForm.DialogResult = DialogResult.Cancel
                End Select
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' The calendar is a separate control that does not scroll with the rows, so it is shown again
    ''' at the current cell's new bounds.
    ''' </summary>
    Private Sub bsInputGridClass_OnHsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnHsbValueChange
        'We must fake child control movement when grid scrolls because we fake the textbox
        'moving when rows scroll.
        If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then
            DatePopup.ShowCalendar(ThisForm, CalcTextBoxBounds(GetCellBounds(Me.CurrentRowIndex, 1)))
        End If
    End Sub

    ''' <summary>
    ''' Same repositioning as the horizontal case, for vertical scrolling.
    ''' </summary>
    Private Sub bsInputGridClass_OnVsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnVsbValueChange
        'We must fake child control movement when grid scrolls because we fake the textbox
        'moving when rows scroll.
        If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then
            DatePopup.ShowCalendar(ThisForm, CalcTextBoxBounds(GetCellBounds(Me.CurrentRowIndex, 1)))
        End If
    End Sub

#End Region 'Events

#Region "Methods"

    ''' <summary>
    ''' Tag, Take and Service all get the same housekeeping columns. Any other operation type adds
    ''' none.
    ''' </summary>
    Public Sub AddSrcHousekeepingCols()
        Select Case DefaultTagTAkeValue
            Case GlobalVars.TagOrTakeType.Tag, GlobalVars.TagOrTakeType.Take
                AddTagTakeHousekeepingCols()
            Case GlobalVars.TagOrTakeType.Service
                AddTagTakeHousekeepingCols()
        End Select
    End Sub

    ''' <summary>
    ''' Declares the bookkeeping columns with their type, default and width.
    ''' SaveInputScreenToDataRow overwrites inv_by, inv_date, inv_time, invtime, wm_dcmplt,
    ''' wm_tcmplt, rdrid and signatures on every save whenever the source table has them, so their
    ''' defaults here only matter for rows written some other way.
    ''' </summary>
    Public Sub AddTagTakeHousekeepingCols()
        SetDataFieldProps("tr_qty", "System.String", "1", 9)
        SetDataFieldProps("tr_tagtak", "System.String", _
            Main.TagOrTakeText(DefaultTagTAkeValue).ToUpper, 7)
        SetDataFieldProps("inv_by", "System.String", "", Main.gv.InitialsWidth)
        SetDataFieldProps("inv_date", "System.String", "NOW", 10)
        SetDataFieldProps("signatures", "System.String", "", -1)
        SetDataFieldProps("inv_time", "System.String", "NOW", 6)
        SetDataFieldProps("invtime", "System.String", "", -1)
        SetDataFieldProps("wm_dcmplt", "System.String", "NOW", 10)
        SetDataFieldProps("wm_tcmplt", "System.String", "NOW", 6)
        SetDataFieldProps("tr_access", "System.String", "Y", 1)
        SetDataFieldProps("rdrid", "System.String", "", 36)

        ' The replaced-asset column gets the same MaxLength as asset_no so that any asset number
        ' fits in it. Both replacement columns exist only when the source has asset_no.
        If dvData.Table.Columns.Contains("asset_no") Then
            SetDataFieldProps("rm_as_gs", "System.String", "", dvData.Table.Columns("asset_no").MaxLength)
            SetDataFieldProps("tr_repas", "System.String", "N", 1)
        End If

        SetDataFieldProps("tr_mvact", "System.String", "C", 1)
    End Sub

    ''' <summary>
    ''' "type" holds the one-letter field type tested later (C, M, D, N, I, L). "entry" is the
    ''' fill-requirement code given to FldFiller2. "unsortedfldorder" is the prompt's index in
    ''' dtPrompts. "lookup" is an index into Main.gv.LuTableArr, or -1 for none. "rxpattern" and
    ''' "rxreplace" are the two halves of fldregex.
    ''' </summary>
    Public Sub BuildInputTable()
        If Not dsInput.Tables.Contains(dtInputTableName) Then
            dsInput.Tables.Add(dtInputTableName)
            dtInput = dsInput.Tables(dtInputTableName)
        End If

        With dtInput.Columns
            .Add("caption", Type.GetType("System.String"))
            .Add("value", Type.GetType("System.String"))
            .Add("type", Type.GetType("System.String"))
            .Add("size", Type.GetType("System.String"))
            .Add("field", Type.GetType("System.String"))
            .Add("entry", Type.GetType("System.Int32"))
            .Add("fldorder", Type.GetType("System.Int32"))
            .Add("unsortedfldorder", Type.GetType("System.Int32"))
            .Add("lookup", Type.GetType("System.Int32"))
            .Add("rxpattern", Type.GetType("System.String"))
            .Add("rxreplace", Type.GetType("System.String"))
            .Add("defaultval", Type.GetType("System.String"))
            .Add("rdonly", Type.GetType("System.Boolean"))
            .Add("signature", Type.GetType("System.String"))
            .Add("sigflag", Type.GetType("System.String"))
            .Add("sigmk", Type.GetType("System.String"))
        End With
    End Sub

    ''' <summary>
    ''' With ForceEmptyValues True, values come from blanks, from the last record (PRIOR) or from
    ''' the prompt defaults, depending on ForcedValuesAreBlanks. The current record's stored values
    ''' are not used.
    ''' </summary>
    Public Sub ClearInput(ByVal ForceEmptyValues As Boolean, _
    ByVal ForcedValuesAreBlanks As Boolean)

        'Save any existing entry, write Prompts to Input table with field 
        'values from DataView table, without calling AppendInputToDgv.
        Call LoadPromptsToInputTable(dvDataRowNumber, ForceEmptyValues, _
            ForcedValuesAreBlanks)
    End Sub 'ClearInput

    ''' <summary>
    ''' Closes the calendar first, then the textbox editor, then the lookup grid. The editor's text
    ''' is saved only when it differs from the stored value, and the lookup saves column 0 of its
    ''' current row. With DoSaveToCell False both are dropped. The lookup grid is hidden only when
    ''' it has rows and a current row.
    ''' </summary>
    Public Overrides Sub CloseAllPopups(ByVal DoSaveToCell As Boolean, _
    ByVal Direction As Direction)
        'Treat cases alike and treat lookup popup specially.
        If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then
            DatePopup.Close()
        End If
        If Me.TextBox1.Visible Then
            If grdDataRow(dtInputRowNumber)("value").ToString <> Me.TextBox1.Text Then
                '***** Here we have a problem in that if Ent is 5 and 1 is field title
                'and 2 is no access field, the header row which displays these things
                'causes the row indices to be as if field 1 is index 0 and 2 is index 1
                'because of the header row. Thus, here, when we save, we need to call a 
                'function that asks 'is this a header row' from the grid and adjusts the 
                'index if it is. 
                If DoSaveToCell Then
                    Me.SaveToCell(Me.TextBox1.Text, Direction)
                End If
            End If
            Me.TextBox1.Visible = False
        End If
        If Not grdLookup Is Nothing AndAlso grdLookup.Visible Then
            'If popup is showing
            If (grdLookup.RowCount > 0) AndAlso grdLookup.CurrentRowIndex > -1 Then
                'Save current cell (it's value is same as current row) to table
                If DoSaveToCell Then
                    Me.SaveToCell(grdLookup.Item(grdLookup.CurrentRowIndex, 0).ToString, Direction)
                End If
                grdLookup.Visible = False
            End If
        End If
    End Sub 'CloseAllPopups

    ''' <summary>
    ''' The housekeeping columns are added to the source table before the prompts load, so fields
    ''' such as tr_qty exist when values are read. The record loaded is the current dvDataRowNumber,
    ''' which is -1 on a new instance, so the grid starts on a new record.
    ''' </summary>
    Public Sub Init(ByVal dvIoData As DataView, ByVal dtPrompts As DataTable, _
    ByVal OpType As GlobalVars.TagOrTakeType, _
    ByVal btnHeader As bslabel, ByVal tgrdLookup As bsLookupGridClass, _
    ByVal tCsvFilename As String)
        Me.dvData = dvIoData
        Me.dtPrompts = dtPrompts
        Me.DefaultTagTAkeValue = OpType
        Me.lbWoas = btnHeader
        If Not lbWoas Is Nothing Then Me.lbWoas.BackColor = Color.White
        Main.MakeButtonMultiLine(lbWoas)
        Me.grdLookup = tgrdLookup
        Me.CsvFilename = tCsvFilename

        Me.AddSrcHousekeepingCols()

        'Load fields from prompts.
        Call LoadPromptsToInputTable(dvDataRowNumber, False, False)

        SetGridFont(Main.gv.Preferences.FontHeight)
    End Sub 'Init

    ''' <summary>
    ''' Rebuilds dtInput for one record. The grid is detached while rows are rebuilt so row changes
    ''' cannot trigger saves. One row is added per prompt in dtPrompts order. The grid is then
    ''' rebound, the cursor is placed on the rotation row, and OnPromptsReloaded is raised.
    ''' </summary>
    Public Sub LoadPromptsToInputTable(ByVal dvDataRowNumber As Integer, ByVal ForceEmptyValues As Boolean, _
    ByVal ForcedValuesAreBlanks As Boolean)

        Dim SrcRow As DataRow
        Dim lcLookupTable As String 'To translate source column name to 
        'lookup table name for identifying the description column name.
        Dim Counter As Integer
        Dim CurrentValue As String
        Dim LookupCounter As Integer
        Dim RxPattern, RxReplace, tPrompt, tDefault, tDefaultSource, tFldFillReq, _
                tFieldName, tFldFlags, tFldLen, tFldType, _
                tFldOrderSt, tFldRegEx, tFldROnly, tsig, tsigflg, tsigmk As String
        Dim Divider As String
        Dim DividerLoc As Integer


        'Brand existing table rows as belonging to previous asset
        If Not Me.dtInput Is Nothing Then
            ' Clearing and then accepting leaves dtInput with no pending changes, so
            ' dsInput.HasChanges in SetTableRow reflects only edits made after this load.
            Me.dtInput.Rows.Clear()
            Me.dtInput.AcceptChanges()
        End If

        ' Replacement state and the rotation field belong to the previous record and are set again
        ' further down.
        AssetNoToReplace = Nothing
        Me.dvDataRowNumber = dvDataRowNumber
        Me.RotationField = Nothing
        Me.RotationRow = -1

        'Neuter the Input grid. This prevents currentrow changes from trying to save.
        Me.DataSource = Nothing

        If (Not Me.dtInput Is Nothing) AndAlso (Not Me.dvData Is Nothing) Then
            Me.dtInput.BeginLoadData()
            'One asset should add up to equal Me.LstInput values for one page.
            For Counter = 0 To dtPrompts.Rows.Count - 1
                SrcRow = dtPrompts.Rows(Counter)
                tFieldName = SrcRow("fldname").ToString
                tFldFlags = SrcRow("fldflags").ToString
                tFldLen = SrcRow("fldlength").ToString
                tFldType = SrcRow("fldtype").ToString
                tPrompt = SrcRow("fldcaption").ToString
                tDefault = SrcRow("flddefault").ToString
                tDefaultSource = SrcRow("flddftsrc").ToString
                tFldFillReq = SrcRow("fldfillreq").ToString
                tFldOrderSt = SrcRow("fldorder").ToString '0 base
                tFldRegEx = SrcRow("fldregex").ToString
                tFldROnly = SrcRow("fldrdonly").ToString
                tsig = ""
                tsigflg = "N"
                tsigmk = "N"
                If dtPrompts.Columns.Contains("fldsigval") Then _
                    tsig = SrcRow("fldsigval").ToString
                If dtPrompts.Columns.Contains("fldsigflag") Then _
                    tsigflg = SrcRow("fldsigflag").ToString
                If dtPrompts.Columns.Contains("fldsigmk") Then _
                    tsigmk = SrcRow("fldsigmk").ToString
                ' fldregex holds a pattern and an optional replacement separated by "-->". For
                ' example "[0-9]+-->X" gives pattern "[0-9]+" and replacement "X". Text with no
                ' divider is all pattern with an empty replacement.
                If tFldRegEx.Length > 0 Then
                    Divider = "-->"
                    DividerLoc = tFldRegEx.IndexOf(Divider)
                    If DividerLoc >= 0 Then
                        RxPattern = tFldRegEx.Substring(0, DividerLoc)
                        RxReplace = tFldRegEx.Substring(DividerLoc + Divider.Length)
                    Else
                        RxPattern = tFldRegEx
                        RxReplace = ""
                    End If
                Else
                    RxPattern = ""
                    RxReplace = ""
                End If

                ' For a new record or a forced clear, ForcedValuesAreBlanks wins. Otherwise a
                ' PRIOR source copies the field from the last record in dvData, or uses the
                ' default when dvData is empty, and any other source uses the default. An existing
                ' record shows its stored value.
                If dvDataRowNumber < 0 Or ForceEmptyValues = True Then
                    'new input or ClearInput call
                    If ForcedValuesAreBlanks Then
                        CurrentValue = ""
                    ElseIf tDefaultSource = "PRIOR" Then
                        If Me.dvData.Count = 0 Then
                            CurrentValue = tDefault
                        Else
                            CurrentValue = Me.dvData.Item(Me.dvData.Count - 1).Row(tFieldName).ToString
                        End If
                    Else
                        CurrentValue = tDefault
                    End If
                Else
                    'display value and
                    CurrentValue = Me.dvData.Item(dvDataRowNumber).Row(tFieldName).ToString
                End If

                ' Values are trimmed and upper-cased. A date field whose value starts with NOW or
                ' TODAY is passed to Main.NowX with today's date and stored as a short date
                ' string, so the grid never shows the keyword.
                CurrentValue = UCase(LTrim(RTrim(CurrentValue)))
                If tFldType = "D" And (CurrentValue.StartsWith("NOW") Or CurrentValue.StartsWith("TODAY")) Then
                    CurrentValue = Main.NowX(CurrentValue, System.DateTime.Today).ToShortDateString
                End If

                ' Bit value 2 in fldflags marks the field that scans feed into. If several prompts
                ' set it, the last one wins.
                If (CInt(tFldFlags) And 2) > 0 Then
                    Me.RotationField = tFieldName
                    Me.RotationRow = Counter
                End If

                'Add row to Input Table.
                Dim InputRow As DataRow
                InputRow = dtInput.NewRow
                InputRow("caption") = RearrangeText(tPrompt)
                InputRow("value") = CurrentValue
                InputRow("type") = tFldType
                InputRow("size") = tFldLen
                InputRow("field") = tFieldName
                InputRow("entry") = CInt(tFldFillReq)
                InputRow("fldorder") = Int(tFldOrderSt)
                InputRow("unsortedfldorder") = Counter
                ' Defaults to no lookup. The loop below links the prompt to a lookup table by
                ' name.
                InputRow("lookup") = -1
                InputRow("rxpattern") = RxPattern
                InputRow("rxreplace") = RxReplace
                InputRow("defaultval") = tDefault
                ' Read-only when fldrdonly starts with y, 1 or t in any case, such as "Yes", "1"
                ' or "True". Any other text, including empty, is editable.
                InputRow("rdonly") = tFldROnly.ToLower.StartsWith("y") Or _
                    tFldROnly.ToLower.StartsWith("1") Or _
                    tFldROnly.ToLower.StartsWith("t")
                InputRow("signature") = tsig
                InputRow("sigflag") = tsigflg
                InputRow("sigmk") = tsigmk

                ' A lookup table matches when its name without the first two characters equals the
                ' field name, ignoring case. For example, a table named "xxstatus" matches field
                ' "status". The first match wins and its index is stored in lookup.
                If Not Main.gv.LuTableArr Is Nothing Then
                    'If there is no lookup list (unassigned has lookup -1), see if one of
                    'the row's fields (tFieldName) is also a lookup table.
                    For LookupCounter = 0 To Main.gv.LuTableArr.Length - 1
                        lcLookupTable = Main.gv.LuTableArr(LookupCounter).TableName.Substring(2)
                        If lcLookupTable.ToLower = tFieldName.ToLower Then
                            InputRow("lookup") = LookupCounter
                            Exit For
                        End If
                    Next
                End If

                ' A failed add is reported for that prompt only. The loop goes on, so the other
                ' prompts still appear.
                Try
                    dtInput.Rows.Add(InputRow)
                Catch exArgNull As ArgumentNullException
                    Main.bsMsgBox(ThisForm, 210, exArgNull.ToString)
                Catch exArg As ArgumentException
                    Main.bsMsgBox(ThisForm, 215, exArg.ToString)
                Catch exCons As ConstraintException
                    Main.bsMsgBox(ThisForm, 220, exCons.ToString)
                Catch exNullNotAllowed As NoNullAllowedException
                    Main.bsMsgBox(ThisForm, 225, exNullNotAllowed.ToString)
                Catch ex As Exception
                    Main.bsMsgBox(ThisForm, 230, ex.ToString)
                End Try

            Next

            dtInput.EndLoadData()
            dtInput.AcceptChanges()
        End If

        ' In Service mode, an existing record shows "Wo#<l_movenum> Asset#<asset_no>". Either part
        ' is left out when its column is missing or blank, and the label stays unchanged when both
        ' are. A new service record shows the operation text, and other modes use TagOrTakeLabel.
        If Me.lbWoas IsNot Nothing Then
            If Me.DefaultTagTAkeValue = GlobalVars.TagOrTakeType.Service Then
                If Me.dvDataRowNumber > -1 Then
                    Dim waocd, vzonecd As Boolean
                    Dim d As DataRow
                    waocd = False
                    vzonecd = False
                    d = dvData.Item(Me.dvDataRowNumber).Row
                    waocd = d.Table.Columns.Contains("l_movenum") AndAlso _
                        Not String.IsNullOrEmpty(CStr(d("l_movenum")))
                    vzonecd = d.Table.Columns.Contains("asset_no") AndAlso _
                        Not String.IsNullOrEmpty(CStr(d("asset_no")))
                    d = Nothing

                    If waocd And vzonecd Then
                        lbWoas.Text = "Wo#" & _
                            dvData.Item(Me.dvDataRowNumber)("l_movenum").ToString.Trim & _
                        " Asset#" & dvData.Item(Me.dvDataRowNumber)("asset_no").ToString.Trim
                    ElseIf waocd Then
                        lbWoas.Text = "Wo#" & dvData.Item(Me.dvDataRowNumber)("l_movenum").ToString.Trim
                    ElseIf vzonecd Then
                        lbWoas.Text = "Asset#" & dvData.Item(Me.dvDataRowNumber)("asset_no").ToString.Trim
                    End If
                Else
                    lbWoas.Text = Main.TagOrTakeText(DefaultTagTAkeValue)
                End If
            Else
                Me.lbWoas.Text = Main.TagOrTakeLabel(Me.DefaultTagTAkeValue, dvDataRowNumber)
            End If
        End If

        ' An existing record that already has tr_repas "Y" reloads its replaced asset number, so a
        ' later save writes it back.
        If dvDataRowNumber >= 0 Then
            If dvData.Table.Columns.Contains("tr_repas") AndAlso _
            dvData.Table.Columns.Contains("rm_as_gs") AndAlso _
            dvData.Item(dvDataRowNumber)("tr_repas").ToString = "Y" Then
                Me.AssetNoToReplace = Me.dvData.Item(dvDataRowNumber)("rm_as_gs").ToString
            End If
        End If
        ' Runs after AssetNoToReplace is settled so the "(New)" mark on the asset_no caption
        ' matches it.
        Call SetLabelReplacementMark()
        'Reconnect input grid to data source.
        Me.DataSource = Me.dtInput

        ' Binding resets the current cell, so the rotation row is chosen after the grid is
        ' rebound.
        Call RotateUp()

        RaiseEvent OnPromptsReloaded(Me)
    End Sub 'LoadPromptsToInputTable

    ''' <summary>
    ''' Saves any open popup before moving.
    ''' </summary>
    Public Function MoveToCell(ByVal NewRowIndex As Integer) As MsgBoxResult
        Return MoveToCell(NewRowIndex, True)
    End Function

    ''' <summary>
    ''' A target inside the rows returns Yes and becomes current, and a negative target goes to row
    ''' 0. A target at or past RowCount saves the record and loads the next one through SetTableRow,
    ''' unless NeverAutoAdvance is set. If that does not return Yes, the cursor goes to the last
    ''' row. For example, with RowCount 8 a target of 8 takes the save branch, and on failure the
    ''' cursor lands on row 7.
    ''' </summary>
    Public Function MoveToCell(ByVal NewRowIndex As Integer, ByVal SaveFirst As Boolean) As MsgBoxResult
        'Moves input line highlight to specifed row or a nearby row.
        'That is, what is the physical location of the bar on the screen as indicated
        'by the CurrentRowIndex property. First, save input, then move bar.
        'NOTES:
        'THIS METHOD READS FROM, AND SAVES TO, THE INPUT TABLE (dtinput). THIS METHOD
        'DOES NOT TAKE IN RELEVANT ROW INDEX INFO. IT ASSUMES THAT dtInputRowNumber
        'CONTAINS THE CURRENT ROW NUMBER THAT WE ARE MOVING FROM.
        Static InMoveToCell As Boolean = False
        If InMoveToCell Then Return MsgBoxResult.Ok

        Dim OldRowIndex, OldColumnNumber As Integer
        ' Holds RowCount, not a row index. It is the exclusive upper bound for targets, and
        ' RowCount minus 1 is the last row.
        OldRowIndex = Me.RowCount 'bottom most row index
        OldColumnNumber = Me.CurrentCell.ColumnNumber

        ' Any pending editor or lookup value is written while dtInputRowNumber still names the row
        ' being left.
        Call CloseAllPopups(SaveFirst)

        If NewRowIndex > -1 And NewRowIndex < OldRowIndex Then
            Me.CurrentRowIndex = NewRowIndex
            MoveToCell = MsgBoxResult.Yes
        ElseIf NewRowIndex < 0 Then
            Me.CurrentRowIndex = 0
            MoveToCell = MsgBoxResult.Yes
        Else
            'Bottom -- caller-passed row index is past bottom.  Move to 
            '  that cell, not some other value returned by GetNextTableRow
            If Not Me.NeverAutoAdvance Then
                MoveToCell = SetTableRow(NextTableRow, False)
            End If
            'Handle cancel of mv to next PO part in POUPDATES
            If MoveToCell <> MsgBoxResult.Yes AndAlso OldRowIndex > 0 Then
                Me.CurrentRowIndex = OldRowIndex - 1
            End If
        End If

        If (Not Me.Focused) AndAlso Me.Visible Then Me.Focus()

        ' Saves, popups and NextTableRow all read dtInputRowNumber as "the row we are on", so it
        ' is updated only after the move is done. Its value column is where the next edit, scan
        ' or lookup choice is saved.
        dtInputRowNumber = Me.CurrentRowIndex
        MostRecentCell = New DataGridCell(dtInputRowNumber, LockEditsToColumn)

        InMoveToCell = False
    End Function

    Public Function MoveToNextCell(ByVal HowMany As Integer) As MsgBoxResult
        Return MoveToNextCell(HowMany, True)
    End Function

    ''' <summary>
    ''' The move is counted from dtInputRowNumber, not from the grid's CurrentRowIndex. For example,
    ''' dtInputRowNumber 3 with HowMany 1 calls MoveToCell(4).
    ''' </summary>
    Public Function MoveToNextCell(ByVal HowMany As Integer, ByVal SaveFirst As Boolean) As MsgBoxResult
        Dim RowNum As Integer

        'Current row number + number of rows to move
        RowNum = dtInputRowNumber + HowMany
        Return Me.MoveToCell(RowNum, SaveFirst)
    End Function

    ''' <summary>
    ''' Returns -1 when there is no view, the view is empty, the record is new, or the next index
    ''' would be past the end. For example, with dvData.Count 5 and dtInputRowNumber 4 the result is
    ''' 5, which becomes -1. SetTableRow treats -1 as "start a new blank record".
    ''' </summary>
    Public Function NextTableRow() As Int32
        'returns row index of next row in dvData.
        If dvData Is Nothing Then
            NextTableRow = -1
        ElseIf dvData.Count = 0 Then
            NextTableRow = -1
        ElseIf dtInputRowNumber = -1 Then
            'This condition happens when we insert without using zbs3: if we create
            'a new row and then hit the insert btn, this is inserting past the last 
            'row; if we move to a prior row and hit the insert btn, a new row is 
            'inserted in position X and the user-visible current row is X+1. So, 
            'this condition occurs when last row needs to be follwed by new row.
            'For that reason, do not test for this condition before trying to 
            'return next row index - we havent checked for dtInputrow number > LastRow
            NextTableRow = -1
        Else
            NextTableRow = dtInputRowNumber + 1
            If NextTableRow >= dvData.Count Then 'Sep 3
                NextTableRow = -1
            End If
        End If
    End Function

    ''' <summary>
    ''' Never returns less than -1. For example, 0 gives -1, and -1 gives -2, which is clamped to
    ''' -1.
    ''' </summary>
    Public Function PriorTableRow() As Int32
        'returns row index of prior row in dvData.
        If dvData.Count = 0 Then
            PriorTableRow = -1
        Else
            PriorTableRow = dtInputRowNumber - 1
            If PriorTableRow < -1 Then
                PriorTableRow = -1
            End If
        End If
    End Function

    ''' <summary>
    ''' With any rows, focuses the value column of RotationRow. It uses row 0 when there is no
    ''' rotation field or dvData is empty. A RotationRow past the last row is clamped, and
    ''' RotationField is refreshed from that row. For example, RotationRow 12 with 10 rows becomes
    ''' 9.
    ''' </summary>
    Public Sub RotateUp()
        'Sets the cell from which scanned asset nums feed.
        'KEEP IN MIND: WHEREVER IS CURRENT ROW, THAT'S WHERE THE CELL POINTER
        'SITS. THE GRID ASSUMES THAT THE ENTRY JUST CREATED IS WANTED SO UNTIL WE 
        'SCROLL DOWN, IT SETS CURROW = LASTROW. TO GET AROUND THAT, WE SET THE INPUT
        'TABLE CURROW TO A SPECIFIC VALUE.
        If Me.RowCount > 0 Then
            If RotationRow < 0 Or dvData.Count = 0 Then
                'Set the initial cell. First record.
                Me.CurrentCell = New DataGridCell(0, 1)
            Else
                'Set the next cell to focus upon. Places cell pointer and moves cell.
                If RotationRow > Me.RowCount - 1 Then
                    RotationRow = Me.RowCount - 1
                    RotationField = dtInput.Rows(RotationRow)("field").ToString
                End If
                Me.CurrentCell = New DataGridCell(RotationRow, 1)
            End If
        End If
    End Sub

    Public Overrides Function SaveToDataTable() As MsgBoxResult
        SaveToDataTable = SaveInputScreenToDataRow()
    End Function

    Public Function InPup(ByVal FldAls As String, ByVal FldName As String) As Boolean

        Return True


    End Function

    ''' <summary>
    ''' Leaves dvData untouched when nothing is dirty. It writes every input row into the target
    ''' row, collects all validation messages instead of stopping at the first, adds bookkeeping
    ''' stamps, and then throws one exception holding all messages. The catch cancels the edit of an
    ''' existing row and returns No. A new row is added to the table only when every check passes.
    ''' </summary>
    Public Function SaveInputScreenToDataRow() As MsgBoxResult
        'Saves one line from dtInput, the input grid table row, to the corresponding row
        '(dvDataRowNumber) in dvData, the source table. If there are errors, beep to
        'inform the user and return No.
        'DsrcRow contains the input grid variable data and is valid for this line of the
        'input table only. It's an input value. SrcTable is the output data structure,
        'with a row for each asset.
        Dim MsgString, MissingFields As String

        Dim DsrcRow, DtgtRow As DataRow
        Dim CurColName As String
        Dim CurCellLength As Integer
        Dim CurColDesc, CurCellLenString As String
        Dim CurEntryType As Integer

        Dim TargetColumnValue As String
        Dim PopupCell As DataGridCell
        Dim datetoday As Date = Now

        DsrcRow = Nothing
        DtgtRow = Nothing
        MissingFields = ","
        CurEntryType = -1
        MsgString = ""

        If dvData Is Nothing Then
            Call Main.bsMsgBox(Me.ThisForm, 235, "Unable to save Asset. " & _
                "No source datatable.", MsgBoxStyle.Critical)
            Return MsgBoxResult.No
        ElseIf Me.IsDirty = False Then
            'Return ok if there are no changes
            Return MsgBoxResult.Yes
        End If

        '********** For lookup datacolumns (cn_code, st_code, rm_tag, etc)
        '   when description changes, save as above but with code value 
        '   instead of description value. ********
        'Get relevant row out of dgYinputRowNumber and the corresponding row out of the
        'DataTable.
        Try

            ' A new record gets TR_TAGTAK before the field loop, so a tr_tagtak prompt, if
            ' present, overwrites it.
            If Me.dvDataRowNumber = -1 Then
                'Insert new row at end.
                DtgtRow = dvData.Table.NewRow
                'SetTagTakeValue for new row.
                If DefaultTagTAkeValue = GlobalVars.TagOrTakeType.Tag Or _
                    DefaultTagTAkeValue = GlobalVars.TagOrTakeType.Take Then
                    DtgtRow("TR_TAGTAK") = Main.TagOrTakeText(DefaultTagTAkeValue).ToUpper
                End If
            Else
                DtgtRow = dvData.Item(dvDataRowNumber).Row
                'Row.BeginEdit turns row into proposed so we can call an error 
                'function instead of having the DataTable automatically cause an
                'error.
                DtgtRow.BeginEdit()
            End If

            Dim ClosedByTrAccess As Boolean = False
            ' Defaults to the current user's initials. It is always written to inv_by after the
            ' loop when that column exists.
            Dim InitialsVal As String = Main.gv.Preferences.CurrentInitials.ToUpper.Trim
            Dim SignaturesString As String = ""

            For Each DsrcRow In Me.dtInput.Rows
                'one iteration for ea row in cdgInput
                Dim NewValue As String = DsrcRow("value").ToString.Trim
                CurColName = DsrcRow("field").ToString.ToLower.Trim
                Dim datatype As String = DsrcRow("type").ToString.ToUpper.Trim
                CurColDesc = DsrcRow("caption").ToString.Trim
                CurCellLenString = DsrcRow("size").ToString 'dictionary value 
                CurEntryType = CInt(DsrcRow("entry"))
                Dim fldfill2Obj As New FldFiller2(CurEntryType, Main.gv.PcBsVersion)
                CurCellLength = NewValue.Length
                ' Each input row with strokes adds one fragment. For example, field "sig1" with
                ' value "X" and strokes S gives
                ' "<signature><fldname>sig1</fldname><fldvalue>X</fldvalue><strokes>S</strokes></signature>".
                ' All fragments are wrapped in a single <signatures> element after the loop.
                If Not String.IsNullOrEmpty(DsrcRow("signature").ToString) Then
                    SignaturesString &= "<signature><fldname>" & CurColName & _
                        "</fldname><fldvalue>" & NewValue.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;") & "</fldvalue><strokes>" & _
                        DsrcRow("signature").ToString & "</strokes></signature>"

                End If

                ' Input rows are accepted at load, so an inv_by row the user did not edit is
                ' Unchanged. Its value is replaced with the current initials and written back to
                ' the grid.
                If CurColName = "inv_by" AndAlso _
                Not (DsrcRow.RowState = DataRowState.Added Or DsrcRow.RowState = DataRowState.Modified) Then

                    NewValue = Main.gv.Preferences.CurrentInitials.ToUpper.Trim
                    DsrcRow("value") = NewValue
                    InitialsVal = NewValue
                End If

                ' Once a tr_access of "N" is seen, the flag stays set for this row and every later
                ' row in prompt order, so they skip validation but are still written. Rows before
                ' it were already checked.
                If CurColName = "tr_access" AndAlso NewValue = "N" Then
                    ClosedByTrAccess = True
                End If

                If Not ClosedByTrAccess Then
                    'If field length is zero, code ok, data type is not relevant. If code
                    'is not zero (entry?) and request is mandatory and field is empty,
                    'then this is an error.
                    If String.IsNullOrEmpty(NewValue) And fldfill2Obj.BlankNotOk Then
                        'If field is mandatory but empty, error msg
                        MissingFields = MissingFields + CurColName + ","
                        MsgString &= vbCrLf & CurColDesc & " cannot be empty."
                        GoTo NextColValue 'Next dgc
                    ElseIf String.IsNullOrEmpty(NewValue) And fldfill2Obj.BlankAlwaysOk Then
                        GoTo NextColValue
                    End If

                    ' The fill code picks the test. AnythingOk skips. EntirelyFull checks by type.
                    ' MustBeInPopup needs a lookup match. OneOrMore falls through to the general
                    ' type checks below, and any other code skips. For example, EntirelyFull on a
                    ' "C" field of size "6" holding "1234" fails because 4 is less than 6.
                    Select Case fldfill2Obj.HowToValueTest
                        Case ValTestEnum.AnythingOk
                            'Don't test the value.
                            GoTo NextColValue
                        Case ValTestEnum.EntirelyFull
                            'Test that the data fills the entire column.
                            Select Case datatype
                                Case "C"
                                    If CurCellLength < CInt(CurCellLenString) Then
                                        MissingFields = MissingFields + CurColName + ","
                                        MsgString &= vbCrLf & _
                                            CurColDesc & " must be " & CurCellLenString & " long."
                                    End If
                                Case "M"
                                    If CurCellLength = 0 Then
                                        MissingFields = MissingFields + CurColName + ","
                                        MsgString &= vbCrLf & _
                                            CurColDesc & " must be 1 or more long."
                                    End If
                                Case "D"
                                    If Main.ValidDate(NewValue) = False Then
                                        MissingFields = MissingFields + CurColName + ","
                                        MsgString &= vbCrLf & _
                                            CurColDesc & " [" & NewValue & "] is invalid."
                                    End If
                                Case "N", "I"
                                    ' Val returns 0 for text that does not start with a number, so
                                    ' "abc" fails here as well as "0" and "0.0".
                                    If Val(NewValue) = 0 Then
                                        MissingFields = MissingFields + CurColName + ","
                                        MsgString &= vbCrLf & _
                                            CurColDesc & " must be larger than 0."
                                    End If
                            End Select
                            GoTo NextColValue
                        Case ValTestEnum.MustBeInPopup
                            'testGrdPopRow is the row in cmPopList that corresponds to 
                            'the registered value of the dtinput value of this row.
                            Dim i As Integer
                            ' A negative index means the value was not found in the field's lookup
                            ' list.
                            i = Main.GetLookupDataRow(Me, PopupCell, Me.grdLookup, NewValue)
                            If i >= 0 Then
                                GoTo NextColValue 'Next dgc
                            Else
                                MissingFields = MissingFields + CurColName + ","
                                MsgString &= vbCrLf & _
                                    CurColDesc & " [" & NewValue & "] not in popup."
                            End If
                            GoTo NextColValue
                        Case ValTestEnum.OneOrMore
                            'Do the default behavior.
                        Case Else
                            GoTo NextColValue
                    End Select

                    ' Reached only for OneOrMore. Text and memo fields need at least one
                    ' character, dates must pass ValidDate, and numbers must be present and
                    ' IsNumeric.
                    Select Case datatype
                        Case "C", "M"
                            If CurCellLength = 0 Then
                                MissingFields = MissingFields + CurColName + ","
                                MsgString &= vbCrLf & CurColDesc & " must be 1 or more long."
                            End If
                        Case "D"
                            If Main.ValidDate(NewValue) = False Then
                                MissingFields = MissingFields + CurColName + ","
                                MsgString &= vbCrLf & _
                                    CurColDesc & " [" & NewValue & "] is invalid."
                            End If
                        Case "N", "I"
                            If String.IsNullOrEmpty(NewValue) Then
                                MissingFields = MissingFields + CurColName + ","
                                MsgString &= vbCrLf & _
                                    CurColDesc & " must be 1 or more digits."
                            ElseIf Not IsNumeric(NewValue) Then
                                MissingFields = MissingFields + CurColName + ","
                                MsgString &= vbCrLf & _
                                    CurColDesc & " must be a number."
                            End If
                    End Select
                End If

' Every field reaches this label, whether valid or not, so its value is still written to the edit
' copy. Validation errors only stop the final commit.
NextColValue:
                'normalize date values
                If datatype = "D" Then
                    If NewValue.Trim.Length > 0 Then

                        ' A value with "-", "/" or "." at index 4 is taken to start with a
                        ' four-digit year and is kept as typed. Anything else goes through CDate
                        ' and is reformatted as yyyy-MM-dd. Text that CDate cannot parse is kept
                        ' unchanged.
                        If NewValue.IndexOf("-") = 4 Or _
                        NewValue.IndexOf("/") = 4 Or _
                        NewValue.IndexOf(".") = 4 Then
                            'In case of string args, this checks for a leading day part.
                            GoTo DTSkip
                        Else 'must be sep=/ or missing
                            Try
                                NewValue = Format(CDate(NewValue), "yyyy-MM-dd")
                            Catch
                            End Try
                        End If
                    End If
                End If
DTSkip:

                ' Stays DBNull when the target already holds the same text, so unchanged fields
                ' are not reassigned.
                Dim TypedValue As Object = DBNull.Value
                TargetColumnValue = DtgtRow(CurColName).ToString
                If TargetColumnValue Is Nothing Then
                    'Must save the new value.
                    TypedValue = NewValue
                ElseIf TargetColumnValue <> NewValue Then
                    'Must save the new value.
                    TypedValue = NewValue
                Else
                    'No change to table value
                End If

                ' If the plain assignment fails, the value is converted based on the type of the
                ' value now in the column. For a Boolean, text goes through Main.IsTrue. For a
                ' Date, empty text becomes NowX of a NOW or TODAY flddefault in sortable "s" form,
                ' or DBNull. If the second assignment also fails, the first error goes to the
                ' outer handler.
                If TypedValue IsNot Nothing AndAlso TypedValue IsNot DBNull.Value Then
                    'Write the new value to the target grid.
                    Try
                        DtgtRow(CurColName) = TypedValue
                    Catch ex As Exception
                        If TypeOf (DtgtRow(CurColName)) Is Boolean Then
                            If TypeOf TypedValue Is DBNull Then
                                TypedValue = False
                            ElseIf TypedValue Is Nothing Then
                                TypedValue = False
                            ElseIf TypeOf TypedValue Is String Then
                                TypedValue = (Main.IsTrue(CStr(TypedValue)))
                            Else
                                TypedValue = False
                            End If
                        ElseIf TypeOf (DtgtRow(CurColName)) Is Date Then
                            If TypeOf TypedValue Is DBNull Then
                                TypedValue = DBNull.Value
                            ElseIf TypedValue Is Nothing Then
                                TypedValue = DBNull.Value
                            ElseIf TypeOf TypedValue Is String Then
                                If CStr(TypedValue).Trim.Length = 0 AndAlso _
                                DtgtRow.Table.Columns(CurColName).ExtendedProperties.Contains("flddefault") Then
                                    Dim TypedString As String = DtgtRow.Table.Columns(CurColName).ExtendedProperties("flddefault").ToString
                                    If TypedString.StartsWith("NOW") Or _
                                    TypedString.StartsWith("TODAY") Then
                                        TypedValue = Main.NowX(TypedString, datetoday).ToString("s")
                                    Else
                                        TypedValue = DBNull.Value
                                    End If
                                End If
                            End If
                        End If
                        Try
                            DtgtRow(CurColName) = TypedValue
                        Catch exInner As Exception
                            Throw ex
                        End Try
                    End Try
                End If

            Next 'cell in row

            ' Written only when the source table has a signatures column. The XML is simply
            ' dropped otherwise.
            If Not String.IsNullOrEmpty(SignaturesString) Then
                SignaturesString = "<signatures>" & SignaturesString & "</signatures>"
                If dvData.Table.Columns.Contains("signatures") Then _
                    DtgtRow("signatures") = SignaturesString
            End If
            ' All stamps use the one datetoday captured at the start, so date, time and invtime
            ' agree. For example, a save at 14:05:09 writes inv_time and wm_tcmplt as "140509".
            If dvData.Table.Columns.Contains("inv_by") Then _
                DtgtRow("inv_by") = InitialsVal
            If dvData.Table.Columns.Contains("invtime") Then _
                DtgtRow("invtime") = datetoday.ToString("s")
            If dvData.Table.Columns.Contains("inv_date") Then _
                DtgtRow("inv_date") = Format(datetoday, "yyyy-MM-dd")
            If dvData.Table.Columns.Contains("inv_time") Then _
                DtgtRow("inv_time") = Format(datetoday, "HHmmss")
            If dvData.Table.Columns.Contains("wm_dcmplt") Then _
                DtgtRow("wm_dcmplt") = Format(datetoday, "yyyy-MM-dd")
            If dvData.Table.Columns.Contains("wm_tcmplt") Then _
                DtgtRow("wm_tcmplt") = Format(datetoday, "HHmmss")
            If dvData.Table.Columns.Contains("rdrid") Then _
                DtgtRow("rdrid") = Main.gv.DeviceID
            ' The replacement columns are written only while a replacement is pending.
            If Not Me.AssetNoToReplace Is Nothing Then
                DtgtRow("rm_as_gs") = AssetNoToReplace
                DtgtRow("tr_repas") = "Y"
            End If

            ' A record left without an access status is saved as "Y". A value the user chose,
            ' including "N", is kept.
            If dvData.Table.Columns.Contains("tr_access") Then
                'If user has not set the status, set it to 'Printed' on removal of IP.
                Dim AccessCode As String = DtgtRow("tr_access").ToString
                If (AccessCode.Trim.Length = 0) Then
                    'Save only if value is currently empty
                    DtgtRow("tr_access") = "Y"
                End If
            End If

            ' Thrown only after every field and stamp is written, so one message lists every
            ' failing field.
            If MsgString.Length > 0 Then
                Throw New Exception(MsgString)
            End If

            'dvDataRowNumber = -1 when adding a new row.
            If dvDataRowNumber = -1 Then
                dvData.Table.Rows.Add(DtgtRow)
            Else
                DtgtRow.EndEdit()
            End If

            DtgtRow = Nothing
            AssetNoToReplace = Nothing
        Catch ex As Exception
            ' Any failure, validation or assignment, is logged, beeps, rolls back an existing row
            ' and returns No. A new row is simply never added.
            Main.LogErr(ex)
            Call Main.MakeBeep(GlobalVars.BeepType.AssetNotSaved)
            'Throw away the edit copy of the row and restore the
            'original copy saved when we started.
            If dvDataRowNumber >= 0 AndAlso DtgtRow IsNot Nothing Then
                DtgtRow.CancelEdit()
            End If 'Restore data row to orig state
            Call Main.bsMsgBox(ThisForm, 240, _
                        ex.Message, 16)
            Return MsgBoxResult.No
        End Try

        Return MsgBoxResult.Yes
    End Function

    ''' <summary>
    ''' The record is first written into dvData. The whole source table is then written to the CSV
    ''' file, with header descriptions. AcceptChanges on both tables follows only a successful
    ''' write, so dsInput.HasChanges is False until the next edit. A write failure is logged and
    ''' returns No with changes still pending.
    ''' </summary>
    Public Overrides Function SaveToFile() As MsgBoxResult
        Dim Dad As MsgBoxResult = SaveToDataTable()

        If Dad = MsgBoxResult.Yes Then
            Try

                Dim c As New CSVDataAdapter(CsvFilename, True)
                c.UseHeaderDescription = True
                c.Update(dvData.Table.DataSet, dvData.Table.TableName)
                c = Nothing

                If Not dvData Is Nothing Then
                    dvData.Table.AcceptChanges()
                End If
                If Not dtInput Is Nothing Then
                    dtInput.AcceptChanges()
                End If
            Catch exRetry As Exception
                Main.LogErr(exRetry)
                Dad = MsgBoxResult.No
            End Try
        End If
        Return Dad
    End Function

    ''' <summary>
    ''' Only the first asset_no row is touched. The mark is added or removed only when needed, so
    ''' repeated calls are harmless. For example, "Asset No" becomes "Asset No(New)" while a
    ''' replacement is pending and goes back once AssetNoToReplace is Nothing.
    ''' </summary>
    Public Sub SetLabelReplacementMark()
        Dim FlatString As String = "(New)"
        '' Add or remove replacement asset no indication
        For Each dr As DataRow In dtInput.Rows
            If dr("field").ToString.ToLower = "asset_no" Then
                Dim t As String = dr("caption").ToString
                If t.EndsWith(FlatString) Then
                    'set no flatstring
                    If AssetNoToReplace Is Nothing Then
                        t = t.Substring(0, t.Length - FlatString.Length)
                        dr("caption") = t
                    End If
                Else
                    If Not AssetNoToReplace Is Nothing Then
                        t &= FlatString
                        dr("caption") = t
                    End If
                End If
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every string column of the source table first gets an empty default. Each prompt with a
    ''' matching column then sets that column's default and, except for dates, its MaxLength. A
    ''' blank or zero size, or a memo of size 4, gives -1, meaning no limit. A value the column
    ''' refuses is reported per field, and the loop goes on.
    ''' </summary>
    Public Sub SetSrcTableDefaultValues()
        Dim FieldLen As Integer
        Dim fieldname As String
        Dim DataType As String
        Dim FieldSize As String
        Dim FieldDefaultVal As String
        Dim debugrow As DataRow

        If Not dvData Is Nothing Then
            For Each dc As DataColumn In dvData.Table.Columns
                Dim t As String = dc.DataType.Name
                Select Case t
                    Case "String"
                        dc.DefaultValue = ""
                End Select
                'Else leave default values as they are.
            Next

            'Now set default value and maxlength for new dv tablea columns based on 
            'input grid table values.

            For Each debugrow In dtInput.Rows
                fieldname = debugrow("field").ToString
                DataType = debugrow("type").ToString
                FieldSize = debugrow("size").ToString
                FieldDefaultVal = debugrow("defaultval").ToString

                If dvData.Table.Columns.Contains(fieldname) Then
                    If FieldSize Is Nothing OrElse FieldSize.Trim.Length = 0 Then
                        'Remember 0 = accept no entries.
                        FieldLen = -1
                    ElseIf DataType = "M" And CInt(FieldSize) = 4 Then
                        'Must allow bigger than 4 chars so autowidth of column works.
                        FieldLen = -1
                    ElseIf CInt(FieldSize) = 0 Then
                        FieldLen = -1
                    Else 'It's a normal value
                        FieldLen = CInt(FieldSize)
                    End If

                    Try
                        If DataType <> "D" Then
                            dvData.Table.Columns.Item(fieldname).MaxLength = FieldLen
                        End If
                        dvData.Table.Columns.Item(fieldname).DefaultValue = FieldDefaultVal
                    Catch ex As Exception
                        Call Main.bsMsgBox(ThisForm, 245, "Max Length (" & _
                            FieldLen.ToString & ") for '" & dvData.Table.TableName & "." & _
                            fieldname & "' is invalid." & vbCrLf & _
                            ex.Message, MsgBoxStyle.Critical)
                    End Try
                    'Else do nothing if there is no corresponding column in the source
                    'Data view table.
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A save is needed for a new record or when dsInput has changes. It happens silently under
    ''' AutoSave, SilentSave or AlwaysSilentSave, and otherwise after a Yes/No/Cancel question. No
    ''' returns No without loading anything, and Cancel returns Cancel, which callers use to close
    ''' the form. When nothing changed, NewRow loads straight away.
    ''' </summary>
    Public Function SetTableRow(ByVal NewRow As Integer, ByVal SilentSave As Boolean) As MsgBoxResult
        'Save input line and move to specified row.
        If (dvDataRowNumber = -1) Or dsInput.HasChanges = True Then
            If Main.gv.AutoSave Or SilentSave Or AlwaysSilentSave Then
                SetTableRow = MsgBoxResult.Yes
            ElseIf Me.dvDataRowNumber = -1 Then
                SetTableRow = Main.bsMsgBox(Me.ThisForm, 250, _
                    "Save new Asset?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question)
            Else
                SetTableRow = Main.bsMsgBox(Me.ThisForm, 255, _
                    "Save changes?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question)
            End If

            If SetTableRow = MsgBoxResult.Yes Then
                Dim TopFaultRtn As Integer
                ' Handlers of OnValidation report a bad prompt row. A FirstBadPromptRow of -1 lets
                ' the save go ahead, and any other value moves the cursor to that row instead of
                ' saving.
                Dim PgValEventArgs As New grdOnValidateEventArgs(False, _
                dtInputRowNumber, -1)
                RaiseEvent OnValidation(Me, PgValEventArgs)

                TopFaultRtn = PgValEventArgs.FirstBadPromptRow
                If TopFaultRtn = -1 Then
                    SetTableRow = SaveToFile()
                    If SetTableRow = MsgBoxResult.Yes Then
                        ' NewRow is loaded only after the file write succeeds. -1 starts a new
                        ' blank record from the defaults.
                        Me.dvDataRowNumber = NewRow
                        Call Me.LoadPromptsToInputTable(NewRow, False, False)
                        SetTableRow = MsgBoxResult.Yes
                    End If
                Else
                    SetTableRow = Me.MoveToCell(TopFaultRtn)
                End If
            End If
        Else
            'AlwaysSave no-popup Save
            SetTableRow = MsgBoxResult.Yes
            Me.dvDataRowNumber = NewRow
            Call Me.LoadPromptsToInputTable(NewRow, False, False)
        End If
    End Function

    ''' <summary>
    ''' Splits the parent width equally between the two columns after taking off 4 pixels and any
    ''' enabled vertical scrollbar. For example, 240 wide with a 13-pixel bar gives (240-13-4)/2 =
    ''' 111.5, which rounds to 112 on assignment. The style is rebuilt only when it is not already
    ''' the caption/value pair; otherwise only the widths change.
    ''' </summary>
    Private Sub SetTwoColumnTableStyle()
        Dim totWidth, varcolwidth As Integer

        'NOTE THAT AS OF 3/6/2012, SOME PREVRESOLU WIDTH CALCULATION IS HAPPENING LATER
        'WHICH DEFEATS THIS ROUTINE.
        'Remember width of a DataGrid, PPC2003 emulator on P900 is 240 vs 318. 
        'need to set to larger
        totWidth = Me.Parent.Width

        If Me.VertScrollBar Is Nothing Then
            varcolwidth = (totWidth - 4) / 2.0
        Else
            If Me.VertScrollBar.Enabled Then
                varcolwidth = (totWidth - Me.VertScrollBar.Width - 4) / 2.0
            Else
                varcolwidth = (totWidth - 4) / 2.0
            End If
        End If

        If Me.TableStyles.Count = 0 OrElse Not Me.TableStyles(0).GridColumnStyles.Count = 2 OrElse _
            Not Me.TableStyles(0).GridColumnStyles(0).MappingName = "caption" Then
            'Values need for each table column
            Dim tsCustomDescCol As Windows.Forms.DataGridTableStyle
            tsCustomDescCol = New Windows.Forms.DataGridTableStyle
            '*** START INPUT GRID CHILDREN
            '*** ONE PER PROMPT ROW IN THE INPUT GRID. 
            Dim PromptCol As bsDataGridTextBoxColumn
            Dim PromptNameCol As bsDataGridTextBoxColumn
            'this is a FOR EACH ROW IN STRUCTURAL INFO  
            'we know what is in a column, set type to text, name, view columns of this
            'style, taking these names from the view list.  TableIndex is the index
            'of the the column in the view as in view.column(index)
            PromptCol = New bsDataGridTextBoxColumn(Me)
            PromptNameCol = New bsDataGridTextBoxColumn(Me)
            'Note that these props are for the DataGridTextBoxColumn only. I can't
            'find anything with which to set varcolWidth for the GridColumnStyle grid.
            With PromptCol
                .MappingName = "caption"
                .HeaderText = "Caption"
                .Width = varcolwidth
            End With

            With PromptNameCol
                .MappingName = "value"
                .HeaderText = "Value"
                .Width = varcolwidth
            End With

            With tsCustomDescCol
                'This datacolumnstyle maps to the table named 'input'. 
                .MappingName = "input"
                .GridColumnStyles.Add(PromptCol)
                .GridColumnStyles.Add(PromptNameCol)
            End With
            Me.TableStyles.Clear()
            Me.TableStyles.Add(tsCustomDescCol)
        Else
            Me.TableStyles(0).GridColumnStyles(0).Width = varcolwidth
            Me.TableStyles(0).GridColumnStyles(1).Width = varcolwidth
        End If

    End Sub

    Public Sub ShowPopupTextBox(ByVal CellBounds As System.Drawing.Rectangle)
        ShowPopupTextBox(CellBounds, Nothing)
    End Sub

    ''' <summary>
    ''' Covers the target cell with TextBox1. With IniStr Nothing it shows the stored value of
    ''' column 1. Otherwise it shows IniStr with the caret after it, so a typed first key keeps
    ''' going. The bold font is made again only when face, style or size differ.
    ''' </summary>
    Public Sub ShowPopupTextBox(ByVal CellBounds As System.Drawing.Rectangle, _
        ByVal IniStr As String)

        TextBox1.Bounds = New Rectangle(CellBounds.X, CellBounds.Y, _
                        CellBounds.Width, CellBounds.Height)
        If IniStr Is Nothing Then
            TextBox1.Text = Me.Item(dtInputRowNumber, 1).ToString 'display old value
        Else
            TextBox1.Text = IniStr
        End If

        If Not Me.TextBox1.Font.Name = Me.Font.Name OrElse _
        Not Me.TextBox1.Font.Style = FontStyle.Bold OrElse _
        Not Me.TextBox1.Font.Size = Me.Font.Size Then

            Me.TextBox1.Font = New Font(Me.Font.Name, Me.Font.Size, FontStyle.Bold)
        End If

        If Not TextBox1.Visible Then TextBox1.Visible = True
        ' The grid gets focus first so the textbox, a child of the grid, can then take it.
        If Not Me.TextBox1.Focused Then
            If Me.Visible Then Me.Focus()
            Me.TextBox1.Focus()
        End If
        If Not IniStr Is Nothing Then TextBox1.SelectionStart = IniStr.Length

    End Sub

    ''' <summary>
    ''' Clears the selection highlight on both the last-left input row and the current row. The
    ''' first index is range-checked against RowCount because it may be left over from before a
    ''' reload.
    ''' </summary>
    Public Overloads Sub UnselectRows()
        'An asset input line or a selection of an asset input line may be high-
        'lighted. Ensure that this input line is NOT highlighted.
        Dim TargetHighlightRow As Integer = dtInputRowNumber
        If TargetHighlightRow > -1 AndAlso _
        TargetHighlightRow < Me.RowCount AndAlso _
        Me.IsSelected(TargetHighlightRow) Then
            Me.UnSelect(TargetHighlightRow)
        End If

        'Remove CurrentRow highlight but retain focus on the row.
        TargetHighlightRow = Me.CurrentRowIndex
        If TargetHighlightRow > -1 AndAlso _
        Me.IsSelected(TargetHighlightRow) Then
            Me.UnSelect(TargetHighlightRow)
        End If
    End Sub 'UnselectRows

    ''' <summary>
    ''' FldList must be lower-case names wrapped in commas, such as ",cond,status,". The first
    ''' dtInput row in grid order whose field matches is returned. For example, with rows asset_no,
    ''' status and cond, that list returns 1. Nothing, empty or no match returns -1.
    ''' </summary>
    Public Function FindTopRowGivenFields(ByVal TagOrTake As GlobalVars.TagOrTakeType, _
        ByVal FldList As String) As Integer
        'Find the first row which has one of a set of dtInput fields, given by the 
        'FldList argument, from a the caller context.

        If FldList Is Nothing Then Return -1
        If FldList.Length = 0 Then Return -1
        Dim i As Integer
        If Not Me.dtInput Is Nothing Then
            Dim t As String

            For i = 0 To dtInput.Rows.Count - 1
                t = "," & LCase(dtInput.Rows(i)("field").ToString) & ","
                If FldList.IndexOf(t) > -1 Then
                    Return i
                End If
            Next
        End If
        Return -1

    End Function 'FindTopRowGivenFields

    ''' <summary>
    ''' Case-insensitive, and the first match wins. Returns the raw value object, which may be
    ''' DBNull, or Nothing when no row has the field.
    ''' </summary>
    Public Function ValueOf(ByVal FldName As String) As Object
        Dim rowtolook As DataRow
        Dim Rtn As Object = Nothing
        For Each rowtolook In dtInput.Rows
            Try
                If LCase(rowtolook("field").ToString) = FldName.ToLower Then
                    Rtn = rowtolook("value")
                    Exit For
                End If
            Catch ex As Exception
                Rtn = Nothing
            End Try
        Next
        ValueOf = Rtn
    End Function

    ''' <summary>
    ''' Case-insensitive match against dtInput's field column. An error while reading a row ends the
    ''' search with False.
    ''' </summary>
    Public Function ContainsField(ByVal FldName As String) As Boolean
        Dim Result As Boolean = False
        FldName = FldName.ToLower
        For Each rowtolook As DataRow In dtInput.Rows
            Try
                If LCase(rowtolook("field").ToString) = FldName Then
                    Result = True
                    Exit For
                End If
            Catch ex As Exception
                Result = False
                Exit For
            End Try
        Next
        Return Result
    End Function

    Private Sub bsInputGridClass_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim DescWd, NameWd As Integer
        DescWd = 5
        NameWd = 5

    End Sub

    ''' <summary>
    ''' Picks the popup by field: the plain textbox when the lookup is disabled, then a yes/no
    ''' question for "L" fields and the four flag fields, then the calendar for dates, then a
    ''' digits-only textbox for numbers. This grid sets LockEditsToColumn to 1 in its constructor,
    ''' so the target is always the value column of dtInputRowNumber.
    ''' </summary>
    Private Function ShowBasePopup(ByVal InsertedString As String, ByVal DisableLookup As Boolean) _
         As MsgBoxResult
        'Displays popup textbox or calendar for current cell - used when a lookup list
        'exists but can't find corresponding user view or when a lookup list doesn't exist, 
        'or to display a textbox instead of a popup.
        Dim ScreenCellBounds As System.Drawing.Rectangle
        Dim CurrentRow As DataRow
        Dim DataType, TargetField, TargetCaption As String
        ShowBasePopup = MsgBoxResult.Ok

        If Me.LockEditsToColumn >= 0 Then
            ' You are asking to show a popup on an open row
            ScreenCellBounds = CalcTextBoxBounds(GetCellBounds(dtInputRowNumber, _
                                LockEditsToColumn))
            CurrentRow = grdDataRow(dtInputRowNumber)
            DataType = UCase(CurrentRow("type").ToString)
            TargetField = LCase(CurrentRow("field").ToString)
            TargetCaption = CurrentRow("caption").ToString
        Else
            ScreenCellBounds = CalcTextBoxBounds(GetCellBounds(MostRecentCell.RowNumber, _
                                    MostRecentCell.ColumnNumber))
            TargetField = GridColumnInfo(MostRecentCell.ColumnNumber, GridColumnXInfo.MappingName).ToLower
            DataType = TableColumnInfo(TargetField, TableColumnXInfo.fldType).ToUpper
            TargetCaption = GridColumnInfo(MostRecentCell.ColumnNumber, GridColumnXInfo.HeaderText)
        End If

        If DisableLookup Then
            ShowPopupTextBox(ScreenCellBounds, InsertedString)
            Exit Function
        End If

        'Type, translated to radio options Yes, No, Cancel (overrides text box)
        If DataType = "L" OrElse _
        TargetField = "tr_access" OrElse _
        TargetField = "hold" OrElse _
        TargetField = "tr_repas" OrElse _
        TargetField = "printed" Then
            ' Yes and No are stored as the text "true" and "false". Cancel and the other results
            ' leave the value unchanged.
            ShowBasePopup = GetYN(TargetCaption & "?", InsertedString)
            Select Case ShowBasePopup
                Case MsgBoxResult.Yes
                    Me.SaveToCell(CurrentCell, "true", Direction.None)
                Case MsgBoxResult.No
                    Me.SaveToCell(CurrentCell, "false", Direction.None)
                Case MsgBoxResult.Cancel, MsgBoxResult.Abort, MsgBoxResult.Retry, MsgBoxResult.Ignore
            End Select

            Exit Function
        End If

        'Type DatePicker (overrides textbox)
        If DataType = "D" Then
            'If date is string NOW, show today.
            Dim CurrentValue As String
            ' An empty value or one starting with NOW opens the calendar on NowX of today. Other
            ' text goes through CDate, and text it cannot parse lands in the catch.
            CurrentValue = UCase(LTrim(RTrim(Me.Item(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber).ToString)))
            Try
                If Me.InpPanel.Enabled Then Me.InpPanel.Enabled = False
                If CurrentValue.StartsWith("NOW") Or Len(CurrentValue) = 0 Then
                    'Then set the current date.
                    If DatePopup IsNot Nothing Then
                        DatePopup.Value = Main.NowX(CurrentValue, _
                            Date.Today)
                    End If
                Else
                    If DatePopup IsNot Nothing Then _
                    DatePopup.Value = CDate(CurrentValue)
                End If

                If DatePopup IsNot Nothing Then DatePopup.ShowCalendar(Me.ThisForm, (ScreenCellBounds))
            Catch ex As Exception
                ' If the calendar cannot open, the textbox takes its place, keeping only the
                ' digits of any typed start. For example, "A1" becomes "1".
                If Not DatePopup Is Nothing AndAlso DatePopup.Visible Then _
                        DatePopup.Visible = False
                Dim t, u As String
                t = ""
                If Not InsertedString Is Nothing Then
                    Dim i As Integer
                    For i = 0 To InsertedString.Length - 1
                        u = InsertedString.Substring(i, 1)
                        If u >= "0" And u <= "9" Then
                            t &= u
                        End If
                    Next
                End If

                Call ShowPopupTextBox(ScreenCellBounds, t)
            End Try
            Exit Function
        End If

        If DataType = "N" OrElse DataType = "I" Then

            ' Only digits and "." are kept from the typed start, so "A1.5b" opens the editor as
            ' "1.5".
            If Not InsertedString Is Nothing Then
                Dim t, u As String

                t = ""
                Dim i As Integer
                For i = 0 To InsertedString.Length - 1
                    u = InsertedString.Substring(i, 1)
                    If u >= "0" And u <= "9" Then
                        t &= u
                    ElseIf u = "." Then
                        t &= u
                    End If
                Next

                InsertedString = t
            End If

            ShowPopupTextBox(ScreenCellBounds, InsertedString)
            Exit Function
        End If

        ShowPopupTextBox(ScreenCellBounds, InsertedString)
    End Function

    Private Sub ShowFieldPopup()
        ShowFieldPopup(Nothing)
    End Sub

    Private Sub ShowFieldPopup(ByVal InsertedString As String)
        ShowFieldPopup(InsertedString, False)
    End Sub

    ''' <summary>
    ''' Closes any open editor, lookup or calendar first. It looks up the field's type, caption and
    ''' lookup index, finds any bsLookupsFile entry whose PopupName matches the field, and then
    ''' picks between built-in lookup views, V2 custom lists, indexed lookup tables or a plain
    ''' textbox.
    ''' </summary>
    Private Sub ShowFieldPopup(ByVal InsertedString As String, ByVal DisableLookup As Boolean)

        'Displays the currently referenced cell data value (calendar if datatype = 'D')
        'or the corresponding lookup list popup if field name matches a lookup list tabl-
        'e's name.
        Dim i As Integer
        Dim tBsLookupRow As LookupListItem = Nothing

        Dim ScreenCellBounds As System.Drawing.Rectangle
        Dim CurrentRow As DataRow
        Dim LookupMenu As System.Windows.Forms.MenuItem
        LookupMenu = Nothing

        PowerManagement.PowerPolicyNotify(3, True)
        If Me.grdLookup.Visible Then Me.grdLookup.Visible = False


        If Me.TextBox1.Visible Then Me.TextBox1.Visible = False
        If Not Me.DatePopup Is Nothing AndAlso Me.DatePopup.Visible = True Then
            Me.DatePopup.Close()
        End If

        PleaseShowPopup = False
        Dim DataType, TargetField, DisplayText As String

        If Me.LockEditsToColumn >= 0 Then
            ' You are asking to show a popup on an open row
            MostRecentCell = New DataGridCell(dtInputRowNumber, LockEditsToColumn)
            ScreenCellBounds = _
                CalcTextBoxBounds(GetCellBounds(dtInputRowNumber, LockEditsToColumn))
            CurrentRow = grdDataRow(dtInputRowNumber)
            DataType = UCase(CurrentRow("type").ToString)
            TargetField = LCase(CurrentRow("field").ToString)
            DisplayText = CurrentRow("caption").ToString
            i = CInt(CurrentRow("lookup").ToString)
        Else
            ScreenCellBounds = CalcTextBoxBounds(GetCellBounds(MostRecentCell.RowNumber, _
                                    MostRecentCell.ColumnNumber))
            TargetField = GridColumnInfo(MostRecentCell.ColumnNumber, GridColumnXInfo.MappingName).ToLower
            DataType = TableColumnInfo(TargetField, TableColumnXInfo.fldType).ToUpper
            DisplayText = GridColumnInfo(MostRecentCell.ColumnNumber, GridColumnXInfo.HeaderText)
            i = CInt(TableColumnInfo(TargetField, TableColumnXInfo.fldLookup))
        End If

        For Each bsLookupRow As LookupListItem In Main.gv.bsLookupsFile
            If TargetField = bsLookupRow.PopupName.ToLower Then
                tBsLookupRow = bsLookupRow
                Exit For
            End If
        Next

        ' The built-in views are used when custom popups are off, or when they are on but not V2
        ' and the field has no lookup index. For example, custom type None with index 3 takes this
        ' branch, while a non-V2 custom type with index 3 goes to LuUserViewArr(3).
        If Not Main.gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 And _
                Not (Main.gv.UseCustomPopups <> GlobalVars.CustomPopupType.None AndAlso i <> -1) Then

            Dim TargetFieldToIntPopup As String
            Dim tUserView As DataView = Nothing
            Dim tDescrView As DataView
            tDescrView = Nothing
            ' The lookup searches the description view by this column. Some fields are mapped to
            ' their code column, such as cond to cn_code and status to st_code.
            TargetFieldToIntPopup = TargetField
            If Not DisableLookup Then
                Select Case DataType
                    Case "L"
                        'This can't happen because views bs_led..., bs_stslf
                    Case "D"
                        'display calendar control and bail out
                        tUserView = Nothing
                        tDescrView = Nothing
                    Case "N"
                        tDescrView = Nothing
                    Case "I"
                        tUserView = Nothing
                        tDescrView = Nothing
                    Case Else
                        If TargetField = "tr_access" OrElse _
                        TargetField = "hold" OrElse _
                        TargetField = "tr_repas" OrElse _
                        TargetField = "printed" Then

                        ElseIf TargetField = "cond" Then
                            tUserView = Main.gv.bsCondUserView
                            tDescrView = Main.gv.bsCondView
                            TargetFieldToIntPopup = "cn_code"
                        ElseIf TargetField = "ow_org" Then
                            tUserView = Main.gv.bsOrgUserView
                            tDescrView = Main.gv.bsOrgView
                        ElseIf TargetField = "status" Then
                            tUserView = Main.gv.bsStatUserView
                            tDescrView = Main.gv.bsStatView
                            TargetFieldToIntPopup = "st_code"
                        ElseIf TargetField = "rm_tag" OrElse _
                        TargetField = "l_rm_tag" OrElse _
                        TargetField = "o_rm_tag" Then
                            tUserView = Main.gv.bsLocUserView
                            tDescrView = Main.gv.bsLocView
                            TargetFieldToIntPopup = "rm_tag"
                        ElseIf TargetField = "ow_name" Then
                            tUserView = Main.gv.bsOwnerUserView
                            tDescrView = Main.gv.bsOwnerView
                        ElseIf TargetField = "ca_no" Then
                            tUserView = Main.gv.bsCatalogUserView
                            tDescrView = Main.gv.bsCatalogView
                        Else
                            tUserView = Nothing
                            tDescrView = Nothing
                        End If
                End Select

            End If
            'If we want lookup, show a popup as a grid in a data table.
            If DisableLookup Then
                ShowPopupTextBox(ScreenCellBounds, InsertedString)
            Else

                ' Falls back to ShowBasePopup when either view is missing, the user view is empty,
                ' or the description view lacks the code column.
                If tUserView Is Nothing OrElse tDescrView Is Nothing OrElse _
                (tUserView.Count = 0 OrElse Not tDescrView.Table.Columns.Contains(TargetFieldToIntPopup)) Then
                    ShowBasePopup(InsertedString, False)
                Else
                    grdLookup.ShowPopupDialog(Me, MostRecentCell, LookupMenu, tUserView, TargetFieldToIntPopup, _
                                                InsertedString, _
                                                tDescrView, Nothing)
                End If
            End If
        Else
            If DisableLookup Then
                ShowPopupTextBox(ScreenCellBounds, InsertedString)
            ElseIf Main.gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then

                If Not tBsLookupRow Is Nothing Then
                    ' A V2 list is built from the matched bsLookupsFile entry. An empty list shows
                    ' a message and then the plain textbox.
                    grdLookup.v2BindingList = New vBindingList(tBsLookupRow)
                    If grdLookup.v2BindingList.Count <= 0 Then
                        Cursor.Current = Nothing
                        Main.bsMsgBox(ThisForm, 260, "There is no data in the lookup list.")
                        ShowPopupTextBox(ScreenCellBounds, InsertedString)
                        Exit Sub
                    End If
                    grdLookup.ShowPopupDialog(Me, MostRecentCell, LookupMenu, Nothing, TargetField, _
                                                    InsertedString, _
                                                    Nothing, tBsLookupRow)
                Else
                    ShowBasePopup(InsertedString, False)
                End If
                '... this traps rowobjs empty, imports failed, yada yada.
            ElseIf Main.gv.LuUserViewArr(i) Is Nothing Then
                ShowPopupTextBox(ScreenCellBounds, InsertedString)
            ElseIf Main.gv.LuUserViewArr(i).Count = 0 Or DisableLookup Then
                'Testing for ShowLookup = False returns before the array is queried.
                ShowPopupTextBox(ScreenCellBounds, InsertedString)
            Else

                ' Indexed lookups use the first column of LuTableArr(i) as the value column, with
                ' LuUserViewArr(i) as the list and LuViewArr(i) for descriptions.
                grdLookup.ShowPopupDialog(Me, MostRecentCell, LookupMenu, Main.gv.LuUserViewArr(i), _
                                        Main.gv.LuTableArr(i).Columns.Item(0).ColumnName, _
                                        InsertedString, _
                                        Main.gv.LuViewArr(i), Nothing)

            End If
        End If
        debug1()
    End Sub


    ''' <summary>
    ''' Raised when Escape is pressed in the grid.
    ''' </summary>
    Public Event OnCancel(ByVal sender As Object)
    Public Event OnPopup(ByVal sender As Object, ByVal e As grdOnPopupEventArgs)
    ''' <summary>
    ''' Raised at the end of every LoadPromptsToInputTable, after the grid is rebound and the cursor
    ''' placed.
    ''' </summary>
    Public Event OnPromptsReloaded(ByVal sender As Object)
    ''' <summary>
    ''' Raised by SetTableRow before a save. Handlers set FirstBadPromptRow to stop the save and
    ''' move the cursor to that row.
    ''' </summary>
    Public Event OnValidation(ByVal sender As Object, ByVal e As grdOnValidateEventArgs)

#End Region 'Methods

End Class
End Namespace
