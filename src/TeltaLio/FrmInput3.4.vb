Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' LoadRow rewrites this label for every record, showing Tag, Take or Unknown followed by
    ''' either the row number or the new-entry wording.
    ''' </summary>
    Public WithEvents lbTagTake As System.Windows.Forms.Label
    ''' <summary>
    ''' grdLookupMyFind drops the last character of this buffer when nothing matches.
    ''' RefreshSearchbufVisibility hides the buffer whenever it is empty or the lookup grid is
    ''' hidden.
    ''' </summary>
    Public WithEvents txtGrdLookupSearchBuffer As System.Windows.Forms.TextBox

#Region " Private Copy of Global Variables "
#End Region

#Region " Module level globals "
    ' ****************************************************************************
    ' ***  Module Globals
    ' ****************************************************************************
#End Region

#Region " Sort and search "
    ' ****************************************************************************
    ' ***  Sort/Search methods
    ' ****************************************************************************
    Public Function grdLookupDataView() As DataView
        ' When the grid is bound to anything other than a DataTable or DataView, grdLookupDvt
        ' returns Nothing, and CType then yields Nothing here instead of failing.
        Dim dv As DataView = CType(grdLookupDvt(True), DataView)
        Return dv
    End Function
    Public Function grdLookupDataTable() As DataTable
        Dim dt As DataTable = CType(grdLookupDvt(False), DataTable)
        Return dt
    End Function
    ''' <summary>
    ''' Resolves the lookup grid's source into both forms: a bound DataTable also yields its
    ''' DefaultView, and a bound DataView also yields its Table. ReturnView chooses which of the two
    ''' comes back.
    ''' </summary>
    Public Function grdLookupDvt(ByVal ReturnView As Boolean) As Object
        Dim dv As DataView
        Dim dt As DataTable
        ' Matches on the exact type name, so a subclass of DataTable or DataView, or a
        ' vBindingList, falls to Case Else and gets Nothing.
        Select Case grdLookup.DataSource.GetType.ToString
            Case "System.Data.DataTable"
                dt = CType(grdLookup.DataSource, DataTable)
                dv = dt.DefaultView
            Case "System.Data.DataView"
                dv = CType(grdLookup.DataSource, DataView)
                dt = dv.Table
            Case Else
                Return Nothing
        End Select
        If ReturnView Then
            Return dv
        Else
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Moves the lookup grid's selection to the first row whose current-column value starts with
    ''' WhatToFind. The result shows in the grid selection and the search buffer, not in a returned
    ''' row number.
    ''' </summary>
    Public Function grdLookupMyFind(ByVal WhatToFind As String) As Integer
        Dim dt As DataTable
        Dim ColumnName As String
        Dim key As Integer = -1
        Dim ArrayValue As String
        Dim Reload As Boolean = False
        Dim Retry As Boolean = True
        ' An empty search string makes the LIKE pattern a bare *, which matches any non-null
        ' value.
        If WhatToFind Is Nothing Then WhatToFind = ""
        Dim dv As DataView
        '' If the grid being filled from a v2BindingList (most likely tag or take list), then 
        ''   - use v2BindingList.BinarySearch (C# code)
        '' Otherwise use datatable/dataview
        If TypeOf grdLookup.DataSource Is vBindingList Then
            If v2BindingList Is Nothing Then
                key = -1
            Else
                ' Searches the lookup grid's current column, and the result is used directly as
                ' the grid row index, with -1 meaning not found.
                key = v2BindingList.BinarySearch(grdLookup.CurrentCell.ColumnNumber, WhatToFind, True)
            End If
        Else
            dt = grdLookupDataTable()
            ColumnName = dt.Columns.Item(grdLookup.CurrentCell.ColumnNumber).ColumnName
            ' A temporary view filters the current column by prefix and sorts on that column, so
            ' item 0 is the lowest matching value. Single quotes are doubled; for example, O'B on
            ' column NAME gives NAME like 'O''B*'.
            dv = New DataView(dt, ColumnName & " like '" & WhatToFind.Replace("'", "''") & "*'", ColumnName, DataViewRowState.CurrentRows)
            If dv.Count > 0 Then
                ArrayValue = dv.Item(0)(ColumnName).ToString
                ' The filtered view's order differs from the grid's, so grdLookupResort seeks this
                ' value by column. It then reports where that row sits in the grid's own view once
                ' the original sort is back.
                key = grdLookupResort(ArrayValue, ColumnName, Nothing)
            End If
            dv.Dispose()
            dv = Nothing
        End If
        ' key is a row index in the grid's view; the previous highlight is removed first so only
        ' the found row appears selected.
        If key > -1 Then
            If grdLookup.CurrentRowIndex > -1 Then
                If grdLookup.IsSelected(grdLookup.CurrentRowIndex) Then
                    grdLookup.UnSelect(grdLookup.CurrentRowIndex)
                End If
            End If
            grdLookup.CurrentRowIndex = key
            grdLookup.Select(key)
            grdLookup.Refresh()
        Else
            ' On a miss the buffer loses its last character; for example, SMX becomes SM.
            If txtGrdLookupSearchBuffer.Text = Nothing Then
                ' no-change
            Else
                ' Using Length as a condition is true for any nonzero length, so Substring is
                ' never asked for a negative length.
                If txtGrdLookupSearchBuffer.Text.Length Then
                    txtGrdLookupSearchBuffer.Text = txtGrdLookupSearchBuffer.Text.Substring(0, txtGrdLookupSearchBuffer.Text.Length - 1)
                End If
            End If
        End If

        ' Runs after every search, so the buffer follows the newly current cell or disappears once
        ' it is emptied.
        RefreshSearchbufVisibility()
    End Function
    ''' <summary>
    ''' Rebuilds grdLookup's single table style from the bound table's columns. Each column gets an
    ''' equal share of the grid width unless a saved width preference exists.
    ''' </summary>
    Public Sub grdLookupSetTableStyle()
        Dim dc As bsDataGridTextBoxColumn
        Dim dt As DataTable = grdLookupDataTable()
        If dt Is Nothing Then Exit Sub
        ' Passing True forces a full garbage collection before the old styles are dropped and new
        ' column objects are created.
        GC.GetTotalMemory(True)
        grdLookup.TableStyles.Clear()
        ' After Clear this test is always true, so the style is rebuilt on every call.
        If Not grdLookup.TableStyles.Contains(dt.TableName) Then
            ' Create a new DataGridTableStyle and set 
            ' the MappingName to the DataTable name.
            Dim ts1 As New DataGridTableStyle
            ' The DataGrid applies a table style only when its MappingName matches the bound
            ' list's name, which is why the table name is used.
            ts1.MappingName = dt.TableName

            Dim i As Integer
            ' determine column width so that the alphasearch textbox is roughly centered
            Dim NewColumnWidth As Integer
            If dt.Columns.Count < 1 Then
                NewColumnWidth = grdLookup.Width
            Else
                ' Example: a 240-pixel-wide grid with 3 columns gives 80 pixels per column. The
                ' zero-column branch only avoids dividing by zero.
                NewColumnWidth = CType(grdLookup.Width / dt.Columns.Count, Integer)
            End If
            For i = 0 To dt.Columns.Count - 1
                dc = New bsDataGridTextBoxColumn(grdLookup)
                dc.MappingName = dt.Columns(i).ColumnName
                dc.HeaderText = dt.Columns(i).Caption
                ' A column narrower than the equal share is widened to it, and any column is
                ' capped at the grid width.
                If dc.Width < NewColumnWidth Then dc.Width = NewColumnWidth
                If dc.Width > grdLookup.Width Then dc.Width = grdLookup.Width

                ' get preferred column width
                If TypeOf grdLookup.DataSource Is vBindingList Then
                    ' Preference keys are compared in upper case, and a matching entry replaces
                    ' the computed width, even one wider than the grid.
                    If Main.gv.Preferences.ColumnWidthPreference.ContainsKey(v2BindingList.FileHelper.Columns(i).FldName.ToUpper) Then
                        dc.Width = Main.gv.Preferences.ColumnWidthPreference.Item(v2BindingList.FileHelper.Columns(i).FldName.ToUpper)
                    End If
                Else
                    If Main.gv.Preferences.ColumnWidthPreference.ContainsKey(dc.MappingName.ToUpper) Then
                        dc.Width = Main.gv.Preferences.ColumnWidthPreference.Item(dc.MappingName.ToUpper)
                    End If
                End If
                ts1.GridColumnStyles.Add(dc)
                dc = Nothing
            Next

            ' Add the DataGridTableStyle instance to 
            ' the DataGridTableStylescollection.
            grdLookup.TableStyles.Add(ts1)
            ts1 = Nothing
        End If
        dt.Dispose()
    End Sub
    ''' <summary>
    ''' Optionally seeks a row by value in one column and optionally changes the sort. It then puts
    ''' the current cell back on the seeked row, or on the row that was current before, and returns
    ''' that row's view index, or -1.
    ''' </summary>
    Public Function grdLookupResort(ByVal SeekValue As String, ByVal SeekExpr As String, ByVal NewSort As String) As Integer
        Dim dv As DataView
        Dim dr As DataRow
        Dim drFoundIndex As Integer
        Dim keepview As Boolean

        ' Works on the view the grid actually displays: a bound table's DefaultView or the bound
        ' DataView itself. Any other source returns -1 immediately.
        Select Case grdLookup.DataSource.GetType.ToString
            Case "System.Data.DataTable"
                dv = CType(grdLookup.DataSource, DataTable).DefaultView

                keepview = False
            Case "System.Data.DataView"
                dv = CType(grdLookup.DataSource, DataView)
                keepview = True
            Case Else
                Return -1
        End Select
        Dim save_Sort As String = dv.Sort
        ' Upper-cased so that the comparisons with NewSort below, which is also upper-cased,
        ' ignore case.
        If Not (save_Sort Is Nothing) Then save_Sort = UCase(save_Sort)

        Dim dgc As DataGridCell
        dgc = grdLookup.CurrentCell

        ' keep track of current position in data table
        Dim DataRowColumn As Integer = dgc.ColumnNumber
        ' The DataRow itself is remembered, not its position, because re-sorting moves positions;
        ' this needs the grid to have a valid current row.
        Dim DataRowToFind As DataRow = dv.Item(grdLookup.CurrentRowIndex).Row

        ' Returns -1 if not found, else the index into the dataview
        If SeekValue Is Nothing Or SeekExpr Is Nothing Then
            ' Sort only, nothing to seek
        Else

            ' DataView.Find searches on the Sort keys, so the view is first sorted by the seek
            ' column alone.
            dv.Sort = SeekExpr
            drFoundIndex = dv.Find(SeekValue)
            If drFoundIndex >= 0 Then
                ' row found, use this to set current position after dataview sort is applied below
                DataRowToFind = dv.Item(drFoundIndex).Row
            Else
                ' row not found.  for now use original current row.
            End If
        End If

        ' special logic for selecting a new sort, if only a column is given
        If NewSort Is Nothing Then
            ' restore the original sort, if the seek changed it
            If UCase(LTrim(RTrim(save_Sort))) = UCase(LTrim(RTrim(dv.Sort))) Then
                ' unchanged
            Else
                ' With no new sort requested, the seek-only sort is undone so the order the user
                ' sees does not change.
                dv.Sort = save_Sort
            End If
        Else

            NewSort = NewSort.ToUpper
            ' get current sort
            ' - if same sort, add/flip direction
            ' - if different sort, add as most significant sort
            Dim sorts() As String = Nothing
            If Not String.IsNullOrEmpty(save_Sort) Then sorts = Split(save_Sort, ",", , CompareMethod.Text)
            If Not (sorts Is Nothing) Then
                If sorts.Length > 0 Then
                    If NewSort = sorts(0) Then
                        ' if new sort col is same as most significant sort, then flip sort direction
                        sorts(0) = sorts(0) & " DESC"
                    ElseIf NewSort & " DESC" = sorts(0) Then
                        ' if new sort col is opposite of most significant sort, then flip sort direction
                        sorts(0) = NewSort
                    Else
                        ' push the new sort onto array
                        ReDim Preserve sorts(sorts.Length)
                        ' shift everything down
                        For idx As Integer = sorts.Length - 1 To 1 Step -1
                            ' Shifts each key one slot down to free slot 0 for the new key.
                            sorts(idx) = sorts(idx - 1)
                        Next
                        sorts(0) = NewSort

                        ' No more than four keys are kept, and the fourth slot is overwritten with
                        ' the table's first column. For example, A,B,C plus D becomes D,A,B
                        ' followed by the first column name.
                        If sorts.Length >= 4 Then
                            ReDim Preserve sorts(3)
                            sorts(3) = dv.Table.Columns(0).ColumnName.ToUpper
                        End If
                    End If
                    ' The rebuilt list replaces NewSort so that the single assignment below
                    ' applies it.
                    NewSort = Join(sorts, ",")
                End If
            End If
            dv.Sort = NewSort

        End If

        ' put focus on same row as when are dude started the sort
        Dim newrow As Integer = -1
        Dim i As Integer
        ' A linear scan finds the remembered row's new position, costing one pass over the view
        ' per call.
        For i = 0 To dv.Count - 1
            ' only way to compare data rows.  Views return new "row" with each request to the view, so it no equals operator.
            dr = dv.Item(i).Row
            ' DataRow.Equals compares references, which works because every DataRowView taken from
            ' the view points at the same underlying DataRow.
            If dr.Equals(DataRowToFind) Then
                ' Keeps the column the user was on. If the row is no longer in the view, no cell
                ' is set and -1 is returned.
                grdLookup.CurrentCell = New DataGridCell(i, DataRowColumn)
                newrow = i
                Exit For
            End If
        Next

        grdLookup.Refresh()

        ' return focus to calling world
        Return newrow

    End Function
