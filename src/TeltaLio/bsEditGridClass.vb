Imports System.Data.Common
Imports Microsoft.WindowsCE.Forms
Imports System.Text.RegularExpressions

Namespace TeltaLio
Partial Public Class bsEditGridClass
    Inherits bsBaseDataGridClass
    ''' <summary>
    ''' Calendar editor for date-typed cells, added to the grid's own Controls in the constructor;
    ''' CloseUp and KeyDown write its value back to MostRecentCell.
    ''' </summary>
    Private WithEvents DatePopup As DraraDor.Popups.DayPickerPopup
    Friend WithEvents InpPanel As InputPanel
    ''' <summary>
    ''' Cleared at the end of every KeyDown, whatever key was pressed.
    ''' </summary>
    Public OnNewRow As Boolean = False
    Public AlwaysSilentSave As Boolean = False
    Public NeverAutoAdvance As Boolean = False
    ''' <summary>
    ''' Set by LoadPromptsToInputTable to the prompt whose fldflags has bit value 2 set; RotationRow
    ''' holds that prompt's position. Both are reset to Nothing and -1 on every prompt reload.
    ''' </summary>
    Private RotationField As String
    Private RotationRow As Integer = -1
#Region " User Definable properties.  NB: user needs to set these value after instantiating a new DraraDorGrid Class "
    ''' <summary>
    ''' A value of -1 (or below) makes LoadPromptsToInputTable build defaults for a new entry
    ''' instead of reading values from an existing dvData row.
    ''' </summary>
    Public dvDataRowNumber As Integer = -1
#End Region
#Region " Internal Definitions "
    ''' <summary>
    ''' Always set back to False when ShowFieldPopup opens an editor.
    ''' </summary>
    Private PleaseShowPopup As Boolean = False
    Private dsInput As DataSet
    ''' <summary>
    ''' One row per prompt, built by LoadPromptsToInputTable with the columns defined in
    ''' BuildInputTable; it carries each field's type, default, regex and lookup index for the
    ''' editors.
    ''' </summary>
    Public dtInput As DataTable
    Public dvData As DataView
    Public dtPrompts As DataTable
    Private dtInputTableName As String = "input"
    Private grdLookupRestoreInpPanelOnExit As Boolean = False
    Private CsvFilename As String
    Public lbWoas As bslabel
    Public grdLookup As bsLookupGridClass
    ''' <summary>
    ''' Set from an existing row's rm_as_gs when its tr_repas is "Y"; UpdateCalculatedValues copies
    ''' it into saved rows, and SaveToDataTable clears it after every save.
    ''' </summary>
    Public AssetNoToReplace As String
    Private TicksForPopup As Integer = 700
#End Region

    Event OnCancel(ByVal sender As Object)
    Event OnPopup(ByVal sender As Object, ByVal e As grdOnPopupEventArgs)
    Event OnPromptsReloaded(ByVal sender As Object)
    Event OnValidation(ByVal sender As Object, ByVal e As grdOnValidateEventArgs)

    ''' <summary>
    ''' dsInput must exist before BuildInputTable runs, because that method adds the input table to
    ''' it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.GridStyle = GridType.EditGrid
        Me.RowHeadersVisible = False
        Me.ColumnHeadersVisible = True
        dsInput = New DataSet()
        BuildInputTable()
        Me.InpPanel = New InputPanel
        Me.ColumnDisplayStyle = ColumnDisplayStyle.Natural
        Me.DatePopup = New DraraDor.Popups.DayPickerPopup
        Me.Controls.Add(Me.DatePopup)
    End Sub

    ''' <summary>
    ''' Saves only when a single day was picked, and writes it as the short date string. The popup
    ''' is then hidden, and focus returns to the grid only while the grid is visible.
    ''' </summary>
    Private Sub DatePopup_CloseUp(ByVal sender As Object, ByVal fe As DraraDor.Popups.CloseUpEventArgs) Handles DatePopup.CloseUp
        If fe.SingleDaySelected Then
            SaveToCell(New DataGridCell(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber), DatePopup.Value.ToShortDateString)
        End If
        Me.DatePopup.Hide()
        If Me.Visible Then
            Me.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Enter writes the picked date and moves down, but only when its short date text differs from
    ''' the cell's current text, so confirming an unchanged date saves nothing. Enter is marked
    ''' handled either way.
    ''' </summary>
    Private Sub DatePopup_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles DatePopup.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                Dim tt As Date = Me.DatePopup.Value
                If tt.ToShortDateString <> Me.Item(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber).ToString Then
                    Me.SaveToCell(New DataGridCell(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber), DatePopup.Value.ToShortDateString, Direction.Down)
                End If
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' The grid is detached from its DataSource before the popup and input table go away, so no
    ''' binding refers to a disposed table.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Me.DataSource Is Nothing) Then
                Me.DataSource = Nothing
            End If
            If Not (Me.DatePopup Is Nothing) Then
                Me.DatePopup.Dispose()
                Me.DatePopup = Nothing
            End If
            Me.dtInput = Nothing
            Me.dsInput.Tables.Clear()
            Me.dsInput.Dispose()
            Me.grdLookup = Nothing
            Me.lbWoas = Nothing
            Me.dvData = Nothing
            Me.dtInput = Nothing
            Me.InpPanel.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Reacts only to plain cell hits, or to clicks with no hit info; other hit types fall through
    ''' unhandled.
    ''' </summary>
    Private Sub bsEditGridClass_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        'Do Not handle newRow click, but allow movement to new prior line
        If Me.LastCellHit.HitInfo Is Nothing OrElse Me.LastCellHit.HitInfo.Type = DataGrid.HitTestType.Cell Then
            ' MoveToCell's answer decides the action: Yes opens the field's editor unless the cell
            ' is read-only, No does nothing, and Cancel closes the owning form with a Cancel
            ' result.
            Select Case Me.MoveToCell(Me.CurrentCell)
                Case MsgBoxResult.Yes
                    If Me.IsReadonlyCell(Me.CurrentCell) Then
                    Else : ShowFieldPopup()
                    End If
                Case MsgBoxResult.No
                Case MsgBoxResult.Cancel
                    Me.ThisForm.DialogResult = DialogResult.Cancel
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Every move of the current cell (the arrow keys, Enter in the edit box, a row set in code)
    ''' goes through MoveToCell, as in the input grid, so an open editor is saved into the cell it
    ''' was opened over and MostRecentCell follows the current cell.
    ''' </summary>
    Private Sub bsEditGridClass_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CurrentCellChanged
        Me.MoveToCell(Me.CurrentCell)
    End Sub

    ''' <summary>
    ''' A letter or digit key starts editing with that character as the initial text (for example,
    ''' Keys.A, code 65, gives "A"), provided no text box is already open and the column is
    ''' editable.
    ''' </summary>
    Public Sub bsEditGridClass_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.A To Keys.Z, Keys.NumPad0 To Keys.NumPad9, Keys.D0 To Keys.D9 '  65 - 90, 96-105, 48-57
                If Not Me.TextBox1.Visible Then
                    Dim ActionMe As Boolean = True
                    ' A -1 entry in ReadOnlyColumns marks every column read-only, so typing never
                    ' opens an editor.
                    If ReadOnlyColumns.Contains(-1) Then ActionMe = False
                    If ReadOnlyColumns.Contains(Me.CurrentCell.ColumnNumber) Then ActionMe = False
                    If ActionMe Then

                        Select Case Me.MoveToCell(Me.CurrentCell)
                            Case MsgBoxResult.Yes
                                If e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9 Then
                                    ShowFieldPopup(Chr(CInt(e.KeyCode) - CInt(Keys.NumPad0) + CInt(Keys.D0)))
                                Else
                                    ShowFieldPopup(Chr(e.KeyCode))
                                End If
                            Case MsgBoxResult.No
                            Case MsgBoxResult.Cancel
                                Me.ThisForm.DialogResult = DialogResult.Cancel
                        End Select
                        e.Handled = True

                    End If
                End If
            ' F5 and Backspace open the editor with the cell's current value instead of a typed
            ' character, under the same read-only checks.
            Case Keys.F5, Keys.Back
                Dim ActionMe As Boolean = True
                If ReadOnlyColumns.Contains(-1) Then ActionMe = False
                If ReadOnlyColumns.Contains(Me.CurrentCell.ColumnNumber) Then ActionMe = False
                If ActionMe Then
                    ShowFieldPopup()
                End If
            Case Keys.Enter
                ' Enter is swallowed here; the KeyUp handler acts on it, so one press opens only
                ' one editor.
                e.Handled = True
            Case Keys.Escape
                RaiseEvent OnCancel(Me)
        End Select
        Me.OnNewRow = False
    End Sub

    ''' <summary>
    ''' On Enter, an editor opens only when a cell press time has been recorded. If
    ''' EnoughTimeForPopup is true the full editor is chosen; otherwise ShowFieldPopup runs with
    ''' lookups disabled, which opens the type-based editor instead of a lookup list.
    ''' </summary>
    Private Sub bsEditGridClass_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Keys.Enter
                Select Case Me.MoveToCell(Me.CurrentCell)
                    Case MsgBoxResult.Yes
                        If Me.LastCellHit.DnTime <> Nothing Then
                            If Me.LastCellHit.EnoughTimeForPopup Then
                                ShowFieldPopup()
                            Else : ShowFieldPopup(Nothing, True)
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
    ''' Horizontal and vertical scrolling move the cell, so an open calendar is shown again at the
    ''' cell's new bounds.
    ''' </summary>
    Private Sub bsEditGridClass_OnHsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnHsbValueChange
        If Not (Me.DatePopup Is Nothing) AndAlso Me.DatePopup.Visible Then
            Me.DatePopup.ShowCalendar(ThisForm, CalcTextBoxBounds(Me.GetCellBounds(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber)))
        End If
    End Sub

    Private Sub bsEditGridClass_OnVsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnVsbValueChange
        If Not (Me.DatePopup Is Nothing) AndAlso Me.DatePopup.Visible Then
            Me.DatePopup.ShowCalendar(ThisForm, CalcTextBoxBounds(Me.GetCellBounds(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber)))
        End If
    End Sub

