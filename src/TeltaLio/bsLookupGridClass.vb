Namespace TeltaLio
Public Class bsLookupGridClass
    Inherits bsBaseDataGridClass

    ''' <summary>
    ''' Column number seen at the last CurrentCellChanged; comparing against it is how a column move
    ''' is told apart from a row move. It starts at 0, so the first change to any other column
    ''' clears the search buffer.
    ''' </summary>
    Dim grdLookupLastCol As Integer = 0
    Dim TicksForPopup As Integer = 700  '--This is the miliseconds that the press must be held down before the grid should pop up a lookup 


    ''' <summary>
    ''' Set True only around the mnuPopup.Show calls made from code, so mnuPopup_Popup keeps the
    ''' LastCellHit those callers already used instead of hit-testing the current pointer again; it
    ''' is reset right after Show returns.
    ''' </summary>
    Dim grdLookupIgnoreMouse As Boolean = False
    ''' <summary>
    ''' The grid and cell that receive the chosen value. The Yes and Cancel paths dereference
    ''' CallingGrid without a null check, so both fields must be set before the lookup is shown.
    ''' </summary>
    Dim CallingGrid As bsBaseDataGridClass = Nothing
    Dim CallingCell As DataGridCell = Nothing
    Public grdLookupIniExpr As String
    Dim grdLookupRestoreInpPanelOnExit As Boolean = False
    Dim PopUpView As DataView
    Dim mnuSave As MenuItem
    Dim mnuSavePriorText As String
    ''' <summary>
    ''' Whatever menu the form had when this grid last gained focus. LostFocus puts it back, so
    ''' GotFocus and LostFocus must alternate, or this would end up holding mnuLookup itself.
    ''' </summary>
    Dim PriorMainMenu As MainMenu

    ''' <summary>
    ''' The type-ahead buffer is matched against one column, so it is cleared only when the column
    ''' changes; moving between rows in the same column keeps the typed prefix.
    ''' </summary>
    Private Sub bsLookupGridClass_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CurrentCellChanged
        Try
            '--When column changes clear the edit buffer.
            If Me.CurrentCell.ColumnNumber <> grdLookupLastCol Then
                grdLookupLastCol = Me.CurrentCell.ColumnNumber
                txtGrdLookupSearchBuffer.Text = ""
                Me.RefreshSearchbufVisibility()
            End If
        Catch ex As Exception
            Main.LogErr(ex)
            Main.bsMsgBox(Me.ThisForm, 305, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' While the grid has focus, the form shows mnuLookup (Yes, Cancel, Font) in place of its own
    ''' menu.
    ''' </summary>
    Private Sub bsLookupGridClass_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        PriorMainMenu = Me.ThisForm.Menu
        Me.ThisForm.Menu = mnuLookup
    End Sub


    ''' <summary>
    ''' Escape cancels the lookup. Enter is only marked handled here so the grid does not also act
    ''' on it; the selection itself is made in KeyUp.
    ''' </summary>
    Private Sub bsLookupGridClass_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Me.mnuPopupCancel_Click(sender, e)
                e.Handled = True
            Case Keys.Enter
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Builds the type-ahead buffer. Printable keys are appended upper-cased, Backspace drops the
    ''' last character, and Enter suppresses the search. For example, with "AB" in the buffer,
    ''' typing "c" searches for "ABC", and two Backspaces give "A" and then Nothing with ClearedAll
    ''' set.
    ''' </summary>
    Private Sub bsLookupGridClass_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Dim ClearedAll As Boolean = False
        Dim doFind As Boolean = True
        If e.KeyChar = ChrW(Keys.Back) Then
            If Not txtGrdLookupSearchBuffer.Text Is Nothing Then
                If txtGrdLookupSearchBuffer.Text.Length > 0 Then
                    txtGrdLookupSearchBuffer.Text = txtGrdLookupSearchBuffer.Text.Substring(0, txtGrdLookupSearchBuffer.Text.Length - 1)
                End If
                ' When Backspace empties the buffer, it is set to Nothing and ClearedAll lets the
                ' search still run once with the emptied text.
                If txtGrdLookupSearchBuffer.Text.Length = 0 Then
                    txtGrdLookupSearchBuffer.Text = Nothing
                    ClearedAll = True
                End If
            End If
        ElseIf e.KeyChar = ChrW(Keys.Enter) Then
            doFind = False
        ElseIf Char.IsControl(e.KeyChar) = False Then
            txtGrdLookupSearchBuffer.Text &= e.KeyChar.ToString.ToUpper
        End If
        ' Other control characters leave the buffer unchanged, and they search only when the
        ' buffer is not Nothing.
        If doFind And (ClearedAll Or Not txtGrdLookupSearchBuffer.Text Is Nothing) Then
            grdLookupMyFind2(Me, txtGrdLookupSearchBuffer.Text)
        End If
    End Sub

    ''' <summary>
    ''' Up and Down abandon the typed prefix and hide the buffer. On Enter, a press held long enough
    ''' (EnoughTimeForPopup) opens the context menu at the last hit point; a short press accepts the
    ''' current row exactly as Yes does.
    ''' </summary>
    Private Sub bsLookupGridClass_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Keys.Up
                txtGrdLookupSearchBuffer.Text = ""
                txtGrdLookupSearchBuffer.Visible = False
            Case Keys.Down
                txtGrdLookupSearchBuffer.Text = ""
                txtGrdLookupSearchBuffer.Visible = False
            Case Keys.Enter
                If Me.LastCellHit.EnoughTimeForPopup Then
                    grdLookupIgnoreMouse = True
                    Me.mnuPopup.Show(Me, LastCellHit.Point)
                    grdLookupIgnoreMouse = False
                Else
                    txtGrdLookupSearchBuffer.Text = ""
                    txtGrdLookupSearchBuffer.Visible = False
                    mnuPopupYes_Click(sender, e)
                End If
                e.Handled = True
        End Select
    End Sub


    Private Sub bsLookupGridClass_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        Me.ThisForm.Menu = PriorMainMenu
    End Sub

    ''' <summary>
    ''' Only cell hits matter here. With the mouse hook available, mnuPopup is attached as the
    ''' ContextMenu and the event is passed on to PPcVsCe_Stuff.ControlMouseDown. Without it, a long
    ''' press is detected by Timer1 running for the system double-click time, with a wait cursor
    ''' shown meanwhile.
    ''' </summary>
    Private Sub bsLookupGridClass_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If LastCellHit.HitInfo Is Nothing Then Exit Sub   '--- Only post menu popup if this is a valid click.
        Select Case LastCellHit.HitInfo.Type
            Case DataGrid.HitTestType.Cell
                If Me.MouseHookIsValid Then
                    Me.ContextMenu = Me.mnuPopup
                    PPcVsCe_Stuff.ControlMouseDown(sender, e)
                Else
                    Cursor.Current = Cursors.WaitCursor
                    Me.Timer1.Interval = SystemInformation.DoubleClickTime
                    Me.Timer1.Enabled = True
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Stopping the timer, detaching the ContextMenu and restoring the cursor happen before any
    ''' hit-type check, so a pending long press can never fire after the stylus is lifted.
    ''' </summary>
    Private Sub bsLookupGridClass_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Timer1.Enabled = False
        Me.ContextMenu = Nothing
        Cursor.Current = Cursors.Default

        If LastCellHit.HitInfo Is Nothing Then Exit Sub   '--- Only post menu popup if this is a valid click.
        Select Case LastCellHit.HitInfo.Type
            Case DataGrid.HitTestType.Cell
                ' A long press without the hook opens the menu. A short tap, or any tap when the
                ' hook is valid, accepts the tapped row.
                If LastCellHit.EnoughTimeForPopup And (Not Me.MouseHookIsValid) Then
                    grdLookupIgnoreMouse = True
                    Me.mnuPopup.Show(Me, LastCellHit.Point)
                    grdLookupIgnoreMouse = False
                Else
                    txtGrdLookupSearchBuffer.Text = ""
                    txtGrdLookupSearchBuffer.Visible = False
                    ' The value always comes from column 0 of the tapped row, whichever column was
                    ' tapped, with trailing spaces trimmed; for example "A12   " becomes "A12".
                    Dim hldStr As String = Me.Item(LastCellHit.HitInfo.Row, 0).ToString
                    hldStr = hldStr.TrimEnd
                    ' The value is written at CallingGrid's own last hit position. An EditGrid
                    ' uses that hit's column, an InputGrid forces its LockEditsToColumn, and other
                    ' grid styles skip this write before mnuPopupYes_Click performs the save into
                    ' CallingCell.
                    Select Case CallingGrid.GridStyle
                        Case GridType.EditGrid
                            With CallingGrid
                                '--Get current cell loc, and set text all at once.
                                .CurrentCell = New DataGridCell(.LastCellHit.HitInfo.Row, .LastCellHit.HitInfo.Column)
                                .Item(.LastCellHit.HitInfo.Row, .LastCellHit.HitInfo.Column) = hldStr
                            End With
                        Case GridType.InputGrid
                            With CallingGrid
                                '--Get current cell loc, and set text all at once.
                                .CurrentCell = New DataGridCell(.LastCellHit.HitInfo.Row, .LockEditsToColumn)
                                .Item(.LastCellHit.HitInfo.Row, .LockEditsToColumn) = hldStr
                            End With
                    End Select
                    mnuPopupYes_Click(sender, e)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Stores the new size in gv.Preferences.FontHeight, ticks the Font submenu item whose text
    ''' parses to that size, and rebuilds the table style. For example, a size of 10 against items
    ''' "12", "10" and "8" checks only "10". Item texts must parse as numbers for Int to succeed;
    ''' "&amp;" is stripped first, so "&amp;10" reads as 10.
    ''' </summary>
    Private Sub bsLookupGridClass_OnFontChange(ByVal sender As Object, ByVal e As FontChange2EventArgs) Handles Me.OnFontChange
        '--Sender includes control information for the grid.
        'Do any special font stuff here.
        gv.Preferences.FontHeight = e.Size
        Dim i, X As Integer
        For i = 0 To mnuLookupFont.MenuItems.Count - 1
            X = Int(mnuLookupFont.MenuItems(i).Text.Replace("&", Nothing))  '--pull out point size.
            ' The X > 0 test keeps an item that parses to 0 from being checked when the size is 0.
            If e.Size = X And X > 0 Then
                mnuLookupFont.MenuItems(i).Checked = True
            Else
                mnuLookupFont.MenuItems(i).Checked = False
            End If
        Next
        grdLookupSetTableStyle()
    End Sub


#Region " Windows Form Designer generated code "
    '--For CE, this section can not be modified by the Windows Form Designer.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Menu items are removed from mnuPopup before they are disposed. PopUpView, CallingGrid
        ' and mnuSave are only released as references.
        If disposing Then
            ' Components added to the mnuPopupYes menu
            mnuPopup.MenuItems.Clear()
            mnuPopupYes.Dispose()
            mnuPopupNo.Dispose()
            mnuPopupCancel.Dispose()
            mnuPopupSort.Dispose()
            mnuPopup.Dispose()
            InpPanel.Dispose()
            '--This is not created in this Form.
            PopUpView = Nothing
            CallingGrid = Nothing
            mnuSave = Nothing
            mnuLookupCancel.Dispose()
            mnuLookupSave.Dispose()
            mnuLookupFont12.Dispose()
            mnuLookupFont10.Dispose()
            mnuLookupFont8.Dispose()
            mnuLookupFont.Dispose()
            mnuLookup.Dispose()
            Timer1.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' Drives the long-press fallback. MouseDown enables it, and MouseUp or its own Tick disables
    ''' it.
    ''' </summary>
    Public WithEvents Timer1 As New Windows.Forms.Timer
    '--This delegate defines the class for the events raised by this grid. 
    Public Event OnSave(ByVal sender As Object, ByVal e As grdOnLookupSaveEventArgs)
    Public Event OnCancel(ByVal sender As Object, ByVal e As grdOnLookupSaveEventArgs)

    ''' <summary>
    ''' The context menu items are Yes, No, Cancel and Sort, in that order. It opens on a long
    ''' press, a long Enter, or a Timer1 tick.
    ''' </summary>
    Friend WithEvents mnuPopup As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuPopupYes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupNo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupCancel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupSort As System.Windows.Forms.MenuItem
    Private WithEvents InpPanel As Microsoft.WindowsCE.Forms.InputPanel
    ''' <summary>
    ''' The main menu shown while the grid has focus. Only the 12, 10 and 8 items are attached to
    ''' its Font submenu.
    ''' </summary>
    Friend WithEvents mnuLookup As System.Windows.Forms.MainMenu
    Friend WithEvents mnuLookupCancel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLookupSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLookupFont As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLookupFont12 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLookupFont10 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLookupFont8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLookupFont6 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLookupFont14 As System.Windows.Forms.MenuItem

#End Region
    Private Sub mnuLookupCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLookupCancel.Click
        Me.mnuPopupCancel_Click(sender, e)
    End Sub

    ''' <summary>
    ''' TopLevelControl must be a frmParentChild, or DirectCast throws InvalidCastException.
    ''' </summary>
    Private Sub mnuLookupFont8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLookupFont8.Click
        DirectCast(Me.TopLevelControl, frmParentChild).SetAllFonts(8)
    End Sub

    Private Sub mnuLookupFont10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLookupFont10.Click
        DirectCast(Me.TopLevelControl, frmParentChild).SetAllFonts(10)
    End Sub

    Private Sub mnuLookupFont12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLookupFont12.Click
        DirectCast(Me.TopLevelControl, frmParentChild).SetAllFonts(12)
    End Sub

    Private Sub mnuLookupSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLookupSave.Click
        Me.mnuPopupYes_Click(sender, e)
    End Sub

    ''' <summary>
    ''' When the system opens the menu, the hit is re-tested at the current pointer position with a
    ''' synthesized left click, so the menu acts on the row under the stylus. For a cell hit, the
    ''' current cell is then moved there, so Yes and Sort act on that row; a header hit changes
    ''' nothing.
    ''' </summary>
    Private Sub mnuPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopup.Popup
        If Me.grdLookupIgnoreMouse = False Then
            Dim p As Point = Me.PointToClient(MousePosition)
            LastCellHit.MouseDn(Me, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, p.X, p.Y, 0))
        End If

        Select Case LastCellHit.HitInfo.Type
            Case DataGrid.HitTestType.Cell
                Me.CurrentCell = New DataGridCell(Me.LastCellHit.HitInfo.Row, Me.LastCellHit.HitInfo.Column)
            Case DataGrid.HitTestType.ColumnHeader
        End Select
    End Sub

    ''' <summary>
    ''' Writes nothing. It hides the lookup, shows and focuses the caller again, and raises
    ''' OnCancel; ReferringGrid is cleared once the synchronous handlers have returned.
    ''' </summary>
    Private Sub mnuPopupCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupCancel.Click
        Me.Visible = False
        Me.CallingGrid.Visible = True
        Me.CallingGrid.Focus()
        RestoreBtnSave()

        Dim e2 As New grdOnLookupSaveEventArgs(Me.CallingGrid)
        RaiseEvent OnCancel(sender, e2) '--This allows the Lookup parent to decide which data to save.
        e2.ReferringGrid = Nothing
    End Sub

    Private Sub mnuPopupNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupNo.Click
        '--do nothing in this gridtype.

    End Sub

    ''' <summary>
    ''' Sorts by the column of the last hit, which mnuPopup_Popup has just refreshed when the menu
    ''' was opened by the system.
    ''' </summary>
    Private Sub mnuPopupSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupSort.Click
        sort2(Me, Me.LastCellHit.HitInfo.Column)
    End Sub

    ''' <summary>
    ''' The value comes from column 0 of the current row, trimmed. t1 records whether it differs
    ''' from what CallingCell already holds, and GetSignature receives that flag. For example, if
    ''' CallingCell holds "A12" and the row holds "A12  ", base is "A12" and t1 is False.
    ''' </summary>
    Private Sub mnuPopupYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupYes.Click
        Dim hldStr, base As Object
        Dim t1 As Boolean

        base = Me.Item(Me.CurrentCell.RowNumber, 0).ToString.TrimEnd
        t1 = CallingGrid.CellValue(CallingCell) <> base.ToString.TrimEnd
        '--3/10/06 changed below to call through CallingGrid instead of Me.
        If CallingGrid.GridStyle = GridType.InputGrid Then
            ' An InputGrid advances down after saving. Any other grid style saves with
            ' Direction.None and keeps its position.
            CallingGrid.SaveToCell(CallingCell, base.ToString, Direction.Down)
            ' The caller's row must have a "sigflag" column, or Item throws. A DBNull value gives
            ' "", which is not "N", so a signature is requested.
            If CallingGrid.grdDataRow(CallingCell.RowNumber).Item("sigflag").ToString <> "N" Then GetSignature(CallingGrid.ThisForm, CallingGrid, CallingCell.RowNumber, t1)
        Else
            CallingGrid.SaveToCell(CallingCell, base.ToString, Direction.None)
        End If

        Me.Visible = False
        CallingGrid.Visible = True
        ' Focus is requested only if the caller lacks it, which avoids a redundant focus event.
        If CallingGrid.Focused = False Then CallingGrid.Focus()
        CallingGrid.Refresh()
        RestoreBtnSave()
    End Sub

    ''' <summary>
    ''' Builds both menus in code. The lookup starts hidden, with sorting allowed, column headers
    ''' shown, row headers hidden and the 8 point font item checked.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.GridStyle = GridType.Lookup
        Me.AllowSorting = True
        Me.mnuPopup = New System.Windows.Forms.ContextMenu
        Me.mnuPopupYes = New System.Windows.Forms.MenuItem
        Me.mnuPopupNo = New System.Windows.Forms.MenuItem
        Me.mnuPopupCancel = New System.Windows.Forms.MenuItem
        Me.mnuPopupSort = New System.Windows.Forms.MenuItem
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupYes)
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupNo)
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupCancel)
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupSort)
        Me.mnuPopupYes.Text = "&Yes"
        Me.mnuPopupNo.Text = "&No"
        Me.mnuPopupCancel.Text = "&Cancel"
        Me.mnuPopupSort.Text = "&Sort"
        Me.InpPanel = New Microsoft.WindowsCE.Forms.InputPanel
        Me.mnuLookup = New System.Windows.Forms.MainMenu
        Me.mnuLookupCancel = New System.Windows.Forms.MenuItem
        Me.mnuLookupSave = New System.Windows.Forms.MenuItem
        Me.mnuLookupFont = New System.Windows.Forms.MenuItem
        Me.mnuLookupFont12 = New System.Windows.Forms.MenuItem
        Me.mnuLookupFont10 = New System.Windows.Forms.MenuItem
        Me.mnuLookupFont8 = New System.Windows.Forms.MenuItem
        Me.mnuLookupFont14 = New System.Windows.Forms.MenuItem
        Me.mnuLookupFont6 = New System.Windows.Forms.MenuItem
        Me.mnuLookupCancel.Text = "&Cancel"
        Me.mnuLookupSave.Text = "&Yes"
        Me.mnuLookup.MenuItems.Add(Me.mnuLookupSave)
        Me.mnuLookup.MenuItems.Add(Me.mnuLookupCancel)
        Me.mnuLookup.MenuItems.Add(Me.mnuLookupFont)
        Me.mnuLookupFont.MenuItems.Add(Me.mnuLookupFont12)
        Me.mnuLookupFont.MenuItems.Add(Me.mnuLookupFont10)
        Me.mnuLookupFont.MenuItems.Add(Me.mnuLookupFont8)
        Me.mnuLookupFont.Text = "&Font"
        Me.mnuLookupFont14.Text = "14"
        Me.mnuLookupFont12.Text = "12"
        Me.mnuLookupFont10.Text = "10"
        Me.mnuLookupFont8.Checked = True
        Me.mnuLookupFont8.Text = "8"
        Me.mnuLookupFont6.Text = "6"
        Me.ColumnHeadersVisible = True
        Me.RowHeadersVisible = False
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' Rebuilds the table style from grdDataTable(Me), one text column per DataTable column.
    ''' Because TableStyles is cleared first, the Contains test is always False and the style is
    ''' rebuilt on every call. With zero columns, cWidth falls back to the grid width and no columns
    ''' are added.
    ''' </summary>
    Private Sub grdLookupSetTableStyle()
        Dim dt As DataTable
        dt = grdDataTable(Me)
        If dt Is Nothing Then Exit Sub
        Me.TableStyles.Clear()

        If TableStyles.Contains(dt.TableName) = False Then
            'create another empty instance of the datagridtablestyle
            Dim GridTestStyle As New DataGridTableStyle
            'set its mapping name to the name of datatable that we want to view
            GridTestStyle.MappingName = dt.TableName

            Dim cWidth As Integer

            ' Each column is at least an even share of the grid width, and a wider default is
            ' kept. The division rounds to even, so a width of 250 over 4 columns gives 62.
            If dt.Columns.Count < 1 Then cWidth = Me.Width Else cWidth = CType(Me.Width / dt.Columns.Count, Int32)
            Dim i As Integer
            Dim hldcol As bsDataGridTextBoxColumn
            For i = 0 To dt.Columns.Count - 1
                hldcol = New bsDataGridTextBoxColumn(Me)
                hldcol.MappingName = dt.Columns(i).ColumnName
                hldcol.HeaderText = dt.Columns(i).Caption
                '--1/17/06 chg width to be even on all columns.
                '--1/18/06 changed back to reasonable width to handle spindle numbers.
                '--Try with different default width ... 1/18/06
                'We want to handle the column width preferences 
                'We want to handle resizing the text box, as it changes
                'the column width.

                If hldcol.Width < cWidth Then hldcol.Width = cWidth
                GridTestStyle.GridColumnStyles.Add(hldcol)
                hldcol = Nothing
            Next

            Me.TableStyles.Add(GridTestStyle)
            GridTestStyle = Nothing
        End If
        dt = Nothing
    End Sub

    ''' <summary>
    ''' Works like grdLookupSetTableStyle, but uses grdCurrentDataTable, caps each column at the
    ''' grid width and applies saved widths. GC.GetTotalMemory(True) forces a full collection before
    ''' the styles are rebuilt.
    ''' </summary>
    Public Sub grdLookupSetTableStyleV2()
        Dim dt As DataTable
        dt = grdCurrentDataTable()
        If dt Is Nothing Then Exit Sub

        GC.GetTotalMemory(True)

        Me.TableStyles.Clear()
        If TableStyles.Contains(dt.TableName) = False Then
            'create another empty instance of the datagridtablestyle

            Dim GridTestStyle As New DataGridTableStyle

            'set its mapping name to the name of datatable that we want to view
            GridTestStyle.MappingName = dt.TableName

            Dim cWidth As Integer

            If dt.Columns.Count < 1 Then cWidth = Me.Width Else cWidth = CType(Me.Width / dt.Columns.Count, Int32)
            Dim i As Integer
            Dim hldcol As bsDataGridTextBoxColumn
            For i = 0 To dt.Columns.Count - 1
                hldcol = New bsDataGridTextBoxColumn(Me)
                hldcol.MappingName = dt.Columns(i).ColumnName
                hldcol.HeaderText = dt.Columns(i).Caption
                '--1/17/06 chg width to be even on all columns.
                '--1/18/06 changed back to reasonable width to handle spindle numbers.
                '--Try with different default width ... 1/18/06

                'We want to handle the column width preferences 
                'We want to handle resizing the text box, as it changes
                'the column width.

                If hldcol.Width < cWidth Then hldcol.Width = cWidth
                If hldcol.Width > Me.Width Then hldcol.Width = Me.Width

                ' A saved width in ColumnWidthPreference, keyed by the upper-cased field name,
                ' overrides both the minimum and the cap; for example, a saved 60 wins over a
                ' minimum of 80. For a vBindingList source, the key is taken from
                ' v2BindingList.FileHelper column i, so that column list must line up index for
                ' index with dt.
                If TypeOf (Me.DataSource) Is vBindingList Then
                    If Main.gv.Preferences.ColumnWidthPreference.ContainsKey(v2BindingList.FileHelper.Columns.Item(i).FldName.ToUpper()) = True Then
                        hldcol.Width = Main.gv.Preferences.ColumnWidthPreference.Item(v2BindingList.FileHelper.Columns.Item(i).FldName.ToUpper())
                    End If
                Else
                    If Main.gv.Preferences.ColumnWidthPreference.ContainsKey(hldcol.MappingName.ToUpper()) = True Then
                        hldcol.Width = Main.gv.Preferences.ColumnWidthPreference.Item(hldcol.MappingName.ToUpper())
                    End If
                End If

                GridTestStyle.GridColumnStyles.Add(hldcol)
                hldcol = Nothing
            Next

            Me.TableStyles.Add(GridTestStyle)
            GridTestStyle = Nothing

        End If

        dt.Dispose()

    End Sub

    ''' <summary>
    ''' Gives the save menu item handed to ShowPopupDialog its text back; without one it does
    ''' nothing.
    ''' </summary>
    Private Sub RestoreBtnSave()
        If mnuSave Is Nothing Then Exit Sub
        mnuSave.Text = mnuSavePriorText
    End Sub

    ''' <summary>
    ''' Shows this lookup in place of tCallingGrid, for the value of tCallingCell, which the Yes
    ''' and Cancel paths then save to or leave alone. A V2 lookup (V2LookupItem given) shows the
    ''' v2BindingList the caller has already filled from that item; otherwise UserDv is shown and
    ''' searched through SysDv, a view of the same table sorted on the compared column. The row
    ''' nearest the seek value, the calling cell's text unless SeekValueOverride is given, becomes
    ''' current, and the lookup is left focused. tMnuSave, when given, reads "Yes" until
    ''' RestoreBtnSave.
    ''' </summary>
    Public Sub ShowPopupDialog(ByVal tCallingGrid As bsBaseDataGridClass, ByVal tCallingCell As DataGridCell, ByVal tMnuSave As MenuItem, ByVal UserDv As DataView, ByVal FldName As String, ByVal SeekValueOverride As String, ByVal SysDv As DataView, ByVal V2LookupItem As LookupListItem)

        Cursor.Current = Cursors.WaitCursor

        Me.CallingGrid = tCallingGrid
        Me.CallingCell = tCallingCell
        Me.PopUpView = UserDv
        grdLookupIniExpr = FldName
        txtGrdLookupSearchBuffer.Text = Nothing
        ' The flag is cleared first and set only when this call disables the panel.
        grdLookupRestoreInpPanelOnExit = False
        If InpPanel.Enabled Then
            InpPanel.Enabled = False
            grdLookupRestoreInpPanelOnExit = True
        End If
        mnuSave = tMnuSave
        If Not mnuSave Is Nothing Then
            mnuSavePriorText = mnuSave.Text
            mnuSave.Text = "Yes"
        End If
        CallingGrid.TextBox1.Visible = False
        CallingGrid.Visible = False
        Me.Visible = True

        ' The lookup takes its font from the calling grid, so both render text at the same size.
        Me.FontTemplate = CallingGrid.Font

        Dim CelTextOrg As String
        If V2LookupItem IsNot Nothing Then
            Try
                Me.DataSource = Me.v2BindingList

                ' No column is made narrower than 100 pixels, whether its width comes from a saved
                ' preference or from the proportional split.
                Dim minColWidthInPixels As Integer = 100
                Dim myts As New DataGridTableStyle
                Dim numcols, ofs As Integer
                numcols = v2BindingList.FileHelper.Columns.Count
                ofs = 0
                ' A grid bound to a list applies the table style whose MappingName equals the
                ' list's type name.
                myts.MappingName = Me.DataSource.GetType.Name
                If numcols > v2BindingList.FileHelper.MaxNumDisplayableColumns Then
                    numcols = v2BindingList.FileHelper.MaxNumDisplayableColumns
                End If

                For c As Integer = 0 To numcols - 1
                    Dim colStyle As New bsDataGridTextBoxColumn(Me)
                    Dim fldname_upcase As String = v2BindingList.FileHelper.Columns(c).FldName.ToUpper
                    colStyle.HeaderText = v2BindingList.FileHelper.Columns(c).Caption
                    ' Styles are bound by column position through generated names: Col00, Col01...
                    colStyle.MappingName = "Col" & Format(c, "00")
                    If gv.Preferences.ColumnWidthPreference.ContainsKey(fldname_upcase) Then
                        colStyle.Width = gv.Preferences.ColumnWidthPreference(fldname_upcase)
                    Else
                        colStyle.Width = Me.ClientSize.Width / v2BindingList.FileHelper.Columns.Count
                    End If
                    If colStyle.Width < minColWidthInPixels Then
                        colStyle.Width = minColWidthInPixels
                    End If
                    ofs += colStyle.Width + Me.DefaultGridLineWidth
                    myts.GridColumnStyles.Add(colStyle)
                Next

                ' Leftover space goes to the last styled column.
                If ofs < Me.AvailableColumnAreaWidth Then
                    Dim lastColStyle As DataGridColumnStyle = myts.GridColumnStyles.Item(numcols - 1)
                    lastColStyle.Width += Me.AvailableColumnAreaWidth - ofs
                End If
                Me.TableStyles.Clear()
                Me.TableStyles.Add(myts)
                Me.ColumnHeadersVisible = True
                Me.RowHeadersVisible = False
            Catch ex As Exception
                ' A layout failure is logged and shown, but the row is still sought and the lookup
                ' shown.
                Main.LogErr(ex)
                MsgBox(ex.Message)
            End Try

            ' The override goes upper-cased into the search buffer, but is sought with its own case.
            If SeekValueOverride Is Nothing Then
                CelTextOrg = CallingGrid.Item(CallingCell.RowNumber, CallingCell.ColumnNumber).ToString
            Else
                Me.txtGrdLookupSearchBuffer.Text = SeekValueOverride.ToUpper
                CelTextOrg = SeekValueOverride
            End If

            If v2BindingList.Count > 0 Then
                Dim ndx As Int32 = v2BindingList.BinarySearch(0, CelTextOrg, True)
                ' When the search returns -1, the lookup stays on its current row.
                If ndx > -1 Then
                    If Me.IsSelected(Me.CurrentRowIndex) Then Me.UnSelect(Me.CurrentRowIndex)
                    Me.CurrentRowIndex = ndx
                    Me.Select(ndx)
                    RefreshSearchbufVisibility()
                End If
            End If
        Else
            ' Clearing the source first makes the grid rebind even if the same view is passed
            ' again; the table style is then set against the new binding.
            Me.DataSource = Nothing
            Me.DataSource = UserDv
            grdLookupSetTableStyle()

            If SeekValueOverride Is Nothing Then
                CelTextOrg = CallingGrid.Item(CallingCell.RowNumber, CallingCell.ColumnNumber).ToString
            Else
                Me.txtGrdLookupSearchBuffer.Text = SeekValueOverride.ToUpper
                CelTextOrg = SeekValueOverride
            End If

            If UserDv.Count > 0 Then
                ' The compared field is the table column at the current cell's column number.
                Dim tbl As DataTable = grdDataTable(Me)
                Dim cmpFldname As String = tbl.Columns(Me.CurrentCell.ColumnNumber).ColumnName

                ' Starting at row 0 leaves the list at its top when nothing matches.
                Me.CurrentRowIndex = 0
                ' The prefix search runs on SysDv, which must be sorted ascending on cmpFldname.
                Dim ndx As Int32 = MyFind(SysDv, cmpFldname, CelTextOrg)

                If ndx >= 0 Then
                    Dim row As DataRow = SysDv(ndx).Row
                    ' The matched row's key is rebuilt from UserDv's sort columns, so UserDv.Find
                    ' locates the same record in the displayed order.
                    Dim sortcols() As String = UserDv.Sort.Split(","c)
                    Dim vals(sortcols.Length - 1) As Object
                    For c As Integer = 0 To sortcols.Length - 1
                        Dim colname As String = sortcols(c).Trim
                        If (colname.IndexOf(" ")) > 0 Then
                            colname = colname.Substring(0, colname.IndexOf(" "))  'get rid of the sort order (asc or desc)
                        End If
                        vals(c) = row(colname)
                    Next

                    Me.CurrentRowIndex = UserDv.Find(vals)
                End If
                Me.Refresh()
            End If
        End If

        Cursor.Current = Nothing

        ' Brought to the front, shown and focused, so key input lands in the lookup list.
        Me.BringToFront()
        Me.Visible = True
        Me.Focus()

    End Sub