#End Region

#Region " Load/save/present existing row as needed for "
    ' ****************************************************************************
    ' ***  construct dtInput, holds cells that are part of 1 row
    Public Sub LoadRow(ByVal RowNumber As Integer, ByVal ForceEmptyValues As Boolean, ByVal ForcedValuesAreBlanks As Boolean)
        ' Fills dtInput with one row per field of bsReaderFields and binds the grid to the tag
        ' view, the take view, or all fields. RowNumber is a bsTransaView position, negative for a
        ' new entry. ForceEmptyValues treats an existing record like a new one, and
        ' ForcedValuesAreBlanks then blanks every value instead of using defaults or prior values.
        Dim q, n, l As String
        Dim fldname As String
        Dim fldnum As Integer
        Dim drNew As DataRow
        Dim newvalue, defvalue, luname, caption, gridcaption, sigflag, signatures, sigmk, rxpattern, rxreplace As String

        ' get defaults
        sigflag = "N"       ' no signature required unless explicitly set in settings
        signatures = ""     ' no signature captured yet
        sigmk = "N"         ' no markup of signature yet, so don't show it

        ' save which row is being worked with, so form can pass appropriate values to dude and lookups
        RowBeingEdited = RowNumber
        ' Reset for every record; only the replacement check near the end can set it again.
        AssetNoToReplace = Nothing

        ' set Tag/Take/Z label on form
        ' - intended use is for user to select one, and have that value carry forward
        ' - but we change behavior when user selects add with value from prior row ("new"), so label should change
        Dim TagOrTake As GlobalVars.TagOrTakeType
        ' This decision selects both the block of field settings read below and the grid view
        ' bound at the end.
        TagOrTake = WhatIsTagTake(RowNumber)
        Select Case TagOrTake
            Case GlobalVars.TagOrTakeType.Tag
                If RowNumber < 0 Then
                    lbTagTake.Text = "Tag (New Asset)"
                Else
                    lbTagTake.Text = "Tag (" & RowNumber & ")"
                End If
            Case GlobalVars.TagOrTakeType.Take
                If RowNumber < 0 Then
                    lbTagTake.Text = "Take (Reinventory)"
                Else
                    lbTagTake.Text = "Take (" & RowNumber & ")"
                End If
            Case GlobalVars.TagOrTakeType.Unknown
                If RowNumber < 0 Then
                    lbTagTake.Text = "Unknown (New Entry)"
                Else
                    lbTagTake.Text = "Unknown (" & RowNumber & ")"
                End If
        End Select

        lbTagTake.Refresh()

        ' Column count can change due to receipt of new data fields from server, so go thru bsReaderFields
        ' rather than dtinput
        Dim isTag, isTake As Boolean
        Dim TagLookupThenFocus, TagEntry, TakeEntry, TagFldOrder, TakeFldOrder As Integer
        ' Unbinding means the grid is not attached to dtInput while its rows are deleted and
        ' re-added; it is rebound to one of the views at the end.
        grdInput.DataSource = Nothing

        ' clear out grid and tag/take dataviews.  leave column names unchanged.
        Dim dr As DataRow
        For Each dr In dtInput.Rows
            dr.Delete()
        Next
        ' Delete only marks rows, and AcceptChanges removes them. The table is then empty, so each
        ' field normally adds one row and row fldnum corresponds to field fldnum.
        dtInput.AcceptChanges()
        ' get rid of dataviews, just clear them
        If Not (dvTagView Is Nothing) Then dvTagView.Dispose()
        If Not (dvTakeView Is Nothing) Then dvTakeView.Dispose()
        dvTagView = Nothing
        dvTakeView = Nothing
        Dim qs, ItemStr As String
        Dim i As Integer
        ' Each column of bsReaderFields is a field, and its rows hold that field's settings. Take
        ' settings sit exactly 13 rows below the matching Tag settings, for example 1 and 14, 6
        ' and 19, 12 and 25.
        For fldnum = 0 To Main.gv.bsReaderFields.Columns.Count - 1
            Try
                fldname = Main.gv.bsReaderFields.Columns(fldnum).ColumnName
                ' get parms for existing field
                isTag = IsRightType(0, fldname)
                isTake = IsRightType(13, fldname)
                TagLookupThenFocus = FldIntValue_BsReaderFields(6, fldname)
                TagEntry = FldIntValue_BsReaderFields(6, fldname)
                TakeEntry = FldIntValue_BsReaderFields(19, fldname)
                TagFldOrder = FldIntValue_BsReaderFields(7, fldname)
                TakeFldOrder = FldIntValue_BsReaderFields(20, fldname)

                ' Only Take uses the second block of settings; Tag and Unknown both read the first
                ' block.
                If TagOrTake = GlobalVars.TagOrTakeType.Take Then
                    n = Main.gv.bsReaderFields.Rows(14)(fldname).ToString
                    caption = Main.gv.bsReaderFields.Rows(16)(fldname).ToString
                    q = Main.gv.bsReaderFields.Rows(15)(fldname).ToString
                    defvalue = Main.gv.bsReaderFields.Rows(17)(fldname).ToString
                    luname = Main.gv.bsReaderFields.Rows(18)(fldname).ToString
                    qs = Main.gv.bsReaderFields.Rows(21)(fldname).ToString
                    sigflag = Main.gv.bsReaderFields.Rows(23)(fldname).ToString
                    signatures = Main.gv.bsReaderFields.Rows(24)(fldname).ToString
                    sigmk = Main.gv.bsReaderFields.Rows(25)(fldname).ToString
                Else
                    n = Main.gv.bsReaderFields.Rows(1)(fldname).ToString
                    caption = Main.gv.bsReaderFields.Rows(3)(fldname).ToString
                    q = Main.gv.bsReaderFields.Rows(2)(fldname).ToString
                    defvalue = Main.gv.bsReaderFields.Rows(4)(fldname).ToString
                    luname = Main.gv.bsReaderFields.Rows(5)(fldname).ToString
                    qs = Main.gv.bsReaderFields.Rows(8)(fldname).ToString
                    sigflag = Main.gv.bsReaderFields.Rows(10)(fldname).ToString
                    signatures = Main.gv.bsReaderFields.Rows(11)(fldname).ToString
                    sigmk = Main.gv.bsReaderFields.Rows(12)(fldname).ToString
                End If
                gridcaption = caption

                ' determine rxpattern, which is before "-->" if exists, rxreplace, which is after the '-->'
                If qs.Length > 0 Then
                    ItemStr = "-->"
                    Dim loc As Int32 = qs.IndexOf(ItemStr)
                    If loc >= 0 Then
                        rxpattern = qs.Substring(0, loc)
                        rxreplace = qs.Substring(loc + ItemStr.Length)
                    Else
                        rxpattern = qs
                        rxreplace = ""
                    End If
                Else
                    rxpattern = ""
                    rxreplace = ""
                End If

                ' use defaults in case not set
                If String.IsNullOrEmpty(sigflag) Then sigflag = "N"     ' no signature ever, form won't capture it
                If String.IsNullOrEmpty(signatures) Then signatures = ""    ' if one captured, keep it
                If String.IsNullOrEmpty(sigmk) Then sigmk = "N"

                ' remove any signature that is not in signatures
                If Not String.IsNullOrEmpty(signatures) Then
                    signatures = SignatureClass.FindSignatureStrokesInXml(signatures, fldname)
                End If

                ' which value default should be used on this row?  blank, blank from prior row, or "now" set in prior step?
                If RowNumber < 0 Or ForceEmptyValues Then
                    If ForcedValuesAreBlanks Then
                        newvalue = ""
                    Else
                        ' PRIOR in the lookup-name setting carries the last record's value
                        ' forward, but only when the field belongs to the view for the current
                        ' mode; otherwise the configured default is used.
                        If luname = "PRIOR" Then
                            ' With no records yet there is nothing to carry forward, so the
                            ' default applies.
                            If Main.gv.bsTransaView.Count = 0 Then
                                newvalue = defvalue
                            ElseIf TagOrTake = GlobalVars.TagOrTakeType.Tag And isTag Then
                                ' if this is an existing tag row, * and * tag fields of prior row are marked 'prior', and tag value replicates
                                ' some prior value, then duplicate the prior value
                                newvalue = Main.gv.bsTransaView.Item(Main.gv.bsTransaView.Count - 1).Row.Item(fldname).ToString
                                If sigflag <> "N" And Main.gv.bsTransaView.Table.Columns.Contains("signatures") Then
                                    Dim TmpSig As String = Main.gv.bsTransaView.Item(Main.gv.bsTransaView.Count - 1).Row.Item("signatures").ToString
                                    If Not String.IsNullOrEmpty(TmpSig) Then
                                        signatures = SignatureClass.FindSignatureStrokesInXml(TmpSig, fldname)
                                    End If
                                End If
                            ElseIf TagOrTake = GlobalVars.TagOrTakeType.Take And isTake Then
                                ' if this is an existing take row, * and * take fields of prior row are marked 'prior', and take value replicates
                                ' whatever the field value in the prior row was
                                newvalue = Main.gv.bsTransaView.Item(Main.gv.bsTransaView.Count - 1).Row.Item(fldname).ToString
                                If sigflag <> "N" And Main.gv.bsTransaView.Table.Columns.Contains("signatures") Then
                                    Dim TmpSig As String = Main.gv.bsTransaView.Item(Main.gv.bsTransaView.Count - 1).Row.Item("signatures").ToString
                                    If Not String.IsNullOrEmpty(TmpSig) Then
                                        signatures = SignatureClass.FindSignatureStrokesInXml(TmpSig, fldname)
                                    End If
                                End If
                            Else
                                newvalue = defvalue
                            End If
                        Else
                            newvalue = defvalue
                        End If
                    End If
                Else
                    ' For an existing record, the value comes from position RowNumber of
                    ' bsTransaView.
                    newvalue = Main.gv.bsTransaView.Item(RowNumber).Row.Item(fldname).ToString
                End If

                ' force value to uppercase
                newvalue = UCase(LTrim(RTrim(newvalue)))
                ' force new value to date string, if date
                If q = "D" And (newvalue.StartsWith("NOW") Or newvalue.StartsWith("TODAY")) Then
                    ' Only fields of type "D" get this treatment. For example, a default of TODAY
                    ' is replaced by the date from Main.NowX in the device's short date format.
                    newvalue = Main.NowX(newvalue, DateTime.MinValue).ToShortDateString
                End If

                ' insert Signature tag to caption, if sigflag set and not already present
                gridcaption = Main.SetSignatureCaption(sigflag, gridcaption, signatures)

                ' add new row, if not present
                If (dtInput.Rows.Count < Main.gv.bsReaderFields.Columns.Count) Then
                    drNew = dtInput.NewRow
                    drNew("caption") = gridcaption
                    drNew("value") = newvalue
                    drNew("type") = q
                    drNew("size") = n

                    drNew("field") = fldname
                    drNew("intag") = isTag
                    drNew("intake") = isTake
                    drNew("tagentry") = TagEntry
                    drNew("takeentry") = TakeEntry
                    drNew("tagfldorder") = TagFldOrder
                    drNew("takefldorder") = TakeFldOrder
                    drNew("unsortedfldorder") = fldnum

                    ' -1 means no lookup table. The loop below replaces it with the index of the
                    ' first LuTableArr table whose name, minus its first two characters, equals
                    ' the field name ignoring case; for example, xxCOST matches field cost.
                    drNew("lookup") = -1        ' default to none
                    drNew("rxpattern") = rxpattern
                    drNew("rxreplace") = rxreplace
                    drNew("sigflag") = sigflag
                    drNew("signature") = signatures
                    drNew("sigmk") = sigmk
                    If Not (Main.gv.LuTableArr Is Nothing) Then
                        For i = 0 To Main.gv.LuTableArr.Length - 1
                            l = Main.gv.LuTableArr(i).TableName.Substring(2)
                            If l.ToLower = fldname.ToLower Then
                                drNew("lookup") = i
                                Exit For
                            End If
                        Next
                    End If


                    ' Each exception type is reported by bsMsgBox under its own code, and the loop
                    ' then continues with the next field.
                    Try
                        dtInput.Rows.Add(drNew)
                    Catch ex As System.ArgumentNullException
                        Main.bsMsgBox(Me, 704, ex.ToString)
                    Catch ex As System.ArgumentException
                        Main.bsMsgBox(Me, 706, ex.ToString)
                    Catch ex As System.Data.ConstraintException
                        Main.bsMsgBox(Me, 708, ex.ToString)
                    Catch ex As System.Data.NoNullAllowedException
                        Main.bsMsgBox(Me, 710, ex.ToString)
                    Catch ex As System.Exception
                        Main.bsMsgBox(Me, 712, ex.ToString)
                    End Try
                Else
                    ' modify existing row
                    dtInput.Rows.Item(fldnum)("caption") = gridcaption
                    dtInput.Rows.Item(fldnum)("value") = newvalue
                    dtInput.Rows.Item(fldnum)("type") = q
                    dtInput.Rows.Item(fldnum)("size") = n

                    dtInput.Rows.Item(fldnum)("field") = fldname
                    dtInput.Rows.Item(fldnum)("intag") = isTag
                    dtInput.Rows.Item(fldnum)("intake") = isTake
                    dtInput.Rows.Item(fldnum)("tagentry") = TagEntry
                    dtInput.Rows.Item(fldnum)("takeentry") = TakeEntry
                    dtInput.Rows.Item(fldnum)("tagfldorder") = TagFldOrder
                    dtInput.Rows.Item(fldnum)("takefldorder") = TakeFldOrder
                    dtInput.Rows.Item(fldnum)("unsortedfldorder") = fldnum

                    dtInput.Rows.Item(fldnum)("lookup") = -1        ' default to none
                    dtInput.Rows.Item(fldnum)("rxpattern") = rxpattern
                    dtInput.Rows.Item(fldnum)("rxreplace") = rxreplace
                    dtInput.Rows.Item(fldnum)("sigflag") = sigflag
                    dtInput.Rows.Item(fldnum)("signature") = signatures
                    dtInput.Rows.Item(fldnum)("sigmk") = sigmk
                    If Not (Main.gv.LuTableArr Is Nothing) Then
                        For i = 0 To Main.gv.LuTableArr.Length - 1
                            l = Main.gv.LuTableArr(i).TableName.Substring(2)
                            If l.ToLower = fldname.ToLower Then
                                dtInput.Rows.Item(fldnum)("lookup") = i
                                Exit For
                            End If
                        Next
                    End If

                    ' NOTE:  no provision for modifying existing lutables as they are in file-specific dir, they will not change
                    ' however, lutable for current field can change dependent on tag/take items, so need to handle this here.
                    ' right now the taglookupthenfocus/takelookupthenfocus system sabotages sequential user selection
                End If
            Catch ex As Exception
                Throw
            End Try
        Next
        ' Committing here leaves the rebuilt rows Unchanged, so only later edits show as modified.
        dtInput.AcceptChanges()

        ' unsortedfldorder breaks ties. For example, two tag fields with tagfldorder 1 in columns
        ' 5 and 2 show column 2 first.
        dvTagView = New DataView(dtInput, "intag=true", "tagfldorder,unsortedfldorder", DataViewRowState.CurrentRows)
        dvTakeView = New DataView(dtInput, "intake=true", "takefldorder,unsortedfldorder", DataViewRowState.CurrentRows)

        ' show proper fields on grid, depending on TT
        If TagOrTake = GlobalVars.TagOrTakeType.Tag Then
            ' NumInputRows depends on the grid holding exactly one of these three objects.
            grdInput.DataSource = dvTagView
        ElseIf TagOrTake = GlobalVars.TagOrTakeType.Take Then
            grdInput.DataSource = dvTakeView
        Else
            grdInput.DataSource = dtInput
        End If

        ' set replacement mark if applicable
        If RowNumber >= 0 Then
            ' Only existing records can carry a replacement mark. The asset number is read from
            ' position RowNumber of bsTransaView.
            If Main.gv.bsTransaView.Item(RowNumber).Row.Item("tr_repas").ToString = "Y" Then
                AssetNoToReplace = Main.gv.bsTransaView.Item(RowNumber).Row.Item("rm_as_gs").ToString
            End If
        End If
        Call SetLabelReplacementMark()

        ' start cursor in cell#1/value, replaces calls to initialize_empty_input_row
        ' (1) Add would be row zero once added.
        ' (2) show default tag/take fields
        RotateToTopCell(TagOrTake)
    End Sub
    ''' <summary>
    ''' True only when the flag cell is non-empty and not "0". A DBNull cell converts to an empty
    ''' string, so it counts as false.
    ''' </summary>
    Private Function IsRightType(ByVal FlagField As Integer, ByVal FldName As String) As Boolean
        If Main.gv.bsReaderFields.Rows(FlagField)(FldName) Is Nothing Then
            Return False
        ElseIf Main.gv.bsReaderFields.Rows(FlagField)(FldName).ToString.Length = 0 Then
            Return False
        ElseIf Main.gv.bsReaderFields.Rows(FlagField)(FldName).ToString = "0" Then
            Return False
        Else
            Return True
        End If

    End Function