#Region " Setup Programatically Added Calculated and Housekeeping Columns "
    ''' <summary>
    ''' Tag, Take and Service operations all add the same housekeeping columns; any other operation
    ''' type adds none.
    ''' </summary>
    Public Sub AddSrcHousekeepingCols()
        'The point of this function is to add columns we need to do the inventory work.  BECAUSE WE ONLY FIND THIS OUT AT RUN TIME, we can't simply add these
        'columns to our schema and prompts like we can on the mobile tool.  Thus we add these columns here on a just in time basis.
        Select Case Me.DefaultTagTAkeValue
            Case GlobalVars.TagOrTakeType.Take, GlobalVars.TagOrTakeType.Tag

                AddTagTakeHousekeepingCols()

            Case GlobalVars.TagOrTakeType.Service
                Me.AddTagTakeHousekeepingCols()
        End Select
    End Sub
    ''' <summary>
    ''' Each call passes a column name, a type name, a default value and a number. The "NOW"
    ''' defaults are the text that UpdateCalculatedValues and LoadPromptsToInputTable turn into real
    ''' dates and times.
    ''' </summary>
    Public Sub AddTagTakeHousekeepingCols()
        Me.SetDataFieldProps("tr_qty", "System.String", "1", 9)
        Me.SetDataFieldProps("tr_tagtak", "System.String", Main.TagOrTakeText(Me.DefaultTagTAkeValue).ToUpper, 7)
        Me.SetDataFieldProps("inv_by", "System.String", "", gv.InitialsWidth)
        Me.SetDataFieldProps("inv_date", "System.String", "NOW", 10)
        Me.SetDataFieldProps("signatures", "System.String", "", -1)
        Me.SetDataFieldProps("inv_time", "System.String", "NOW", 6)
        Me.SetDataFieldProps("invtime", "System.String", "", -1)
        Me.SetDataFieldProps("wm_dcmplt", "System.String", "NOW", 10)
        Me.SetDataFieldProps("wm_tcmplt", "System.String", "NOW", 6)

        Me.SetDataFieldProps("tr_access", "System.String", "Y", 1)
        Me.SetDataFieldProps("rdrid", "System.String", "", 36) 'this isn't needed as long as the trigger writes it.
        ' The replacement columns are added only when the data has asset_no, and rm_as_gs is given
        ' that column's MaxLength so a replaced asset number fits.
        If dvData.Table.Columns.Contains("asset_no") Then
            Me.SetDataFieldProps("rm_as_gs", "System.String", "", dvData.Table.Columns("asset_no").MaxLength)
            Me.SetDataFieldProps("tr_repas", "System.String", "N", 1)
        End If
        Me.SetDataFieldProps("tr_mvact", "System.String", "C", 1)
    End Sub

    ''' <summary>
    ''' Defines one column per prompt attribute that the editors read. "unsortedfldorder" keeps the
    ''' prompt's position in dtPrompts, "lookup" keeps its index into gv.LuTableArr or -1, and
    ''' "rdonly" is the parsed read-only flag.
    ''' </summary>
    Public Sub BuildInputTable()
        If Not Me.dsInput.Tables.Contains(dtInputTableName) Then
            Me.dsInput.Tables.Add(dtInputTableName)
            dtInput = dsInput.Tables(dtInputTableName)
        End If
        With dtInput.Columns
            .Add("caption", System.Type.GetType("System.String"))
            .Add("value", System.Type.GetType("System.String"))
            .Add("type", System.Type.GetType("System.String"))
            .Add("size", System.Type.GetType("System.String"))
            .Add("field", System.Type.GetType("System.String"))
            .Add("entry", System.Type.GetType("System.Int32"))
            .Add("fldorder", System.Type.GetType("System.Int32"))
            .Add("unsortedfldorder", System.Type.GetType("System.Int32"))
            .Add("lookup", System.Type.GetType("System.Int32"))
            .Add("rxpattern", System.Type.GetType("System.String"))
            .Add("rxreplace", System.Type.GetType("System.String"))
            .Add("defaultval", System.Type.GetType("System.String"))
            .Add("rdonly", System.Type.GetType("System.Boolean"))
            .Add("signature", System.Type.GetType("System.String"))
            .Add("sigflag", System.Type.GetType("System.String"))
            .Add("sigmk", System.Type.GetType("System.String"))

            'Comments:
            'RXPattern is the full regular expression pattern appropriate for the field.
            'Rxreplace is the replacement string if the pattern is matched. It takes RegEx groups as variables.
            '  Example: RXPattern = "XOR(C1|MAR)??-*(\d\d\d\d)" = matches XOR(C1?MAR-, ablt times a 4 digit number.
            '           RXReplace = "$1-$2" = XOR(C1|MAR}- 1234 yields XOR-1234 where the phrase XOR(C1?MAR- was group 1, and 4 digits was group 2

        End With
    End Sub

