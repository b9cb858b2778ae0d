Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form


    ' Index of currently selected row of input grid.
    '

    ' When user hits <enter> with a selected row in the lookup list, the lookup list is closed
    ' and setting this boolean determines whether or not the input panel is automatically
    ' re-enabled.
    '

    ''' <summary>
    ''' Takes one of two paths: a vBindingList built from V2LookupItem, or the UserDv DataView
    ''' searched through SysDv. Either way it hides the input grid, lays out the lookup grid, moves
    ''' to the row nearest the seek value, and leaves the lookup grid focused.
    ''' </summary>
    Public Sub ShowPopupDialog(ByVal UserDv As DataView, ByVal SysDv As DataView, ByVal FldName As String, ByVal SeekValueOverride As String, ByVal V2LookupItem As LookupListItem)

        ' Every exit path resets Cursor.Current to Nothing, including the fallback and the
        ' empty-list returns.
        Cursor.Current = Cursors.WaitCursor

        ' This emptiness check runs before any form state changes, so gv.grdLookupActive and the
        ' input panel stay untouched when the method falls back to the text box.
        If V2LookupItem IsNot Nothing Then
            v2BindingList = New vBindingList(V2LookupItem)
            If v2BindingList.Count <= 0 Then
                Cursor.Current = Nothing
                bsMsgBox(Me, 718, "There is no data in the lookup list.")
                Dim cellBounds As Rectangle = CalcPopupEditBounds(grdInput.GetCellBounds(grdEditRow, 1))
                ShowPopupTextBox(cellBounds, SeekValueOverride)
                Exit Sub
            End If
        End If

        ' The remaining steps switch the form into lookup mode.
        gv.grdLookupActive = True
        txtGrdLookupSearchBuffer.Text = Nothing
        ' The flag is cleared first and set only when this call disables the panel, so closing the
        ' list re-enables only what this call turned off.
        grdLookupRestoreInpPanelOnExit = False

        If InpPanelInput.Enabled Then
            InpPanelInput.Enabled = False
            grdLookupRestoreInpPanelOnExit = True
        End If
        TextBox1.Visible = False
        grdInput.Visible = False
        grdLookup.Visible = True
        mnuInputSave.Text = "Yes"

        ' The lookup grid takes its font from the input grid, so both grids render text at the
        ' same size.
        grdLookup.FontTemplate = grdInput.Font

        Dim uDv As DataView = UserDv
        grdLookupIniExpr = FldName

        Dim CelTextOrg As String
        If V2LookupItem IsNot Nothing Then
            If v2BindingList.Count <= 0 Then
                Cursor.Current = Nothing
                grdLookup.Visible = False
                bsMsgBox(Me, 720, "There is no data in the lookup list.")
                Exit Sub
            End If
            Try
                grdLookup.DataSource = v2BindingList

                ' No column is made narrower than 100 pixels, whether its width comes from a saved
                ' preference or from the proportional split.
                Dim minColWidthInPixels As Integer = 100
                Dim myts As New DataGridTableStyle
                Dim numcols, ofs As Integer
                numcols = v2BindingList.FileHelper.Columns.Count
                ofs = 0
                ' A DataGrid bound to a list applies a table style whose MappingName equals the
                ' list's type name, so this name is taken from the data source's runtime type.
                myts.MappingName = grdLookup.DataSource.GetType.Name
                ' Only the first MaxNumDisplayableColumns columns get styles; columns beyond that
                ' cap are not shown.
                If numcols > v2BindingList.FileHelper.MaxNumDisplayableColumns Then
                    numcols = v2BindingList.FileHelper.MaxNumDisplayableColumns
                End If

                For c As Integer = 0 To numcols - 1
                    Dim colStyle As New bsDataGridTextBoxColumn(grdLookup)
                    Dim fldname_upcase As String = v2BindingList.FileHelper.Columns(c).FldName.ToUpper
                    colStyle.HeaderText = v2BindingList.FileHelper.Columns(c).Caption
                    ' Styles are bound by column position through generated names, so for c = 3
                    ' the mapping name is Col03.
                    colStyle.MappingName = "Col" & Format(c, "00")

                    ' Some columns are stored in the user's preference;  Others get percentage widths.
                    '
                    If gv.Preferences.ColumnWidthPreference.ContainsKey(fldname_upcase) Then
                        ' Saved widths are keyed by the upper-cased field name, so a preference
                        ' matches regardless of the field name's case.
                        colStyle.Width = gv.Preferences.ColumnWidthPreference(fldname_upcase)
                    Else
                        ' Set proportionally.
                        colStyle.Width = grdLookup.ClientSize.Width / v2BindingList.FileHelper.Columns.Count
                    End If
                    ' The proportional split divides by the total column count, not the capped
                    ' one. For example, 480 pixels over 7 columns gives about 69, which is then
                    ' raised to 100 here.
                    If colStyle.Width < minColWidthInPixels Then
                        colStyle.Width = minColWidthInPixels
                    End If
                    ' Each column adds its width plus one grid line to the running total, which is
                    ' compared against the available area after the loop.
                    ofs += colStyle.Width + grdLookup.DefaultGridLineWidth
                    myts.GridColumnStyles.Add(colStyle)
                Next

                ' Leftover space goes to the last styled column. For example, with an available
                ' width of 460, two 100-pixel columns and 1-pixel lines, ofs is 202 and the last
                ' column grows by 258 to 358.
                If ofs < grdLookup.AvailableColumnAreaWidth Then
                    Dim lastColStyle As DataGridColumnStyle = myts.GridColumnStyles.Item(numcols - 1)
                    lastColStyle.Width += grdLookup.AvailableColumnAreaWidth - ofs
                End If
                ' Clearing first leaves the new style as the only one the grid can pick up.
                grdLookup.TableStyles.Clear()
                grdLookup.TableStyles.Add(myts)
                grdLookup.ColumnHeadersVisible = True
                grdLookup.RowHeadersVisible = False
            Catch ex As Exception
                ' A layout failure is logged and shown, but the method still seeks the row and
                ' shows the grid.
                LogErr(ex)
                MsgBox(ex.Message)
            End Try

            ' The seek value is the edited row's column 1 text unless an override is given. The
            ' override goes upper-cased into the search buffer, but it is searched for with its
            ' own case.
            If SeekValueOverride Is Nothing Then
                CelTextOrg = grdInput.Item(grdEditRow, 1).ToString
            Else
                Me.txtGrdLookupSearchBuffer.Text = SeekValueOverride.ToUpper
                CelTextOrg = SeekValueOverride
            End If

            ' Binding:
            '
            If v2BindingList.Count > 0 Then
                ' Find() for the current row in the cmp dataview
                Dim ndx As Int32 = v2BindingList.BinarySearch(0, CelTextOrg, True)
                ' When the search returns -1, the grid stays on its current row.
                If ndx > -1 Then
                    ' The old highlight is removed before moving so that only the matched row
                    ' appears selected.
                    If grdLookup.IsSelected(grdLookup.CurrentRowIndex) Then grdLookup.UnSelect(grdLookup.CurrentRowIndex)
                    grdLookup.CurrentRowIndex = ndx
                    grdLookup.Select(ndx)
                    RefreshSearchbufVisibility()
                End If
            End If
        Else
            '-------------------------------------------------------------------------------------------------
            ' 
            ' Fill the lookup list's grid.
            '
            ' Old comment:
            '
            ' It appears that the IEnumerator for the datasource uses the current grid sort order to pick
            ' the enumerator.  This means for example that if you are using a datagridtableview bound to a 
            ' dataview of a datatable, and the grid sort order is set to the last column, the GetEnumerator()
            ' function of the dataview returns the grid rows in the grid-sorted order rather than the row order 
            ' of the dataview. 
            '
            ' This can cause unexpected results when you use the CurrencyManager.Position property to access
            ' the dataview rows; specifically the cm.position is an offset into the dataview rows, but the 
            ' order used by cm.position is the grid sort order, not the dataview sort order!
            '
            ' The practical effect of this is that if the grid sort order does not match the dataview sort order,
            ' functions like dv.Find() or dv.GetItemProperties() will return bogus results, because the 
            ' Currency manager will always return the FIRST rowindex if dvsort does not = gridsort.
            '
            ' Setting the order of the datasource (whether table or dataview) to the grid sort order,
            ' and the finding the index of cm.Current results in the correct value; However, the object 
            ' referenced by the index CANNOT be used to retrieve a PropertyDescriptor, since that process uses 
            ' the GetEnumerator() function which creates a new sort-ordered list from the datasource.
            '
            ' The only work-around is to set the datasource sort order = grid sort order BEFORE using the 
            ' datasource itself to bind to ANY other controls (or use dv.GetItemProperties()).
            '
            ' -------------------------------------------------------------------------------------------------

            grdLookup.DataSource = Nothing
            ' Clearing the source first makes the grid rebind even if the same DataView is passed
            ' again. The table style is then set against the new binding.
            grdLookup.DataSource = uDv
            grdLookupSetTableStyle()

            If SeekValueOverride Is Nothing Then
                CelTextOrg = grdInput.Item(grdEditRow, 1).ToString
            Else
                Me.txtGrdLookupSearchBuffer.Text = SeekValueOverride.ToUpper
                CelTextOrg = SeekValueOverride
            End If

            '--------------------------------------------------------------------------------
            '   Find() for the current row in the cmp dataview
            '--------------------------------------------------------------------------------
            '
            If uDv.Count > 0 Then
                ' The compare field is the table column at the current cell's column number, so
                ' the grid's column order must match the table's.
                Dim tbl As DataTable = grdLookupDataTable()
                Dim cmpFldname As String = tbl.Columns(grdLookup.CurrentCell.ColumnNumber).ColumnName

                ' Starting at row 0 leaves the list at its top when no match is found.
                grdLookup.CurrentRowIndex = 0
                ' The prefix search runs on SysDv, not on the displayed view, so SysDv must be
                ' sorted ascending on cmpFldname for the bisection to narrow correctly.
                Dim ndx As Int32 = MyFind(SysDv, cmpFldname, CelTextOrg)

                If ndx >= 0 Then
                    Dim rowv As DataRowView = SysDv(ndx)
                    Dim row As DataRow = rowv.Row
                    ' The matched row's key is rebuilt from UserDv's sort columns so that
                    ' UserDv.Find can locate the same record in the displayed order. For example,
                    ' "NAME DESC,ID" yields the columns NAME and ID.
                    Dim sortcols() As String = UserDv.Sort.Split(","c)
                    Dim vals(sortcols.Length - 1) As Object
                    For c As Integer = 0 To sortcols.Length - 1
                        Dim colname As String = sortcols(c).Trim()
                        If (colname.IndexOf(" ")) > 0 Then
                            colname = colname.Substring(0, colname.IndexOf(" "))  'get rid of the sort order (asc or desc)
                        End If
                        vals(c) = row(colname)
                    Next

                    grdLookup.CurrentRowIndex = UserDv.Find(vals)
                End If
                grdLookup.Refresh()
            End If
        End If

        Cursor.Current = Nothing

        ' This definitely gets the user back to the lookup list.
        ' Appears that for some reason the datagrid focus was going back to the input grid.
        '-----------------------------------------------------------------------------------
        grdLookup.BringToFront()
        ' The grid is made visible again and focused so that key input lands in the lookup list.
        grdLookup.Visible = True
        grdLookup.Focus()

    End Sub

    ''' <summary>
    ''' Recursively halves the range TopOfs..BotOfs of a view sorted on FieldName until its ends
    ''' meet or are adjacent. When they are adjacent, it returns BotOfs without checking it, so the
    ''' result is the closest position rather than a guaranteed match.
    ''' </summary>
    Function Find_Item(ByVal dv As DataView, ByVal FieldName As String, ByVal FieldValue As String, ByVal TopVal As String, ByVal TopOfs As Int32, ByVal BotVal As String, ByVal BotOfs As Int32) As Int32

        ' Case:  Top/Bottom offsets are the same
        '
        If BotOfs = TopOfs Then
            Return TopOfs
        End If

        ' Case:  Offsets differ by 1 (There may still be a match)
        '
        If BotOfs - TopOfs = 1 Then
            If TopVal.StartsWith(FieldValue) Then
                Return TopOfs
            Else
                Return BotOfs
            End If
        End If

        ' Case:  Set a new split offset and recurse
        '
        Dim SplitOfs As Int32
        ' Int floors the midpoint; for example, TopOfs 0 and BotOfs 9 give a split of 4.
        SplitOfs = Int(((BotOfs) + TopOfs) / 2)
        Dim RowView As System.Data.DataRowView
        RowView = dv.Item(SplitOfs)
        Dim SplitVal As String
        SplitVal = RowView.Item(FieldName).ToString

        Dim sLen As Int32
        ' The split value is cut to the search value's length so that only the prefix takes part
        ' in the comparison, and Substring never runs past the end of either string.
        If FieldValue.Length < SplitVal.Length Then
            sLen = FieldValue.Length
        Else
            sLen = SplitVal.Length
        End If

        ' When the search value is less than or equal to the prefix, the search keeps the upper
        ' half, which moves it toward the first row with that prefix. For example, "AB" against
        ' "ABC" compares equal to "AB" and goes up, while "ABD" against "AB" goes down.
        Select Case FieldValue
            Case Is <= SplitVal.Substring(0, sLen)
                Return Find_Item(dv, FieldName, FieldValue, TopVal, TopOfs, SplitVal, SplitOfs)
            Case Else
                Return Find_Item(dv, FieldName, FieldValue, SplitVal, SplitOfs, BotVal, BotOfs)
        End Select
    End Function


    ' Finds the row index in the dataview where the selected field begins with the searchval

    Function MyFind(ByVal dv As DataView, ByVal FieldName As String, ByVal Value As String) As Int32
        ' Returns -1 only for an empty view; otherwise the result is always a valid row index.
        Dim RowCt, TopOfs, BotOfs As Int32

        RowCt = dv.Count
        BotOfs = RowCt - 1
        If BotOfs < 0 Then Return -1

        TopOfs = 0
        Dim RowView As System.Data.DataRowView
        RowView = dv.Item(TopOfs)
        Dim TopColVal As String
        TopColVal = RowView.Item(FieldName).ToString

        Dim Rc As Int32

        ' Case:  The first row already starts with the search value
        If TopColVal.StartsWith(Value) Then
            Rc = TopOfs
        Else
            RowView = dv.Item(BotOfs)
            Dim BotColVal As String
            BotColVal = RowView.Item(FieldName).ToString
            Rc = Find_Item(dv, FieldName, Value, TopColVal, TopOfs, BotColVal, BotOfs)
        End If

        Return Rc
    End Function

    ''' <summary>
    ''' Places TextBox1 over the given cell and fills it with either the cell's current text or
    ''' IniStr.
    ''' </summary>
    Public Sub ShowPopupTextBox(ByVal CellBounds As Rectangle, ByVal IniStr As String)
        Dim CelRect As Rectangle = New Rectangle(CellBounds.X, CellBounds.Y, CellBounds.Width, CellBounds.Height)
        TextBox1.Bounds = CelRect
        If IniStr Is Nothing Then
            TextBox1.Text = grdInput.Item(grdEditRow, 1).ToString
        Else
            TextBox1.Text = IniStr
        End If

        ' A bold copy of the grid's font is created only when the text box's font differs, which
        ' avoids allocating a new Font on every call.
        If TextBox1.Font.Name = grdInput.Font.Name And TextBox1.Font.Style = FontStyle.Bold And TextBox1.Font.Size = grdInput.Font.Size Then
        Else
            TextBox1.Font = New Font(grdInput.Font.Name, grdInput.Font.Size, FontStyle.Bold)
        End If
        If TextBox1.Visible = False Then TextBox1.Visible = True
        ' Focus passes through the input grid before reaching the text box, and only when the text
        ' box doesn't already have focus.
        If TextBox1.Focused = False Then
            grdInput.Focus()
            TextBox1.Focus()
        End If
        ' With an initial string, the caret is placed after its last character so that typing
        ' appends to it.
        If Not IniStr Is Nothing Then TextBox1.SelectionStart = IniStr.Length
    End Sub

    ''' <summary>
    ''' Clears the selection highlight on both the edited row and the grid's current row, since
    ''' these can differ.
    ''' </summary>
    Public Sub UnselectRows()

        Dim ndx As Int32 = Me.grdEditRow

        ' grdEditRow is checked against the row count so that IsSelected is only asked about an
        ' existing row.
        If ndx > -1 _
        AndAlso ndx < NumInputRows() _
        AndAlso grdInput.IsSelected(ndx) Then
            grdInput.UnSelect(ndx)
        End If

        ndx = grdInput.CurrentRowIndex
        If ndx > -1 AndAlso grdInput.IsSelected(ndx) Then
            grdInput.UnSelect(ndx)
        End If
    End Sub


#Region " Windows Form Designer generated code "

#End Region


End Class
End Namespace