#End Region

#Region " Cell Navigation Methods "
    ' ****************************************************************************
    ' *** Cell Navigation Methods
    Public Function MoveToCell(ByVal NewRowIndex As Int32) As MsgBoxResult
        ' On receipt of new row# intended number (one past the end),
        ' validate we are not already running this method ('in')
        Static InMoveToCell As Boolean = False
        ' Static keeps the flag across calls, so a call made while a move is still running returns
        ' Ok without moving.
        If Not InMoveToCell Then
            ' do nothing
        Else
            Return MsgBoxResult.Ok
        End If
        InMoveToCell = True

        Dim NumRows As Integer = NumInputRows()
        Dim NewColumnNumber As Integer = grdInput.CurrentCell.ColumnNumber

        ' Turn off the currentcellchanged event handler, which will create an overflow since we usually change
        ' the cell selector 3 times here.
        SaveThenTurnOffPopups(False)

        ' fix the datagrid to the new row
        If NewRowIndex > -1 And NewRowIndex < NumRows Then
            ' An index inside the grid simply selects that row.
            grdInput.CurrentRowIndex = NewRowIndex
            MoveToCell = MsgBoxResult.Yes
        ElseIf NewRowIndex < 0 Then
            ' A negative index clamps to the first row; for example, MoveToNextCell(-1) from row 0
            ' lands here.
            grdInput.CurrentRowIndex = 0
            MoveToCell = MsgBoxResult.Yes
        Else
            ' Past the last grid row, SetTableRow is asked for the next record (NextTableRow gives
            ' -1 when there is none). Unless it answers Yes, the grid stays on its last row.
            ' Example: with 5 rows and grdEditRow 4, MoveToNextCell(1) asks for row 5 and arrives
            ' here.
            MoveToCell = SetTableRow(NextTableRow, False)
            If MoveToCell <> MsgBoxResult.Yes Then
                grdInput.CurrentRowIndex = NumRows - 1
            End If
        End If
        If Not grdInput.Focused Then grdInput.Focus()
        ' Recorded after the move, so the next relative move starts from where the grid actually
        ' is.
        grdEditRow = grdInput.CurrentRowIndex

        InMoveToCell = False
        Return MoveToCell
    End Function
    Public Function MoveToNextCell(ByVal HowMany As Integer) As MsgBoxResult
        Dim newrow As Int32
        ' Purely relative; all range handling happens in MoveToCell.
        newrow = grdEditRow + HowMany

        ' does not change AssettoReplace on a move, or SaveThenTurnOnPopups, not sure why
        Return (MoveToCell(newrow))
    End Function
    ''' <summary>
    ''' Returns the next record position in bsTransaView, or -1 when there are no records, when a
    ''' new entry is being edited, or when the current record is the last. Example: with 10 records,
    ''' RowBeingEdited 3 gives 4 and RowBeingEdited 9 gives -1.
    ''' </summary>
    Public Function NextTableRow() As Integer
        If Main.gv.bsTransaView.Count = 0 Then
            Return -1
        ElseIf RowBeingEdited = -1 Then
            Return -1
        Else
            NextTableRow = RowBeingEdited + 1
            If NextTableRow >= Main.gv.bsTransaView.Count Then NextTableRow = -1
        End If
    End Function
    Public Function NumInputRows() As Int32
        ' returns count of rows in current grid
        ' assumes upstream logic ensures that properties set a certain way for specific criteria.
        If grdInput.DataSource Is Nothing Then
            Return 0  ' empty grid
        ElseIf grdInput.DataSource.Equals(dvTagView) Then
            Return dvTagView.Count
        ElseIf grdInput.DataSource.Equals(dvTakeView) Then
            Return dvTakeView.Count
        Else
            Return dtInput.Rows.Count
        End If
    End Function
    ''' <summary>
    ''' Example: RowBeingEdited 4 gives 3, while 0 or -1 both give -1. Unlike NextTableRow, a new
    ''' entry does not return early here.
    ''' </summary>
    Public Function PriorTableRow() As Integer
        ' see nexttablerow notes.  this should map to the row in the transaction view (dbtransavw) that
        ' corresponds to the input grid row.

        If Main.gv.bsTransaView.Count = 0 Then
            Return -1
        Else
            PriorTableRow = RowBeingEdited - 1
            If PriorTableRow < -1 Then PriorTableRow = -1
        End If

    End Function
#End Region
#Region " Vis/Ablements "
    ' ****************************************************************************
    ' ***  Visibility/Scroll Wheel Button Enable/Disable methods
    Public Sub RefreshSearchbufVisibility()
        ' a show/hide the debug/search buffers, as needed
        If Not grdLookup.Visible OrElse txtGrdLookupSearchBuffer.Text = Nothing OrElse txtGrdLookupSearchBuffer.Text.Length = 0 Then
            txtGrdLookupSearchBuffer.Visible = False
            Exit Sub
        End If
        If Not txtGrdLookupSearchBuffer.Visible Then
            txtGrdLookupSearchBuffer.BringToFront()
            txtGrdLookupSearchBuffer.Visible = True
        End If

        Dim cellrect As Rectangle
        cellrect = grdLookup.GetCellBounds(grdLookup.CurrentCell.RowNumber, grdLookup.CurrentCell.ColumnNumber)
        ' offset relative to grdlookup, to form coordinates
        cellrect.Y += grdLookup.Top
        cellrect.X += grdLookup.Left

        ' Places the buffer just above the current cell, 20 pixels in from its left edge. For
        ' example, a cell top of 100 with a 24-pixel-high box gives Top 76.
        txtGrdLookupSearchBuffer.Top = cellrect.Top - txtGrdLookupSearchBuffer.Height
        txtGrdLookupSearchBuffer.Left = cellrect.Left + 20

        ' If that would rise above the grid, the box drops to 5 pixels below the cell instead.
        If txtGrdLookupSearchBuffer.Top < grdLookup.Top Then
            txtGrdLookupSearchBuffer.Top = cellrect.Bottom + 5
        End If
        ' A box that would stick out past the grid is pulled left so it ends 5 pixels inside the
        ' grid's right edge.
        If txtGrdLookupSearchBuffer.Right > grdLookup.Right Then
            txtGrdLookupSearchBuffer.Left = grdLookup.Right - txtGrdLookupSearchBuffer.Width - 5
        End If

    End Sub
    ''' <summary>
    ''' Affects only the menu text, and exits early when it already reads Save.
    ''' </summary>
    Public Sub RestoreBtnSave()
        ' button said reinventory/resume, reset it
        If mnuInputSave.Text = "Save" Then Exit Sub
        mnuInputSave.Text = "Save"
    End Sub
#End Region

End Class
End Namespace