#Region " !LOOK UP stuff "

    ''' <summary>
    ''' Prefix search over dv, which must be sorted ascending on FieldName. An empty view returns
    ''' -1, and a match on the first row returns 0 without further search. For example, with rows
    ''' A10, B20, C30 and D40 and a value of "C", Find_Item narrows 0..3 to 1..3, then to 1..2, and
    ''' returns 2. With no match, a nearby position is returned rather than -1.
    ''' </summary>
    Public Shadows Function MyFind(ByVal dv As DataView, _
                           ByVal FieldName As String, _
                           ByVal Value As String) As Integer

        Dim bot, top, lot As Integer
        Dim rv As DataRowView
        Dim lov As String
        Dim hiv As String

        lot = dv.Count - 1
        If lot < 0 Then Return -1

        ' We accept whatever value is passed - result undefined if not ordered
        bot = 0
        rv = dv(bot)
        lov = rv(FieldName).ToString

        If lov.StartsWith(Value) Then Return bot

        rv = dv(lot)
        hiv = rv(FieldName).ToString

        top = Find_Item(dv, FieldName, Value, lov, bot, hiv, lot)
        Return top

    End Function

    ''' <summary>
    ''' The Top arguments hold the lower index and the Bot arguments the higher one. Each call
    ''' halves the range, so recursion depth grows with log2 of the row count.
    ''' </summary>
    Public Shadows Function Find_Item(ByVal dv As DataView, _
                             ByVal FieldName As String, _
                             ByVal FieldValue As String, _
                             ByVal TopVal As String, ByVal TopOfs As Integer, _
                             ByVal BotVal As String, ByVal BotOfs As Integer) As Integer

        Dim mid, lth As Integer

        ' A single row is returned as is. With two adjacent rows, the lower one wins if it starts
        ' with the value; otherwise the upper index is returned without being checked.
        If BotOfs = TopOfs Then Return TopOfs
        If BotOfs - TopOfs = 1 Then
            If TopVal.StartsWith(FieldValue) Then Return TopOfs
            Return BotOfs
        End If
        mid = Int((BotOfs + TopOfs) / 2)

        ' Simple Name
        Dim rv As DataRowView = dv(mid)
        Dim mdv As String = rv(FieldName).ToString

        '--1/29/07 Changed to accomadate closed boards display
        'for the spikes.
        If FieldValue.Length < mdv.Length Then
            lth = FieldValue.Length
        Else
            lth = mdv.Length
        End If

        If FieldValue <= mdv.Substring(0, lth) Then _
            Return Find_Item(dv, FieldName, FieldValue, _
                               TopVal, TopOfs, mdv, mid)

        Return Find_Item(dv, FieldName, FieldValue, _
                           mdv, mid, BotVal, BotOfs)

    End Function