#End Region

#Region " Populate Edit Grid "

    ''' <summary>
    ''' Reloads the prompts for the current record. ForceEmptyValues makes every field take its
    ''' default, and ForcedValuesAreBlanks makes those defaults empty.
    ''' </summary>
    Public Sub ClearInput(ByVal ForceEmptyValues As Boolean, ByVal ForcedValuesAreBlanks As Boolean)
        LoadPromptsToInputTable(dvDataRowNumber, ForceEmptyValues, ForcedValuesAreBlanks)
    End Sub

    ''' <summary>
    ''' Closes whichever editors are open. The calendar is closed without saving. Text-box text is
    ''' saved only when DoSaveToCell is set and the text differs from the cell. The lookup grid
    ''' saves the first column of its current row.
    ''' </summary>
    Public Overrides Sub CloseAllPopups(ByVal DoSaveToCell As Boolean, ByVal Direction As Direction)
        Dim TellParentIAmDone As Boolean = False
        If Not (Me.DatePopup Is Nothing) AndAlso Me.DatePopup.Visible Then
            Me.DatePopup.Close()
        End If
        ' The row check keeps the comparison from reading past the grid's last row.
        If Me.TextBox1.Visible And MostRecentCell.RowNumber < Me.RowCount Then
            'problem here is that we always save to cell.  can never come from a <tab they must commute with cancel.
            If Me.Item(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber).ToString <> Me.TextBox1.Text Then
                If DoSaveToCell Then
                    SaveToCell(Me.TextBox1.Text, Direction)
                End If
            End If
            Me.TextBox1.Visible = False
        End If
        If Not (Me.grdLookup Is Nothing) AndAlso Me.grdLookup.Visible Then
            If Me.grdLookup.RowCount > 0 AndAlso Me.grdLookup.CurrentRowIndex > -1 Then
                If DoSaveToCell Then 'please note that sometimes (like the cond bug, we want to cancell the date entry thingy.
                    SaveToCell(Me.grdLookup.Item(Me.grdLookup.CurrentRowIndex, 0).ToString, Direction) 'has to be done before cell click cause cell click clears fields
                End If
            End If
            Me.grdLookup.Visible = False
            TellParentIAmDone = True
        End If
        ' The grid is made visible again only after a lookup grid was closed.
        If TellParentIAmDone And Not Me.Visible Then Me.Visible = True
    End Sub

    ''' <summary>
    ''' Looks up the lowercased name in the grid's current table and returns False when there is no
    ''' table.
    ''' </summary>
    Public Function ContainsField(ByVal FldName As String) As Boolean
        ContainsField = False
        Dim dt As DataTable = Me.grdCurrentDvt(False)
        If dt Is Nothing Then Return False
        ContainsField = dt.Columns.Contains(FldName.ToLower)
    End Function

    ''' <summary>
    ''' Saves and closes any open editor into the cell it was opened over, then makes TheCell both
    ''' the current cell and MostRecentCell, the cell the next editor opens over. Returns Yes when
    ''' TheCell lies inside the grid's rows and columns, and No, without moving, when it does not.
    ''' </summary>
    Public Function MoveToCell(ByVal TheCell As DataGridCell) As MsgBoxResult
        Me.CloseAllPopups(True)
        If TheCell.RowNumber > -1 AndAlso TheCell.RowNumber < Me.RowCount AndAlso TheCell.ColumnNumber > -1 AndAlso TheCell.ColumnNumber < Me.ColumnCount Then
            If Me.CurrentCell.RowNumber <> TheCell.RowNumber OrElse Me.CurrentCell.ColumnNumber <> TheCell.ColumnNumber Then
                Me.CurrentCell = New DataGridCell(TheCell.RowNumber, TheCell.ColumnNumber)
            End If
            Me.MostRecentCell = New DataGridCell(TheCell.RowNumber, TheCell.ColumnNumber)
            MoveToCell = MsgBoxResult.Yes
        Else
            MoveToCell = MsgBoxResult.No
        End If
        If (Not Me.Focused) AndAlso Me.Visible Then Me.Focus()
    End Function

    ''' <summary>
    ''' Saves to the cell without moving afterwards.
    ''' </summary>
    Public Overloads Function SaveToCell(ByVal TheCell As DataGridCell, ByVal NewValue As String) As Boolean
        Return SaveToCell(TheCell, NewValue, Direction.None)
    End Function

    ''' <summary>
    ''' Order matters here. dvData has to be set before AddSrcHousekeepingCols, which reads
    ''' dvData.Table. The housekeeping columns then exist before the prompts load, so the
    ''' hidden-column pass sees them.
    ''' </summary>
    Public Sub Init(ByVal dvIoData As DataView, ByVal dtPrompts As DataTable, ByVal OpType As GlobalVars.TagOrTakeType, ByVal btnHeader As bslabel, ByVal tgrdLookup As bsLookupGridClass, ByVal tCsvFilename As String)
        Me.dvData = dvIoData
        Me.dtPrompts = dtPrompts
        Me.DefaultTagTAkeValue = OpType
        Me.lbWoas = btnHeader
        If Not (Me.lbWoas Is Nothing) Then Me.lbWoas.BackColor = Color.White
        Main.MakeButtonMultiLine(Me.lbWoas)
        Me.grdLookup = tgrdLookup
        Me.CsvFilename = tCsvFilename
        Me.AddSrcHousekeepingCols()
        Me.LoadPromptsToInputTable(dvDataRowNumber, False, False)
        Me.SetGridFont(gv.Preferences.FontHeight)
    End Sub

    ''' <summary>
    ''' Rebuilds dtInput from dtPrompts for one dvData row, then rebinds the grid. Columns without a
    ''' prompt are hidden, and the header label is refreshed.
    ''' </summary>
    Public Sub LoadPromptsToInputTable(ByVal dvDataRowNumber As Integer, ByVal ForceEmptyValues As Boolean, ByVal ForcedValuesAreBlanks As Boolean)
        Dim dtIn As DataRow
        Dim luTableName As String
        If Not (dtInput Is Nothing) Then
            ' Old prompts are removed and committed first, so the reload starts from an empty
            ' table with no pending row changes.
            dtInput.Rows.Clear()
            dtInput.AcceptChanges()
        End If
        Me.AssetNoToReplace = Nothing
        Me.dvDataRowNumber = dvDataRowNumber
        Me.RotationField = Nothing
        Me.RotationRow = -1
        ' The grid is unbound while the prompts and hidden-column list change, and it is bound
        ' again to dvData at the end.
        Me.DataSource = Nothing

        If Not (dtInput Is Nothing) AndAlso Not (dvData Is Nothing) Then
            dtInput.BeginLoadData()
            Dim i As Integer
            For i = 0 To dtPrompts.Rows.Count - 1
                Dim dtPrompt As DataRow = dtPrompts.Rows(i)

                Dim RxPattern As String
                Dim RXReplace As String
                Dim DefaultTerm As String
                Dim fldname As String = dtPrompt("fldname").ToString
                Dim fldflags As String = dtPrompt("fldflags").ToString
                Dim fldlength As String = dtPrompt("fldlength").ToString
                Dim fldtype As String = dtPrompt("fldtype").ToString
                Dim fldcaption As String = dtPrompt("fldcaption").ToString
                Dim flddefault As String = dtPrompt("flddefault").ToString
                Dim flddftsrc As String = dtPrompt("flddftsrc").ToString
                Dim fldfillreq As String = dtPrompt("fldfillreq").ToString
                Dim fldorder As String = dtPrompt("fldorder").ToString
                Dim fldregex As String = dtPrompt("fldregex").ToString
                Dim fldrdonly As String = dtPrompt("fldrdonly").ToString

                ' The signature columns are optional in dtPrompts; when absent, fldsigval is empty
                ' and both flags are "N".
                Dim fldsigval As String = ""
                Dim fldsigflag As String = "N"
                Dim fldsigmk As String = "N"
                If dtPrompts.Columns.Contains("fldsigval") Then fldsigval = dtPrompt("fldsigval").ToString
                If dtPrompts.Columns.Contains("fldsigflag") Then fldsigflag = dtPrompt("fldsigflag").ToString
                If dtPrompts.Columns.Contains("fldsigmk") Then fldsigmk = dtPrompt("fldsigmk").ToString

                ' fldregex holds a pattern and an optional replacement split at the first "-->".
                ' For example, "AB(\d+)-->X$1" gives the pattern "AB(\d+)" and the replacement
                ' "X$1". With no "-->", the whole text is the pattern and the replacement is
                ' empty.
                If fldregex.Length > 0 Then
                    Dim DemarcatingSubStr As String = "-->"
                    Dim OpPos As Integer = fldregex.IndexOf(DemarcatingSubStr)
                    If OpPos >= 0 Then
                        RxPattern = fldregex.Substring(0, OpPos)
                        RXReplace = fldregex.Substring(OpPos + DemarcatingSubStr.Length)
                    Else
                        RxPattern = fldregex
                        RXReplace = ""
                    End If
                Else
                    RxPattern = ""
                    RXReplace = ""
                End If

                ' For a new row or forced defaults, the value is blank if ForcedValuesAreBlanks is
                ' set. A "PRIOR" source copies the field from the last dvData row, falling back to
                ' flddefault when dvData is empty. Otherwise flddefault is used. An existing row
                ' always supplies its own stored value.
                If dvDataRowNumber < 0 Or ForceEmptyValues Then
                    If ForcedValuesAreBlanks = True Then
                        DefaultTerm = ""
                    ElseIf flddftsrc = "PRIOR" Then
                        If dvData.Count = 0 Then
                            DefaultTerm = flddefault
                        Else
                            DefaultTerm = dvData.Item(dvData.Count - 1).Row(fldname).ToString()
                        End If
                    Else
                        DefaultTerm = flddefault
                    End If
                Else
                    DefaultTerm = dvData.Item(dvDataRowNumber).Row(fldname).ToString()
                End If
                ' Every starting value is trimmed and uppercased, so later tests for "NOW" and
                ' "TODAY" see upper-case text.
                DefaultTerm = UCase(LTrim(RTrim(DefaultTerm)))
                ' A date field whose value starts with NOW or TODAY shows the resolved date as a
                ' short date string instead of the keyword.
                If fldtype = "D" And (DefaultTerm.StartsWith("NOW") Or DefaultTerm.StartsWith("TODAY")) Then
                    Dim tt As Date = Main.NowX(DefaultTerm, Nothing)
                    DefaultTerm = tt.ToShortDateString
                End If

                ' Bit value 2 in fldflags marks the rotation field. If several prompts set it, the
                ' last one wins.
                If (CInt(fldflags) And 2) > 0 Then
                    Me.RotationField = fldname
                    Me.RotationRow = i
                End If

                dtIn = dtInput.NewRow
                dtIn.Item("caption") = fldcaption
                dtIn.Item("value") = DefaultTerm
                dtIn.Item("type") = fldtype
                dtIn.Item("size") = fldlength
                dtIn.Item("field") = fldname
                dtIn.Item("entry") = CInt(fldfillreq)
                dtIn.Item("fldorder") = Int(fldorder)
                dtIn.Item("unsortedfldorder") = i
                dtIn.Item("lookup") = -1
                dtIn.Item("rxpattern") = RxPattern
                dtIn.Item("rxreplace") = RXReplace
                dtIn.Item("defaultval") = flddefault
                ' Read-only is true when the flag starts with y, 1 or t in any case. "Yes", "1"
                ' and "True" give True; "N" or an empty flag gives False.
                dtIn.Item("rdonly") = fldrdonly.ToLower.StartsWith("y") Or fldrdonly.ToLower.StartsWith("1") Or fldrdonly.ToLower.StartsWith("t")
                dtIn.Item("signature") = fldsigval
                dtIn.Item("sigflag") = fldsigflag
                dtIn.Item("sigmk") = fldsigmk

                ' A field's lookup index is the first gv.LuTableArr table whose name, minus its
                ' first two characters, equals the field name in any case. For example, a table
                ' "luCOND" matches field "cond". With no match, the index stays -1.
                If gv.LuTableArr Is Nothing = False Then
                    Dim comptr As Integer
                    For comptr = 0 To gv.LuTableArr.Length - 1
                        luTableName = gv.LuTableArr(comptr).TableName.Substring(2)
                        If luTableName.ToLower = fldname.ToLower Then
                            dtIn.Item("lookup") = comptr
                            Exit For
                        End If
                    Next comptr
                End If
                ' A failed add is reported with its exception text, and the loop goes on with the
                ' next prompt, so one bad prompt leaves only its own row missing.
                Try
                    dtInput.Rows.Add(dtIn)
                Catch ex As System.ArgumentNullException
                    bsMsgBox(ThisForm, 105, ex.ToString)
                Catch ex As System.ArgumentException
                    bsMsgBox(ThisForm, 110, ex.ToString)
                Catch ex As System.Data.ConstraintException
                    bsMsgBox(ThisForm, 115, ex.ToString)
                Catch ex As System.Data.NoNullAllowedException
                    bsMsgBox(ThisForm, 120, ex.ToString)
                Catch ex As Exception
                    bsMsgBox(ThisForm, 125, ex.ToString)
                End Try
            Next
            dtInput.EndLoadData()
            dtInput.AcceptChanges()
        End If
        ' Service operations label the header with their type text and, when a row is selected,
        ' that row's l_movenum. Other operations take their label from TagOrTakeLabel for the row
        ' being loaded.
        If Not (Me.lbWoas Is Nothing) Then
            If Me.DefaultTagTAkeValue = GlobalVars.TagOrTakeType.Service Then
                If Me.MostRecentCell.RowNumber > -1 Then
                    Me.lbWoas.Text = Main.TagOrTakeText(Me.DefaultTagTAkeValue) & ":" & Me.grdDataRow(Me.MostRecentCell.RowNumber).Item("l_movenum").ToString
                Else
                    Me.lbWoas.Text = Main.TagOrTakeText(Me.DefaultTagTAkeValue)
                End If
            Else
                Me.lbWoas.Text = Main.TagOrTakeLabel(Me.DefaultTagTAkeValue, dvDataRowNumber)
            End If
        End If
        ' Remembers the asset number to replace only for an existing row with tr_repas "Y", so the
        ' replacement carries into the next save.
        If dvDataRowNumber >= 0 AndAlso dvData.Table.Columns.Contains("tr_repas") AndAlso dvData.Table.Columns.Contains("rm_as_gs") Then
            If dvData.Item(dvDataRowNumber)("tr_repas").ToString = "Y" Then
                Me.AssetNoToReplace = dvData.Item(dvDataRowNumber)("rm_as_gs").ToString
            End If
        End If

        'After loading the prompts into the input table we need to evaluate all of the column names in dtDataTable t
        'o see if any of them are NOT represented in the (possibly new) prompts we just loaded.  
        'If so we will hide the associated column.
        Me.DoNotDisplayColumnNames.Clear()
        ' Any data column with no prompt of the same name (compared in lower case) is added to
        ' DoNotDisplayColumnNames, so only prompted fields are shown.
        For Each col As DataColumn In dvData.Table.Columns
            Dim FoundIt As Boolean = False
            For Each Row As DataRow In dtInput.Rows
                If Row("field").ToString.ToLower = col.ColumnName.ToLower Then
                    FoundIt = True
                    Exit For
                End If
            Next
            If FoundIt = False Then
                Me.DoNotDisplayColumnNames.Add(col.ColumnName.ToLower)
            End If
        Next col
        ' Read-only columns are reset after the prompts are loaded, and OnPromptsReloaded is
        ' raised only after the grid is bound again.
        Me.SetReadOnlyColumns()
        Me.DataSource = Me.dvData
        RaiseEvent OnPromptsReloaded(Me)
    End Sub

    ''' <summary>
    ''' Compares the cell's row with the rectangle's Top and Bottom, and its column with Left and
    ''' Right. Rows are checked before columns. For example, row 2 with Top 5 gives Up, and row 6
    ''' inside rows 5 to 8 with column 9 past Right 7 gives Right. A cell inside the range gives
    ''' None.
    ''' </summary>
    Public Function CellDirection(ByVal TheCell As DataGridCell, ByVal TheBounds As Rectangle) As Direction
        If TheCell.RowNumber < TheBounds.Top Then
            CellDirection = Direction.Up
        ElseIf TheCell.RowNumber > TheBounds.Bottom Then
            CellDirection = Direction.Down
        ElseIf TheCell.ColumnNumber < TheBounds.Left Then
            CellDirection = Direction.Left
        ElseIf TheCell.ColumnNumber > TheBounds.Right Then
            CellDirection = Direction.Right
        Else : CellDirection = Direction.None
        End If
    End Function

    ''' <summary>
    ''' Maps a grid column to its dtInput row by matching the column's mapping name to the "field"
    ''' value in lower case. It returns -1 for an out-of-range column or when no prompt matches.
    ''' </summary>
    Public Function NewDtInputRow(ByVal GridColumn As Integer) As Integer
        Dim CompPos As Integer = -1
        Dim current As String
        If GridColumn > -1 And GridColumn < Me.ColumnCount Then
            Dim CompName As String = Me.GridColumnInfo(GridColumn, GridColumnXInfo.MappingName).ToLower
            If CompName IsNot Nothing Then
                Dim i As Integer
                For i = 0 To dtInput.Rows.Count - 1
                    current = dtInput.Rows.Item(i)("field").ToString.ToLower
                    If current = CompName Then
                        CompPos = i
                        Exit For
                    End If
                Next
            End If
        End If
        NewDtInputRow = CompPos
    End Function

    ''' <summary>
    ''' Fills the automatic values of one row to be saved and returns False after logging and
    ''' showing any error. Every stamp uses the single Tempo value, so the date and time fields of a
    ''' row always agree.
    ''' </summary>
    Public Function UpdateCalculatedValues(ByVal dtNewRow As DataRow) As Boolean
        Try
            'Save default values (i.e. Now or Today)
            Dim Tempo As Date = Now()
            ' First pass: columns whose "defaultval" extended property starts with NOW or TODAY
            ' get the resolved time. Date and DateTime columns store it directly, and String
            ' columns store "yyyy-MM-dd" or sortable "s" text.
            For Each col As DataColumn In Me.grdDataTable.Columns
                If col.ExtendedProperties.Contains("defaultval") Then
                    Dim defvalue As String = col.ExtendedProperties("defaultval").ToString.ToUpper
                    If defvalue.StartsWith("NOW") Or defvalue.StartsWith("TODAY") Then
                        Dim DefValueDt As String = col.DataType.Name
                        If DefValueDt = "Date" Then
                            dtNewRow.Item(col.ColumnName) = Main.NowX(defvalue, Tempo)
                        ElseIf DefValueDt = "DateTime" Then
                            dtNewRow.Item(col.ColumnName) = Main.NowX(defvalue, Tempo)
                        ElseIf DefValueDt = "String" Then
                            If col.ExtendedProperties.Contains("foxdatatype") Then
                                Dim typflg As String = col.ExtendedProperties("typflag").ToString.ToUpper
                                Select Case typflg
                                    Case "D" : dtNewRow.Item(col.ColumnName) = Format(Main.NowX(defvalue, Tempo), "yyyy-MM-dd")
                                    Case "T" : dtNewRow.Item(col.ColumnName) = Main.NowX(defvalue, Tempo).ToString("s")
                                End Select
                            Else
                                dtNewRow.Item(col.ColumnName) = Main.NowX(defvalue, Tempo).ToString("s")
                            End If
                        End If
                    End If
                End If
            Next col
            ' Second pass: string columns are matched to their prompt, and the prompt's type
            ' chooses "yyyy-MM-dd" for D or sortable text for T. The prompt's defaultval is stored
            ' as written, so only upper-case NOW or TODAY matches here.
            For Each col As DataColumn In Me.grdDataTable.Columns
                If col.DataType.Name = "String" Then
                    For Each row As DataRow In dtInput.Rows
                        If col.ColumnName.ToLower = row.Item("field").ToString.ToLower Then
                            Dim fldtype As String = row("type").ToString
                            Dim defvalue As String = row.Item("defaultval").ToString
                            If defvalue.StartsWith("NOW") Or defvalue.StartsWith("TODAY") Then
                                Select Case fldtype
                                    Case "D" : dtNewRow.Item(col.ColumnName) = Format(Main.NowX(defvalue, Tempo), "yyyy-MM-dd")
                                    Case "T" : dtNewRow.Item(col.ColumnName) = Main.NowX(defvalue, Tempo).ToString("s")
                                End Select
                            End If
                        End If
                    Next
                End If
            Next col

            'Save whether we are currently doing a tag or take.  Before we go through all the populating, we will check for strings and set them
            'We do this every time incase they did a tag on a take bin, reloaded it as a take gin, etc..
            If dtNewRow.Table.Columns.Contains("TR_TAGTAK") Then
                dtNewRow.Item("TR_TAGTAK") = Main.TagOrTakeText(Me.DefaultTagTAkeValue).ToUpper
            End If

            'Save timestamp and uniqueness info into the database
            If dvData.Table.Columns.Contains("invtime") Then
                dtNewRow.Item("invtime") = Tempo.ToString("s")
            End If
            If dvData.Table.Columns.Contains("inv_date") Then
                dtNewRow.Item("inv_date") = Format(Tempo, "yyyy-MM-dd")
            End If
            If dvData.Table.Columns.Contains("wm_dcmplt") Then
                dtNewRow.Item("wm_dcmplt") = Format(Tempo, "yyyy-MM-dd")
            End If

            ' inv_time and wm_tcmplt use six digits with no separators; 14:05:09 becomes "140509".
            Dim ihmmss As String
            If dvData.Table.Columns.Contains("inv_time") Then
                ihmmss = Format(Tempo, "HHmmss")
                dtNewRow.Item("inv_time") = ihmmss
            End If
            Dim dw_hmmss As String
            If dvData.Table.Columns.Contains("wm_tcmplt") Then
                dw_hmmss = Format(Tempo, "HHmmss")
                dtNewRow.Item("wm_tcmplt") = dw_hmmss
            End If

            'Called for all.  Not simply a headercol
            If dvData.Table.Columns.Contains("rdrid") Then
                dtNewRow.Item("rdrid") = gv.DeviceID
            End If

            'Save Replace
            If Me.AssetNoToReplace IsNot Nothing Then
                dtNewRow.Item("rm_as_gs") = Me.AssetNoToReplace
                dtNewRow.Item("tr_repas") = "Y"
            End If

            'Save tr_access.  This must be called every time because they may redo a transaction with the same session.
            If dvData.Table.Columns.Contains("tr_access") Then
                Dim tracc As String = dtNewRow("tr_access").ToString
                ' A blank or all-space tr_access becomes "Y", while any value already entered is
                ' kept.
                If tracc.Trim.Length = 0 Then
                    dtNewRow.Item("tr_access") = "Y"
                End If
            End If
            Return True
        Catch ex As Exception
            LogErr(ex)
            bsMsgBox(ThisForm, 130, "Unable to save " & Main.ObjectText(Me.DefaultTagTAkeValue) & ". " & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps and commits every added or changed row. It returns No when there is no data or a row
    ''' fails, and Yes otherwise.
    ''' </summary>
    Public Overrides Function SaveToDataTable() As MsgBoxResult
        If Me.dvData Is Nothing Then
            bsMsgBox(ThisForm, 135, "Unable to save Asset. No source datatable.", MsgBoxStyle.Critical)
            Return MsgBoxResult.No
        End If
        Dim result As MsgBoxResult = MsgBoxResult.Yes
        ' Open editors are closed with saving first, so a value still being typed is in the table
        ' before the rows are selected.
        Me.CloseAllPopups(True, Direction.None)
        Me.ForceRowstatesToUpdate()
        ' Only rows in the Added or ModifiedCurrent state are stamped. Each one gets the user's
        ' initials, then its calculated values, and EndEdit only after both succeed. The loop
        ' stops at the first failure.
        For Each dtrnewrow As DataRow In dvData.Table.Select(Nothing, Nothing, DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            Try
                If dtrnewrow.Table.Columns.Contains("inv_by") Then dtrnewrow.Item("inv_by") = Main.gv.Preferences.CurrentInitials
                If Not UpdateCalculatedValues(dtrnewrow) Then
                    Main.bsMsgBox(Me.ThisForm, 140, "Problem saving.")
                    result = MsgBoxResult.No
                    Exit For
                Else
                    dtrnewrow.EndEdit()
                End If

            Catch ex As Exception
                Main.LogErr(ex)
                Main.bsMsgBox(Me.ThisForm, 145, "Problem saving. " & ex.ToString)
                result = MsgBoxResult.No
                Exit For
            End Try
        Next

        ' The pending replacement is cleared whether or not the save succeeded.
        Me.AssetNoToReplace = Nothing
        Return result
    End Function

    ''' <summary>
    ''' The CSV is written only after SaveToDataTable returns Yes. The adapter updates the whole
    ''' table of dvData from its DataSet, and a failure is logged and returned as No without a
    ''' message.
    ''' </summary>
    Public Overrides Function SaveToFile() As MsgBoxResult
        Dim result As MsgBoxResult = SaveToDataTable()
        If result = MsgBoxResult.Yes Then
            Try
                Dim ad As New DraraDor.DataAccess.CSV.CSVDataAdapter(Me.CsvFilename, True)
                ad.UseHeaderDescription = True
                ad.Update(dvData.Table.DataSet, dvData.Table.TableName)
                ad = Nothing
            Catch ex As Exception
                Main.LogErr(ex)
                result = MsgBoxResult.No
            End Try
        End If
        Return result
    End Function