#End Region

    ''' <summary>
    ''' Always reports Yes without writing anything; the value reaches its destination through
    ''' CallingGrid.SaveToCell.
    ''' </summary>
    Public Overrides Function SaveToDataTable() As Microsoft.VisualBasic.MsgBoxResult
        Return MsgBoxResult.Yes
    End Function

    Public Overrides Function SaveToFile() As Microsoft.VisualBasic.MsgBoxResult
        Return MsgBoxResult.Yes
    End Function


    ''' <summary>
    ''' The empty override keeps the base class's popup closing from running for this grid.
    ''' </summary>
    Public Overrides Sub CloseAllPopups(ByVal DoSaveToCell As Boolean, ByVal Direction As Direction)
    End Sub


    ''' <summary>
    ''' Fires only if MouseUp has not stopped the timer within the double-click interval. Disabling
    ''' it first makes the tick one-shot. The menu opens at the current cell's top-left corner
    ''' rather than the tap point, and grdLookupIgnoreMouse keeps the Popup handler from hit-testing
    ''' again.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        System.Windows.Forms.Cursor.Current = Nothing
        Dim p As Rectangle = Me.GetCellBounds(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber)

        grdLookupIgnoreMouse = True
        Me.mnuPopup.Show(Me, p.Location)
        grdLookupIgnoreMouse = False

    End Sub
End Class
End Namespace