#End Region

#Region " PopupEditor "

    Public Sub ShowPopupTextBox(ByVal CellBounds As Rectangle)
        ShowPopupTextBox(CellBounds, Nothing)
    End Sub

    ''' <summary>
    ''' With no initial string, the box shows the cell's current text. With one, it shows that text
    ''' and puts the caret at its end, so further keystrokes add to what was typed.
    ''' </summary>
    Public Sub ShowPopupTextBox(ByVal CellBounds As Rectangle, ByVal IniStr As String)
        Me.TextBox1.Bounds = New Rectangle(CellBounds.X, CellBounds.Y, CellBounds.Width, CellBounds.Height)
        If IniStr Is Nothing Then
            Me.TextBox1.Text = Me.Item(CurrentCell.RowNumber, CurrentCell.ColumnNumber).ToString
        Else : Me.TextBox1.Text = IniStr
        End If
        ' A new bold font in the grid's face and size is created only when the current one
        ' differs, so repeated opening does not keep creating fonts.
        If TextBox1.Font.Name <> Me.Font.Name OrElse Me.TextBox1.Font.Style <> FontStyle.Bold OrElse Me.TextBox1.Font.Size <> Me.Font.Size Then
            Me.TextBox1.Font = New Font(Me.Font.Name, Me.Font.Size, FontStyle.Bold)
        End If
        If Me.TextBox1.Visible = False Then
            Me.TextBox1.Visible = True
        End If
        If Not Me.TextBox1.Focused Then
            If Me.Visible Then Me.Focus()
            Me.TextBox1.Focus()
        End If
        If Not (IniStr Is Nothing) Then
            Me.TextBox1.SelectionStart = IniStr.Length
        End If
    End Sub

    ''' <summary>
    ''' Returns Ok, except on the yes/no path, where it returns the prompt's answer. When
    ''' DisableLookup is set, a plain text box opens no matter what the field type is.
    ''' </summary>
    Private Function ShowBasePopup(ByVal InsertedString As String, ByVal DisableLookup As Boolean) As MsgBoxResult
        'Purpose: Called when the data type of this field is not Lookup (L).  This means Date, Number or Text.
        ShowBasePopup = MsgBoxResult.Ok
        Dim CellBounds As Rectangle = CalcTextBoxBounds(Me.GetCellBounds(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber))
        Dim FieldPosInTable As String = Me.GridColumnInfo(MostRecentCell.ColumnNumber, GridColumnXInfo.MappingName).ToLower
        Dim CellDataType As String = Me.TableColumnInfo(FieldPosInTable, TableColumnXInfo.fldType).ToUpper
        Dim FieLdHeader As String = Me.GridColumnInfo(MostRecentCell.ColumnNumber, GridColumnXInfo.HeaderText)
        If DisableLookup Then
            Me.ShowPopupTextBox(CellBounds, InsertedString)
            Exit Function
        End If

        ' Type "L" and the flag fields tr_access, hold, tr_repas and printed use a yes/no prompt.
        ' Yes stores "true" and No stores "false"; any other answer leaves the cell unchanged.
        If CellDataType = "L" _
        OrElse FieldPosInTable = "tr_access" _
        OrElse FieldPosInTable = "hold" _
        OrElse FieldPosInTable = "tr_repas" _
        OrElse FieldPosInTable = "printed" Then

            ShowBasePopup = Me.GetYN(FieLdHeader & "?", InsertedString)
            Select Case ShowBasePopup
                Case MsgBoxResult.Yes
                    Me.SaveToCell(Me.CurrentCell, "true")
                Case MsgBoxResult.No
                    Me.SaveToCell(Me.CurrentCell, "false")
            End Select
        ElseIf CellDataType = "D" Then
            'Insertion Initialization
            Dim DefaultTerm, CurrentChar As String
            ' An empty cell or one starting with NOW opens the calendar at the resolved date, with
            ' today passed as the base. Any other value is assigned as a date directly.
            Dim CurrentValue As String = UCase(LTrim(RTrim(Me.Item(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber).ToString)))
            Try
                ' The soft input panel is turned off while the calendar is open.
                If Me.InpPanel.Enabled Then Me.InpPanel.Enabled = False
                If CurrentValue.StartsWith("NOW") Or Len(CurrentValue) = 0 Then
                    If Not (Me.DatePopup Is Nothing) Then Me.DatePopup.Value = Main.NowX(CurrentValue, Date.Today)
                Else : If Not (Me.DatePopup Is Nothing) Then Me.DatePopup.Value = CurrentValue 'Should throw error if invalid date
                End If
                If Not (Me.DatePopup Is Nothing) Then Me.DatePopup.ShowCalendar(Me.ThisForm, CellBounds)
            Catch ex As Exception
                ' If the calendar cannot be set or shown, a text box opens instead, holding only
                ' the digits of the typed text; for example, "12/5a" becomes "125".
                If Not (Me.DatePopup Is Nothing) AndAlso Me.DatePopup.Visible Then Me.DatePopup.Visible = False
                DefaultTerm = ""
                If Not InsertedString Is Nothing Then
                    Dim i As Integer
                    For i = 0 To InsertedString.Length - 1
                        CurrentChar = InsertedString.Substring(i, 1)
                        If CurrentChar >= "0" And CurrentChar <= "9" Then
                            DefaultTerm &= CurrentChar
                        End If
                    Next
                End If
                Me.ShowPopupTextBox(CellBounds, DefaultTerm) 'note: This just pops open a simple free form textbox for manual entry.
            End Try
        ElseIf CellDataType = "N" OrElse CellDataType = "I" Then
            'Insertion Initialization
            If Not InsertedString Is Nothing Then
                Dim DefaultTerm, CurrentChar As String
                DefaultTerm = ""
                Dim i As Integer
                For i = 0 To InsertedString.Length - 1
                    CurrentChar = InsertedString.Substring(i, 1)
                    If CurrentChar >= "0" And CurrentChar <= "9" Then
                        DefaultTerm &= CurrentChar
                    ElseIf CurrentChar = "." Then
                        DefaultTerm &= CurrentChar
                    End If
                Next
                InsertedString = DefaultTerm
            End If
            Me.ShowPopupTextBox(CellBounds, InsertedString)
        Else
            Me.ShowPopupTextBox(CellBounds, InsertedString)
        End If
    End Function 'ShowBasePopup

#Region " ShowFieldPopup "

    Private Sub ShowFieldPopup()
        ShowFieldPopup(Nothing)
    End Sub
    Private Sub ShowFieldPopup(ByVal InsertedString As String)
        ShowFieldPopup(InsertedString, False)
    End Sub

    ''' <summary>
    ''' Chooses and opens the editor for MostRecentCell: a lookup grid from the built-in views, from
    ''' a custom lookup list or from the lookup table arrays, or else the type-based base editor.
    ''' Invalid cells and read-only cells only show a message.
    ''' </summary>
    Private Sub ShowFieldPopup(ByVal InsertedString As String, ByVal DisableLookup As Boolean)
        Dim luPos As Integer
        Dim mi As System.Windows.Forms.MenuItem = Nothing
        If Me.MostRecentCell.RowNumber < 0 Or Me.MostRecentCell.ColumnNumber < 0 Then
            Main.bsMsgBox(Me.ThisForm, 150, "Sorry, unable to determine the current row or cell. Please select a row or cell and try again.", MsgBoxStyle.OkOnly)
        Else
            If Me.IsReadOnlyCell(Me.MostRecentCell.RowNumber, Me.MostRecentCell.ColumnNumber) Then
                ' The message names the column header and the cell's current value. For grids
                ' whose name starts with "lst", it adds a line about completion status.
                Dim msg As String = "Sorry, " & Me.CurrentTableStyle.GridColumnStyles(Me.MostRecentCell.ColumnNumber).HeaderText & " [" & Me.Item(Me.MostRecentCell.RowNumber, Me.MostRecentCell.ColumnNumber).ToString & "] can not be directly changed."
                If Me.Name.ToLower.StartsWith("lst") Then msg &= " You can only set the Completion status by setting all of the individual line items."
                Main.bsMsgBox(Me.ThisForm, 155, msg, MsgBoxStyle.OkOnly)
            Else
                PowerManagement.PowerPolicyNotify(3, True)
                ' Any open lookup grid, text box and calendar are hidden first, so only one editor
                ' is ever shown at a time.
                If Not (Me.grdLookup Is Nothing) Then
                    If Me.grdLookup.Visible Then Me.grdLookup.Visible = False
                Else : luPos = 0
                End If
                If Me.TextBox1.Visible Then Me.TextBox1.Visible = False
                If Not (Me.DatePopup Is Nothing) AndAlso Me.DatePopup.Visible Then Me.DatePopup.Close()
                Me.PleaseShowPopup = False
                Dim CellBounds As Rectangle = CalcTextBoxBounds(Me.GetCellBounds(Me.MostRecentCell.RowNumber, Me.MostRecentCell.ColumnNumber))
                Dim FieldPosInTable As String = Me.GridColumnInfo(Me.MostRecentCell.ColumnNumber, GridColumnXInfo.MappingName).ToLower
                Dim CellDataType As String = Me.TableColumnInfo(FieldPosInTable, TableColumnXInfo.fldType).ToUpper
                Dim FieLdHeader As String = Me.GridColumnInfo(Me.MostRecentCell.ColumnNumber, GridColumnXInfo.HeaderText)
                Dim LuInfo As Integer = Me.TableColumnInfo(FieldPosInTable, TableColumnXInfo.fldLookup)

                ' Finds the custom lookup definition whose PopupName matches the field in lower
                ' case; bslu is used only in V2 mode.
                Dim bslu As LookupListItem = Nothing
                For Each lu As LookupListItem In gv.bsLookupsFile
                    If FieldPosInTable = lu.PopupName.ToLower Then
                        bslu = lu
                        Exit For
                    End If
                Next

                'Based on the above determine if we want to:
                '#1 -  Use a Custom Popup Grid 
                '#2 -  Use the OLD DraraDor way (based on pre-designating tables and assuming the first field in the view was the key field) and its associated multiple column popup grid.
                '       or if not
                '#3 -  Use a Base Popup.
                If gv.UseCustomPopups <> GlobalVars.CustomPopupType.V2 And Not (gv.UseCustomPopups <> GlobalVars.CustomPopupType.None AndAlso LuInfo <> -1) Then
                    'NOW determine if we should use a Custom Popup Grid instead of the Drop Down Menu.
                    Dim bsLookupView As DataView = Nothing
                    Dim bsView As DataView = Nothing
                    Dim subviewName As String = FieldPosInTable

                    ' Typed fields and the flag fields never use a lookup grid and go to the base
                    ' editor.
                    If DisableLookup OrElse (CellDataType = "L" _
                    OrElse CellDataType = "D" _
                    OrElse CellDataType = "N" _
                    OrElse CellDataType = "I" _
                    OrElse FieldPosInTable = "tr_access" _
                    OrElse FieldPosInTable = "hold" _
                    OrElse FieldPosInTable = "tr_repas" _
                    OrElse FieldPosInTable = "printed") Then

                        bsLookupView = Nothing
                        bsView = Nothing

                    Else
                        ' Known fields choose a user view and a source view. cond, status and the
                        ' three location fields look up a differently named key column; the others
                        ' use the field's own name.
                        If FieldPosInTable = "cond" Then
                            bsLookupView = gv.bsCondUserView
                            bsView = gv.bsCondView
                            subviewName = "cn_code"
                        ElseIf FieldPosInTable = "ow_org" Then
                            bsLookupView = gv.bsOrgUserView
                            bsView = gv.bsOrgView
                        ElseIf FieldPosInTable = "status" Then
                            bsLookupView = gv.bsStatUserView
                            bsView = gv.bsStatView
                            subviewName = "st_code"
                        ElseIf FieldPosInTable = "rm_tag" OrElse FieldPosInTable = "l_rm_tag" OrElse FieldPosInTable = "o_rm_tag" Then
                            bsLookupView = gv.bsLocUserView
                            bsView = gv.bsLocView
                            subviewName = "rm_tag"
                        ElseIf FieldPosInTable = "ow_name" Then
                            bsLookupView = gv.bsOwnerUserView
                            bsView = gv.bsOwnerView
                        ElseIf FieldPosInTable = "ca_no" Then
                            bsLookupView = gv.bsCatalogUserView
                            bsView = gv.bsCatalogView
                        Else
                            bsLookupView = Nothing
                            bsView = Nothing
                        End If
                    End If
                    If DisableLookup Then
                        ShowBasePopup(InsertedString, False)
                    Else
                        ' The lookup grid opens only when both views exist, the user view has
                        ' rows, and the source view contains the key column. Otherwise the base
                        ' editor is used.
                        If bsLookupView Is Nothing OrElse bsView Is Nothing OrElse bsLookupView.Count = 0 OrElse Not bsView.Table.Columns.Contains(subviewName) Then
                            ShowBasePopup(InsertedString, False)
                        Else
                            grdLookup.ShowPopupDialog(Me, MostRecentCell, mi, bsLookupView, subviewName, InsertedString, bsView, Nothing)
                        End If
                    End If
                ElseIf DisableLookup Then
                    ShowBasePopup(InsertedString, False)
                ElseIf gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then
                    ' In V2 mode, the custom list is loaded into the lookup grid's binding list.
                    ' An empty list shows a message and falls back to the base editor, and a field
                    ' with no definition goes straight to the base editor.
                    If Not bslu Is Nothing Then
                        grdLookup.v2BindingList = New vBindingList(bslu)
                        If grdLookup.v2BindingList.Count <= 0 Then
                            System.Windows.Forms.Cursor.Current = Nothing
                            bsMsgBox(ThisForm, 160, "There is no data in the lookup list.")
                            ShowBasePopup(InsertedString, False)
                            Exit Sub
                        Else : grdLookup.ShowPopupDialog(Me, MostRecentCell, mi, Nothing, FieldPosInTable, InsertedString, Nothing, bslu)
                        End If
                    Else : ShowBasePopup(InsertedString, False)
                    End If
                ElseIf gv.LuUserViewArr(LuInfo) Is Nothing Then
                    ShowBasePopup(InsertedString, False)
                ElseIf gv.LuUserViewArr(LuInfo).Count = 0 Or DisableLookup Then
                    ShowBasePopup(InsertedString, False)
                Else : grdLookup.ShowPopupDialog(Me, MostRecentCell, mi, gv.LuUserViewArr(LuInfo), gv.LuTableArr(LuInfo).Columns(0).ColumnName, InsertedString, gv.LuViewArr(LuInfo), Nothing)
                End If
                debug1()
            End If
        End If
    End Sub

#End Region 'ShowFieldPopup

#End Region 'Popup Editor

End Class
End Namespace
