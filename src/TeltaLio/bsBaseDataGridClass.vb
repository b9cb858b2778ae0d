Imports System.Collections
Imports System.Data
Imports System.Windows
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.WindowsCE.Forms

Namespace TeltaLio
''' <summary>
''' Abstract base for the editable grids. A derived class must supply CloseAllPopups(Boolean,
''' Direction), SaveToDataTable and SaveToFile. The data source may be a DataTable, a DataView or a
''' vBindingList, and most helpers branch on those three types, returning Nothing, -1 or 0 for
''' anything else. Editing goes through the TextBox1 overlay laid over MostRecentCell. Typed text
''' reaches the data row through SaveToCell, which raises OnCellSave once a write succeeds.
''' </summary>
Public MustInherit Class bsBaseDataGridClass
    Inherits DataGridExposed
    ''' <summary>
    ''' The editing overlay. Its KeyDown, KeyPress and MouseDown handlers save its text into
    ''' MostRecentCell and move the current cell. The scrollbar handlers realign it or hide it so it
    ''' does not float away from the grid.
    ''' </summary>
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Raised only after SaveToCell has written a value. It carries the written cell and the
    ''' direction the caller asked to move, so handlers can act on the new value before navigation
    ''' continues.
    ''' </summary>
    Public Event OnCellSave(ByVal sender As Object, ByVal e As grdOnSaveEventArgs)
    ''' <summary>
    ''' Read only when DataSource is a vBindingList, to take column field names from its FileHelper
    ''' for the width preferences. The code reads this field instead of casting DataSource, so it
    ''' must refer to the same list that is bound.
    ''' </summary>
    Public WithEvents v2BindingList As vBindingList
    ''' <summary>
    ''' Shows the letters typed for a soft lookup. RefreshSearchbufVisibility positions it, and
    ''' releasing Up or Down clears and hides it.
    ''' </summary>
    Public WithEvents txtGrdLookupSearchBuffer As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Pairs key and mouse presses with their releases. KeyDown calls KeyDn, KeyUp calls KeyUp or
    ''' Reset, and MouseUp calls MouseUp and then reads HitInfo to decide between saving column
    ''' widths and sorting.
    ''' </summary>
    Public LastCellHit As CellHit
    Public MouseHookIsValid As Boolean
    Private m_CurrentColIndex As Integer
    ''' <summary>
    ''' Backing value of ColumnDisplayStyle, kept so the Resize handler can rebuild the same layout
    ''' at the new width.
    ''' </summary>
    Private m_ColumnDisplayStyle As ColumnDisplayStyle
    Public AllowSorting As Boolean
    Public MostRecentCell As DataGridCell
    ''' <summary>
    ''' Holds integer display column indices, not names. A -1 entry makes every cell readonly in
    ''' IsReadonlyCell. IsReadonlyCell and the GotFocus handler use it without a null check, so it
    ''' must exist before the grid gets focus or is edited.
    ''' </summary>
    Public ReadOnlyColumns As ArrayList
    ''' <summary>
    ''' Compared against lowercased column names in NewTableStyle, so entries must be lowercase to
    ''' hide a column.
    ''' </summary>
    Public DoNotDisplayColumnNames As ArrayList
    ''' <summary>
    ''' Lowercase mapping names. SetReadOnlyColumns turns them into indices in ReadOnlyColumns.
    ''' </summary>
    Public ReadOnlyColumnNames As ArrayList
    ''' <summary>
    ''' Lowercase column names moved to the front of the layout, in list order, by NewTableStyle. In
    ''' BasicList style they are the only columns shown.
    ''' </summary>
    Public ForcedColumnNameOrder As ArrayList
    ''' <summary>
    ''' Direction handed to MovePerDirection when Enter is pressed in the overlay.
    ''' </summary>
    Public TextBoxMovementAferEnterKey As Direction
    ''' <summary>
    ''' Selects behaviour in EntryCell, CaptionOf, SetColumnWidthsAsPerPreferences and the overlay's
    ''' Enter handling. EditGrid, InputGrid and Lookup are the cases the code tests.
    ''' </summary>
    Public GridStyle As GridType
    Public DefaultTagTAkeValue As GlobalVars.TagOrTakeType
    Public MouseDnTime As Integer
    Public MouseUptime As Integer
    ''' <summary>
    ''' -1 means edits are not locked. Any other value is the column that Enter snaps to, and the
    ''' column EntryCell uses for values in an InputGrid.
    ''' </summary>
    Public LockEditsToColumn As Integer
    ''' <summary>
    ''' Row of an InputGrid whose "sigflag" and "value" fields are read when Enter is pressed in the
    ''' overlay.
    ''' </summary>
    Public dtInputRowNumber As Integer
    Public Mnu_Popup As ContextMenuClass_YncSort

    ''' <summary>
    ''' Creates the column lists, the sort list, the press tracker and the popup menu, the editing
    ''' overlay as a hidden child of the grid, and the search buffer, which joins the grid's parent
    ''' once it has one. No cell is edited yet, so MostRecentCell starts at (-1,-1); edits are not
    ''' locked to a column, and Enter in the overlay moves down. The grid's own event handlers below
    ''' are hooked here, before those of a derived grid, so LastCellHit is up to date when they run.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.ReadOnlyColumns = New ArrayList
        Me.DoNotDisplayColumnNames = New ArrayList
        Me.ReadOnlyColumnNames = New ArrayList
        Me.ForcedColumnNameOrder = New ArrayList
        Me.Sort2List = New SortItemList
        Me.LastCellHit = New CellHit
        Me.MostRecentCell = New DataGridCell(-1, -1)
        Me.LockEditsToColumn = -1
        Me.TextBoxMovementAferEnterKey = Direction.Down
        Me.Mnu_Popup = New ContextMenuClass_YncSort(Me)

        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.TextBox1.Visible = False
        Me.Controls.Add(Me.TextBox1)
        Me.txtGrdLookupSearchBuffer = New System.Windows.Forms.TextBox
        Me.txtGrdLookupSearchBuffer.ReadOnly = True
        Me.txtGrdLookupSearchBuffer.WordWrap = False
        Me.txtGrdLookupSearchBuffer.Visible = False

        AddHandler Me.Click, AddressOf bsBaseDataGridClass_Click
        AddHandler Me.GotFocus, AddressOf bsBaseDataGridClass_GotFocus
        AddHandler Me.KeyDown, AddressOf bsBaseDataGridClass_KeyDown
        AddHandler Me.KeyUp, AddressOf bsBaseDataGridClass_KeyUp
        AddHandler Me.LostFocus, AddressOf bsBaseDataGridClass_LostFocus
        AddHandler Me.MouseDown, AddressOf bsBaseDataGridClass_MouseDown
        AddHandler Me.MouseUp, AddressOf bsBaseDataGridClass_MouseUp
        AddHandler Me.OnHsbValueChange, AddressOf bsBaseDataGridClass_OnHsbValueChange
        AddHandler Me.OnVsbValueChange, AddressOf bsBaseDataGridClass_OnVsbValueChange
        AddHandler Me.ParentChanged, AddressOf bsBaseDataGridClass_ParentChanged
        AddHandler Me.Resize, AddressOf bsBaseDataGridClass_Resize
    End Sub

    ''' <summary>
    ''' Default property, so grid("qty") returns the row whose "field" column equals the name,
    ''' ignoring case. It runs the same search as InputRowIndexOf. It returns -1 when the name is
    ''' Nothing, the source has no "field" column, or no row matches. Each "field" value is cast to
    ''' String, so that column must hold strings in every row.
    ''' </summary>
    Default Public ReadOnly Property InputGridRowIndexOf(ByVal FldName As String) As Integer
        Get
            If Not FldName Is Nothing Then
                Dim fldColNo As Integer = Me.DataSourceIndexOf("field")
                Dim reccount As Integer = Me.DataSourceRowCount
                Dim ncolcount As Integer = Me.DataSourceColumnCount

                FldName = FldName.ToLower
                ' DataSourceIndexOf gives -1 for a missing column, and the range check then skips
                ' the loop.
                If (fldColNo > -1) And (fldColNo < ncolcount) Then
                    For i As Integer = 0 To reccount - 1
                        If CType(Me.DataSourceValueOf("field", i), String).ToLower = FldName Then
                            Return i
                        End If
                    Next
                End If
            End If

            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Grows the cell rectangle by one pixel on every side so the overlay covers the grid lines.
    ''' When the vertical scrollbar is showing, it trims the width so the box does not run over the
    ''' bar. Example: a cell at X=100 and Width=60 becomes X=99 and Width=62, so Right=161. With the
    ''' bar's Left at 150, the width drops by 161-150-1=10 to 52, and Right becomes 151.
    ''' </summary>
    Public Function CalcTextBoxBounds(ByVal cellbounds As Rectangle) As Rectangle
        Dim TempRect As Rectangle = New Rectangle(cellbounds.X - 1, cellbounds.Y - 1, cellbounds.Width + 2, cellbounds.Height + 2)
        If Not MyBase.VertScrollBar Is Nothing AndAlso MyBase.VertScrollBar.Visible Then
            If TempRect.Right >= MyBase.VertScrollBar.Left Then TempRect.Width = TempRect.Width - (TempRect.Right - MyBase.VertScrollBar.Left - 1)
        End If


        Return TempRect
    End Function
    ''' <summary>
    ''' Reads per-column extra settings from the underlying DataColumn's ExtendedProperties under
    ''' the keys "flddefault", "lookup" and "fldtype". It returns Nothing when the source has no
    ''' table (a vBindingList), when the field is absent, or when the key was never set.
    ''' SetDataFieldProps writes the "flddefault" and "fldtype" keys only for an existing column
    ''' whose type differs from the one requested.
    ''' </summary>
    Public Function TableColumnInfo(ByVal FieldName As String, ByVal DesiredInfo As TableColumnXInfo) As String
        Dim Ret As String = Nothing
        Dim InfoName As String

        Dim tbl As System.Data.DataTable = grdDataTable()

        If Not tbl Is Nothing Then
            If Not FieldName Is Nothing Then
                If tbl.Columns.Contains(FieldName) Then
                    Dim col As DataColumn = tbl.Columns(FieldName)
                    Dim XD As PropertyCollection

                    Select Case DesiredInfo
                        Case TableColumnXInfo.fldDefault
                            InfoName = "flddefault"
                            XD = col.ExtendedProperties
                            If XD.Contains(InfoName) Then
                                Ret = XD(InfoName).ToString
                            End If
                            XD = Nothing
                        Case TableColumnXInfo.fldLookup
                            InfoName = "lookup"
                            XD = col.ExtendedProperties
                            If XD.Contains(InfoName) Then
                                Ret = XD(InfoName).ToString
                            End If
                            XD = Nothing

                        Case TableColumnXInfo.fldType
                            InfoName = "fldtype"
                            XD = col.ExtendedProperties
                            If XD.Contains(InfoName) Then
                                Ret = XD(InfoName).ToString
                            End If
                            XD = Nothing
                    End Select
                End If
            End If
        End If


        Return Ret
    End Function
    ''' <summary>
    ''' Reads from the table style matching the current source, and returns Nothing when no style
    ''' matches or Colno is negative. Colno must be below the style's column count or the indexer
    ''' throws. Type is the lowercased .NET type name, such as "string", "int32", "decimal",
    ''' "boolean" or "datetime". It is always "string" for a vBindingList, and SaveToCell chooses
    ''' its conversion rules on exactly these names.
    ''' </summary>
    Public Function GridColumnInfo(ByVal Colno As Integer, ByVal DesiredInfo As GridColumnXInfo) As String
        Dim Ret As String = Nothing


        Dim TableStyle As DataGridTableStyle = Me.CurrentTableStyle
        If Not TableStyle Is Nothing Then
            If Colno > -1 Then

                Dim GridCol As DataGridColumnStyle = TableStyle.GridColumnStyles(Colno)
                Select Case DesiredInfo
                    Case GridColumnXInfo.HeaderText
                        Ret = GridCol.HeaderText
                    Case GridColumnXInfo.MappingName
                        Ret = GridCol.MappingName
                    Case GridColumnXInfo.Type
                        If Not TypeOf (Me.DataSource) Is vBindingList Then
                            If TypeOf Me.DataSource Is DataView Then
                                Ret = (CType(Me.DataSource, DataView).Table.Columns(GridCol.MappingName).DataType.Name.ToLower)
                            ElseIf TypeOf Me.DataSource Is DataTable Then
                                Ret = CType(Me.DataSource, DataTable).Columns(GridCol.MappingName).DataType.Name.ToLower
                            End If
                        Else
                            Ret = "string"
                        End If
                    Case GridColumnXInfo.Width
                        Ret = GridCol.Width.ToString
                End Select

            End If

        End If

        Return Ret
    End Function
    ''' <summary>
    ''' Reads the base grid's non-public field m_pdcolData by reflection. If the runtime grid has no
    ''' field of that name, GetField returns Nothing and the next line throws a
    ''' NullReferenceException.
    ''' </summary>
    Public ReadOnly Property ColData() As PropertyDescriptorCollection
        'Returns collection of SelectedRowProperties - is really the equivaletn of columns in a selected tow of a grid. 
        Get
            Dim Dataprop As Reflection.FieldInfo
            Dataprop = MyBase.GetType.GetField("m_pdcolData", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.FlattenHierarchy)
            Return CType(Dataprop.GetValue(Me), PropertyDescriptorCollection)

        End Get
    End Property
    ''' <summary>
    ''' Counts display columns. Without any table style, this is the source's full column count.
    ''' With a style named after the source, it is that style's column count, which leaves out
    ''' hidden columns. Otherwise it falls back to the table's column count. A vBindingList is
    ''' matched to its style by its runtime type name, the same rule CurrentTableStyle uses.
    ''' </summary>
    Public ReadOnly Property ColumnCount() As Integer
        Get
            If Me.DataSource Is Nothing Then
                Return 0
            End If
            If Me.TableStyles.Count = 0 Then
                If TypeOf Me.DataSource Is vBindingList Then
                    Return CType(Me.DataSource, vBindingList).FileHelper.Columns.Count
                ElseIf TypeOf Me.DataSource Is DataTable Then
                    Return CType(Me.DataSource, DataTable).Columns.Count
                ElseIf TypeOf Me.DataSource Is DataView Then
                    Return CType(Me.DataSource, DataView).Table.Columns.Count
                End If
            End If

            Dim TableName As String = Nothing
            If TypeOf Me.DataSource Is vBindingList Then
                TableName = Me.DataSource.GetType().Name
            ElseIf TypeOf Me.DataSource Is DataTable Then
                TableName = CType(Me.DataSource, DataTable).TableName
            ElseIf TypeOf Me.DataSource Is DataView Then
                TableName = CType(Me.DataSource, DataView).Table.TableName
            End If
            If Not String.IsNullOrEmpty(TableName) AndAlso Me.TableStyles.Contains(TableName) Then
                Return Me.TableStyles(TableName).GridColumnStyles.Count
            End If

            Dim tbl As DataTable = grdDataTable()
            If tbl Is Nothing Then
                Return 0
            End If
            If Me.TableStyles.Count = 0 Then
                Return tbl.Columns.Count
            End If
            If Me.TableStyles.Contains(tbl.TableName) Then
                Return Me.TableStyles(tbl.TableName).GridColumnStyles.Count
            End If
            Return tbl.Columns.Count
        End Get
    End Property
    ''' <summary>
    ''' True when any row was added, modified or deleted since changes were last accepted. Select
    ''' with Nothing filter and sort filters by row state alone. Pending edits inside BeginEdit do
    ''' not count until ForceRowstatesToUpdate ends them. A vBindingList source has no table here,
    ''' so this property is only for DataTable and DataView sources.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            If Me.DataSource Is Nothing Then
                Return False
            End If
            Dim AddedRows(), DeletedRows() As DataRow
            Dim ModifiedRows() As DataRow = grdDataTable().Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent)
            DeletedRows = grdDataTable().Select(Nothing, Nothing, DataViewRowState.Deleted)
            AddedRows = grdDataTable().Select(Nothing, Nothing, DataViewRowState.Added)
            If ModifiedRows.Length > 0 Or DeletedRows.Length > 0 Or AddedRows.Length > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Counts the rows the grid shows. For a DataView this is the filtered count, unlike
    ''' DataSourceRowCount, which counts every row of the view's table. MovePerDirection and the
    ''' paging keys rely on this count.
    ''' </summary>
    Public ReadOnly Property RowCount() As Integer
        Get
            If Me.DataSource Is Nothing Then
                Return 0
            End If
            If TypeOf Me.DataSource Is DataView Then
                Return CType(Me.DataSource, DataView).Count
            ElseIf TypeOf Me.DataSource Is DataTable Then
                Return CType(Me.DataSource, DataTable).Rows.Count
            ElseIf TypeOf Me.DataSource Is vBindingList Then
                Return CType(Me.DataSource, vBindingList).Count
            End If
        End Get
    End Property
    ''' <summary>
    ''' The top-level form, used as the owner of every message box this class shows.
    ''' </summary>
    Public ReadOnly Property ThisForm() As Form
        Get
            Dim frm As Form = CType(Me.TopLevelControl, Form)
            Return frm
        End Get
    End Property
    Protected Sub debug1()
    End Sub
    ''' <summary>
    ''' Filters the column for the text, takes the smallest matching value, and makes the row with
    ''' that value current. ColumnNo -1 means the current column. A Boolean column matches true
    ''' unless the text starts with f, n or 0, and blank text matches false. Any other type gets a
    ''' LIKE prefix filter with quotes doubled. Example: "ab" on column code gives "code like
    ''' 'ab*'". The view sorted by code puts the lowest match first, and SimpleFind then locates
    ''' that value.
    ''' </summary>
    Public Function Find(ByVal WhatToFind As String, ByVal ColumnNo As Integer) As Integer
        Dim foundrow, locatedrow As Integer
        Dim SearchExpr As String
        Dim GridCol As String
        Dim SearchValue As String
        Dim ByteCode As Boolean = False
        Dim found As Boolean = True

        If WhatToFind Is Nothing Then
            WhatToFind = ""
        End If
        Dim tbl As DataTable = grdDataTable(Me)
        If ColumnNo = -1 Then
            GridCol = GridColumnInfo(MyBase.CurrentCell.ColumnNumber, GridColumnXInfo.MappingName)
        Else
            GridCol = GridColumnInfo(ColumnNo, GridColumnXInfo.MappingName)
        End If
        Select Case tbl.Columns(GridCol).DataType.ToString
            Case "System.Boolean"
                SearchExpr = GridCol & "=false"
                If Not WhatToFind Is Nothing Then
                    If WhatToFind.Trim.Length > 0 Then
                        Select Case WhatToFind.Trim.ToLower.Substring(0, 1)
                            Case "f"
                            Case "n"
                            Case "0"
                            Case Else
                                SearchExpr = GridCol & "=true"

                        End Select
                    End If
                End If

            Case Else
                SearchExpr = GridCol & " like '" + WhatToFind.Replace("'", "''") + "*'"
        End Select

        ' The row state filter leaves deleted rows out. Sorting by the search column makes item 0
        ' the lowest matching value.
        Dim dv As DataView = New DataView(tbl, SearchExpr, GridCol, DataViewRowState.ModifiedCurrent Or DataViewRowState.Unchanged Or DataViewRowState.Added)
        If dv.Count > 0 Then
            SearchValue = dv.Item(0).Item(GridCol).ToString()
            ' SimpleFind looks for the exact value under the grid view's own filter. Its index
            ' becomes the current row, and nothing moves when it returns -1.
            locatedrow = SimpleFind(GridCol, SearchValue)
            If locatedrow > -1 Then
                foundrow = locatedrow
                MyBase.CurrentRowIndex = locatedrow
                Me.Refresh()
            End If
        End If
        dv.Dispose()
        dv = Nothing

        Return foundrow
    End Function
    ''' <summary>
    ''' Linear scan of the view for the same DataRow instance. It returns the view position, or -1
    ''' when the row is not in the view, for example because it is filtered out.
    ''' </summary>
    Private Function FindDataRow(ByVal dv As DataView, ByVal drToFind As DataRow) As Integer
        Dim ret As Integer = -1
        For i As Integer = 0 To dv.Count - 1
            Dim dr As DataRow = dv(i).Row
            If dr.Equals(drToFind) Then
                Return i
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Case-insensitive match of the name against the mapping names in the style named after the
    ''' table. It returns the display index, or -1 when there is no table, no such style, or no
    ''' match. FldName must not be Nothing. Unlike ColumnIndexOf, it lowercases the name itself.
    ''' </summary>
    Public Function GetGridColumnNo(ByVal FldName As String) As Integer
        Dim ret As Integer
        Dim tbl As DataTable = grdDataTable()

        If Not tbl Is Nothing Then
            If MyBase.TableStyles.Contains(tbl.TableName) Then
                Dim GridColumnStyles As GridColumnStylesCollection = Me.TableStyles(tbl.TableName).GridColumnStyles
                FldName = FldName.ToLower
                For n As Integer = 0 To GridColumnStyles.Count - 1
                    If FldName = GridColumnStyles(n).MappingName.ToLower Then
                        Return n
                    End If
                Next
            End If
        End If

        Return -1
    End Function
    ''' <summary>
    ''' Answers without asking when InsertedString starts with Y or N in either case. Otherwise it
    ''' asks a Yes/No/Cancel question and returns that choice. Nothing is treated as "?", so it
    ''' prompts. Example: "yes" gives Yes at once, while "" or "maybe" shows the prompt.
    ''' </summary>
    Public Function GetYN(ByVal Prompt As String, ByVal InsertedString As String) As MsgBoxResult
        Dim ret As MsgBoxResult

        If InsertedString Is Nothing Then
            InsertedString = "?"
        End If
        If InsertedString.StartsWith("Y") Or InsertedString.StartsWith("y") Then
            ret = MsgBoxResult.Yes
        ElseIf InsertedString.StartsWith("N") Or InsertedString.StartsWith("n") Then
            ret = MsgBoxResult.No
        Else
            Select Case Ync(350, Prompt)
                Case MsgBoxResult.Yes
                    ret = MsgBoxResult.Yes
                Case MsgBoxResult.No
                    ret = MsgBoxResult.No
                Case MsgBoxResult.Cancel
                    ret = MsgBoxResult.Cancel
            End Select
        End If

        Return ret


    End Function
    ''' <summary>
    ''' Reads the base grid's non-public horizontal scrollbar field by reflection. It works like
    ''' VsbRef and ColData and has the same failure if the field is absent.
    ''' </summary>
    Private Function HsbRef() As HScrollBar
        Dim Dataprop As Reflection.FieldInfo = MyBase.GetType.GetField("m_sbHorz", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.FlattenHierarchy)
        Return CType(Dataprop.GetValue(Me), HScrollBar)

    End Function
    ''' <summary>
    ''' Shortcut for the overload below that reads this grid.
    ''' </summary>
    Public Function grdDataRow(ByVal TheRow As Integer) As System.Data.DataRow
        Return grdDataRow(TheRow, Nothing)
    End Function
    ''' <summary>
    ''' Maps a grid row index to its DataRow. For a DataView source the index goes through the view,
    ''' so it follows the view's filter and sort. For any other source the index goes through the
    ''' DataTable's DefaultView, so it follows that view's sort. A negative index returns
    ''' Nothing. A vBindingList source fails the DataTable cast.
    ''' </summary>
    Public Function grdDataRow(ByVal TheRow As Integer, ByVal TheGrid As DataGridExposed) As System.Data.DataRow
        Dim aRow As DataRow = Nothing
        If TheGrid Is Nothing Then TheGrid = Me
        If TheRow < 0 Then
            Return aRow
        Else
            If TypeOf TheGrid.DataSource Is DataView Then
                aRow = CType(TheGrid.DataSource, DataView).Item(TheRow).Row
            Else
                aRow = CType(TheGrid.DataSource, DataTable).DefaultView.Item(TheRow).Row
            End If
        End If

        Return aRow
    End Function

    Public Function grdDataView() As DataView
        Return grdDataView(Nothing)

    End Function
    ''' <summary>
    ''' Matches the exact type name strings, so a class derived from DataTable or DataView is not
    ''' recognised and yields Nothing, as a vBindingList does. A DataTable source gives its
    ''' DefaultView.
    ''' </summary>
    Public Function grdDataView(ByVal TheGrid As DataGridExposed) As DataView
        Dim rgrid As DataView
        Dim typ As String

        Dim Grid As DataGridExposed
        If TheGrid Is Nothing Then
            Grid = Me
        Else
            Grid = TheGrid
        End If

        If Grid.DataSource Is Nothing Then
            Return Nothing
        End If

        typ = Grid.DataSource.GetType.ToString()
        If typ = "System.Data.DataTable" Then
            rgrid = CType(Grid.DataSource, System.Data.DataTable).DefaultView
        ElseIf typ = "System.Data.DataView" Then
            rgrid = CType(Grid.DataSource, System.Data.DataView)
        Else
            Return Nothing
        End If

        Return rgrid

    End Function

    Public Function grdDataTable() As DataTable
        Return grdDataTable(Nothing)

    End Function

    ''' <summary>
    ''' Same exact-type rule as grdDataView. A DataView source gives its underlying table, so
    ''' callers see every row regardless of the view's filter.
    ''' </summary>
    Public Function grdDataTable(ByVal TheGrid As DataGridExposed) As DataTable
        Dim rgrid As DataTable
        Dim typ As String

        Dim Grid As DataGridExposed
        If TheGrid Is Nothing Then
            Grid = Me
        Else
            Grid = TheGrid
        End If

        If Grid.DataSource Is Nothing Then
            Return Nothing
        End If

        typ = Grid.DataSource.GetType.ToString()
        If typ = "System.Data.DataTable" Then
            rgrid = CType(Grid.DataSource, System.Data.DataTable)
        ElseIf typ = "System.Data.DataView" Then
            rgrid = CType(Grid.DataSource, System.Data.DataView).Table
        Else
            Return Nothing
        End If

        Return rgrid

    End Function
    ''' <summary>
    ''' True only when the table has a "tr_mvact" column and the row's value there is exactly "A".
    ''' The row is resolved through grdDataRow, so the same index rules apply. IsReadonlyCell uses
    ''' this to let unsaved records stay editable.
    ''' </summary>
    Public Function IsNewRecord(ByVal rowno As Integer) As Boolean
        Dim ret As Boolean
        If grdDataTable.Columns.Contains("tr_mvact") Then
            If grdDataRow(rowno).Item("tr_mvact").ToString = "A" Then
                ret = True
            End If
        Else
            ret = False
        End If

        Return ret
    End Function

    Public Function IsReadonlyCell(ByVal TheCell As DataGridCell) As Boolean
        Dim ret As Boolean = IsReadonlyCell(TheCell.RowNumber, TheCell.ColumnNumber)
        Return ret
    End Function
    ''' <summary>
    ''' Order of tests: a -1 entry in ReadOnlyColumns locks every cell, an empty DBNull cell is
    ''' always editable, a new record is editable, and only then does the column list decide.
    ''' Example: with ReadOnlyColumns {2}, cell (5,2) holding "X" in a row whose tr_mvact is "C" is
    ''' readonly. The same cell holding DBNull is editable.
    ''' </summary>
    Public Function IsReadonlyCell(ByVal Rowno As Integer, ByVal Colno As Integer) As Boolean
        'a readonly cele is one in which has proplerty ReadOnly = true 
        'OR it is a record in which data has bee written already is readonly. 
        'If property Rrwno is -1 then ALL cells are readonly. 
        Dim ret As Boolean = False

        If Me.ReadOnlyColumns.Contains(-1) Then
            ret = True
        ElseIf TypeOf Me.Item(Rowno, Colno) Is System.DBNull Then
            ret = False
        Else
            If IsNewRecord(Rowno) Then
                ret = False
            ElseIf Me.ReadOnlyColumns.Contains(Colno) Then
                ret = True
            End If
        End If

        Return ret
    End Function
    Public Function MovePerDirection() As MsgBoxResult
        Return MovePerDirection(Direction.None)
    End Function
    ''' <summary>
    ''' Moves the current cell one step and returns Yes if it moved. Down on the last row does not
    ''' move. It saves and closes the overlay through SaveExitTextBox instead, and returns Yes only
    ''' if that save went through. Up, Left and Right at an edge return No. None returns No without
    ''' moving.
    ''' </summary>
    Public Function MovePerDirection(ByVal xDirection As Direction) As MsgBoxResult
        Dim ret As MsgBoxResult = MsgBoxResult.No
        Select Case xDirection
            Case Direction.Down

                If CurrentCell.RowNumber < Me.RowCount - 1 Then
                    MyBase.CurrentCell = New DataGridCell(Me.CurrentCell.RowNumber + 1, Me.CurrentCell.ColumnNumber)
                    ret = MsgBoxResult.Yes
                Else
                    If SaveExitTextBox() Then
                        ret = MsgBoxResult.Yes
                    End If
                End If

            Case Direction.Right
                If CurrentCell.ColumnNumber < Me.ColumnCount - 1 Then
                    MyBase.CurrentCell = New DataGridCell(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber + 1)
                    ret = MsgBoxResult.Yes
                End If
            Case Direction.Left
                If CurrentCell.ColumnNumber > 0 Then
                    MyBase.CurrentCell = New DataGridCell(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber - 1)
                    ret = MsgBoxResult.Yes
                End If
            Case Direction.Up
                If CurrentCell.RowNumber > 0 Then
                    MyBase.CurrentCell = New DataGridCell(Me.CurrentCell.RowNumber - 1, Me.CurrentCell.ColumnNumber)
                    ret = MsgBoxResult.Yes
                End If

        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Builds a table style mapped to the table name. The steps are: collect lowercase names of the
    ''' visible columns, move the forced names to the front, cut the list to NumCols, size each
    ''' column, then give any spare width to the last column. NumCols -1 keeps every column.
    ''' UnlimitedWidth sizes columns from preferences or captions instead of splitting the width
    ''' evenly.
    ''' </summary>
    Private Function NewTableStyle(ByVal NumCols As Integer, ByVal UnlimitedWidth As Boolean) As DataGridTableStyle
        'IF NumCols>0 then we calculate our mappings based on that MANY columns accross. Ohterwise, 100% wuil use all
        Dim i, iWidth As Integer
        Dim Cols As ArrayList
        Dim NewCol As bsDataGridTextBoxColumn
        Dim tbl As DataTable
        Dim Graphics As Graphics = Nothing
        Dim ColCount As Integer
        Dim TotWidth As Integer
        Dim MinWidth As Integer
        Dim NewStyle As New DataGridTableStyle

        ColCount = 0
        Cols = New ArrayList
        TotWidth = 0

        tbl = Me.grdDataTable
        NewStyle.MappingName = tbl.TableName
        For i = 0 To tbl.Columns.Count - 1
            ' Columns listed in DoNotDisplayColumnNames never get a column style. Every
            ' index-based helper then counts display columns without them.
            If Me.DoNotDisplayColumnNames.Contains(CType(tbl.Columns(i).ColumnName.ToLower, String)) Then Continue For
            Cols.Add(tbl.Columns(i).ColumnName.ToLower)
        Next
        ' ===============================================================================================================================
        ' forces columns into a certain display order. Any columns defined in ForcedColumnNameOrder and its collection items MUST appear 
        ' in the Cols collection. While any single columnname in ForcedColumnNameOrder remains ONE POS, they are moved around the defal
        ' cols collection order
        '================================================================================================================================
        Dim nForcedOrder As Integer = 0
        ' Forced names move to the front in list order, and names not in Cols are skipped without
        ' counting. Example: Cols [a,b,c,d] with forced [c,x,a] becomes [c,a,b,d] with
        ' nForcedOrder=2.
        If ForcedColumnNameOrder.Count > 0 Then
            For Each thisname As String In ForcedColumnNameOrder
                If Cols.Contains(thisname) Then
                    Cols.Remove(thisname)
                    Cols.Insert(nForcedOrder, thisname)
                    nForcedOrder = nForcedOrder + 1
                End If
            Next
        End If

        ' Only BasicList passes NumCols above 0 with UnlimitedWidth. There the count becomes the
        ' number of forced names found, so in the example above only c and a are kept.
        If NumCols > 0 And UnlimitedWidth Then
            NumCols = nForcedOrder
        End If


        ' The cut happens only when there are at least NumCols columns. A table with fewer columns
        ' keeps them all.
        If NumCols > -1 And Cols.Count >= NumCols Then
            Cols.RemoveRange(NumCols, Cols.Count - NumCols)
        End If


        ' Width available to columns: the control width minus both borders, then the row header
        ' width if headers are visible, then the scrollbar width if the bar is visible. Example:
        ' Width 240, border 2, headers hidden and bar width 13 give 240-4-13=223.
        iWidth = Me.Width - (2 * MyBase.DefaultBorderWidth)

        iWidth = iWidth - CInt(IIf(MyBase.RowHeadersVisible, MyBase.DefaultRowHeaderWidth, 0))
        iWidth = iWidth - CInt(IIf(VertScrollBar.Visible, VertScrollBar.Width, 0))
        TotWidth = 0

        ' Calculate distribute column widths so that the TOTAL of all column widths fills the screen. Each columnis therefore its width  - to that end
        ' we need a minimum width
        '==================================================================================================================================
        If UnlimitedWidth Then
            ' Each column takes its saved width, keyed by the uppercase name, when one exists.
            ' Otherwise it takes the measured width of its caption in the grid font. MinWidth has
            ' not been assigned on this path, so Math.Max leaves the measured width unchanged.
            Graphics = Me.CreateGraphics
            With Cols
                For Each thistoken As String In Cols
                    NewCol = New bsDataGridTextBoxColumn(Me)
                    ' The header shows the rearranged caption, while the measured width below uses
                    ' the caption as stored.
                    NewCol.HeaderText = Me.RearrangeText(tbl.Columns(thistoken).Caption)
                    NewCol.MappingName = thistoken
                    Dim ColWidth As Integer
                    ' Same uppercase key that SetColumnWidthsAsPerPreferences and a column resize
                    ' in the MouseUp handler write.
                    If Main.gv.Preferences.ColumnWidthPreference.ContainsKey(thistoken.ToUpper) Then
                        ColWidth = Main.gv.Preferences.ColumnWidthPreference(thistoken.ToUpper)
                    Else
                        ColWidth = -1
                    End If

                    If ColWidth > -1 Then
                        NewCol.Width = ColWidth
                    Else
                        ' MeasureString returns a Single, and CInt rounds it to the nearest whole
                        ' pixel.
                        NewCol.Width = CInt(Math.Max(Graphics.MeasureString(tbl.Columns(thistoken).Caption, MyBase.Font).Width, MinWidth))
                    End If
                    NewStyle.GridColumnStyles.Add(NewCol)
                    ' TotWidth counts one grid line per column, so the padding step below sees the
                    ' same total the grid draws.
                    TotWidth = TotWidth + NewCol.Width + MyBase.DefaultGridLineWidth
                Next
            End With
            ' The Graphics object comes from CreateGraphics, so it is disposed here once all
            ' captions are measured.
            Graphics.Dispose()
        Else
            ' Width distributed  equally amongst columns. 
            '==================================================================================================================================
            MinWidth = CInt(Int(CDbl(iWidth / CDbl(Cols.Count))) - MyBase.DefaultGridLineWidth)
            For Each thistoken As String In Cols
                NewCol = New bsDataGridTextBoxColumn(Me)
                NewCol.HeaderText = Me.RearrangeText(tbl.Columns(thistoken).Caption)
                NewCol.MappingName = thistoken
                NewCol.Width = MinWidth
                NewStyle.GridColumnStyles.Add(NewCol)
                TotWidth = TotWidth + NewCol.Width + MyBase.DefaultGridLineWidth
            Next
        End If


        ' Spare width goes to the last column so the columns reach the grid's edge. When the
        ' columns are wider than the space, as can happen in Natural style, nothing shrinks and
        ' the grid scrolls sideways.
        If TotWidth < iWidth AndAlso Cols.Count > 0 Then
            ' Add any extra grid width to last column
            With NewStyle.GridColumnStyles.Item(Cols.Count - 1)
                .Width = .Width + (iWidth - TotWidth)
            End With
        End If

        Return NewStyle

    End Function
    ''' <summary>
    ''' Finds the first occurrence of OldPhrase, ignoring case, and removes it. With SendtoBack it
    ''' appends "-NewPhrase", otherwise it puts NewPhrase in front. Text without the phrase comes
    ''' back unchanged. Example: "Deliver To Name" with SendtoBack gives "Name-Deliver To". "Site
    ''' Deliver To Code" gives "Site Code-Deliver To". txtIn and OldPhrase must not be Nothing.
    ''' </summary>
    Public Function AdjustText(ByVal txtIn As String, ByVal OldPhrase As String, ByVal NewPhrase As String, ByVal SendtoBack As Boolean) As String
        Dim startpos As Integer
        Dim Ret As String = txtIn
        If txtIn.ToLower.IndexOf(OldPhrase.ToLower) > -1 Then
            startpos = txtIn.ToLower.IndexOf(OldPhrase.ToLower)
            If SendtoBack Then
                If startpos = 0 Then
                    Ret = txtIn.Substring(startpos + OldPhrase.Length).Trim + "-" + NewPhrase
                Else
                    Ret = txtIn.Substring(0, startpos).Trim + " " + txtIn.Substring(startpos + OldPhrase.Length).Trim + "-" + NewPhrase
                End If
            Else
                If startpos = 0 Then
                    Ret = NewPhrase + " " + txtIn.Substring(startpos + OldPhrase.Length).TrimStart
                Else
                    Ret = NewPhrase + "-" + txtIn.Substring(0, startpos).Trim + " " + txtIn.Substring(startpos + OldPhrase.Length).Trim
                End If
            End If
        End If

        Return Ret
    End Function
    ''' <summary>
    ''' Moves three known phrases to the end of a caption so the rest of the caption leads the
    ''' header. Example: "Ship From Address" becomes "Address-Ship From". NewTableStyle applies it
    ''' to every header it builds.
    ''' </summary>
    Public Function RearrangeText(ByVal txtIn As String) As String
        Dim Ret As String = txtIn
        Ret = AdjustText(Ret, "Deliver To", "Deliver To", True)

        Ret = AdjustText(Ret, "Requested By", "Requested By", True)

        Ret = AdjustText(Ret, "Ship From", "Ship From", True)
        Return Ret

    End Function
    ''' <summary>
    ''' Targets MostRecentCell, the cell the overlay was last opened over, not the current cell.
    ''' </summary>
    Public Function SaveToCell(ByVal NewValue As String, ByVal tDirection As Direction) As Boolean
        Dim bret As Boolean
        bret = SaveToCell(Me.MostRecentCell, NewValue, tDirection)
        Return bret
    End Function
    ''' <summary>
    ''' Resolves the column name from the current table style and the row through grdDataView, so
    ''' the row number is a view position that follows the filter and sort. The DataRow converts the
    ''' value to the column type, and a conversion failure throws to SaveToCell, which then retries
    ''' with a cleaned value.
    ''' </summary>
    Private Sub SaveToCellBase(ByVal TheCell As DataGridCell, ByVal NewValue As Object)
        ' Primary routine to save to cells.
        '**************************************************************************************************************************************
        Dim colname As String = GridColumnInfo(TheCell.ColumnNumber, GridColumnXInfo.MappingName)
        Dim dv As DataView = grdDataView()

        Dim drv As DataRow = dv.Item(TheCell.RowNumber).Row
        drv.Item(colname) = NewValue

    End Sub
    ''' <summary>
    ''' Uses the same view position and column mapping as SaveToCellBase and trims trailing spaces.
    ''' DBNull comes back as an empty string.
    ''' </summary>
    Public Function CellValue(ByVal TheCell As DataGridCell) As String
        ' Just returns the value of a cell.
        Dim ret As String
        Dim Colname As String = GridColumnInfo(TheCell.ColumnNumber, GridColumnXInfo.MappingName)
        Dim drv As DataRow = grdDataView()(TheCell.RowNumber).Row
        ret = drv.Item(Colname).ToString.TrimEnd
        Return ret

    End Function
    ''' <summary>
    ''' Writes typed text into a cell with type rules. A readonly cell returns False with no message
    ''' and no event. Text longer than the string column's MaxLength asks whether to discard it. Yes
    ''' returns True without writing, No returns False, and neither raises OnCellSave. Boolean
    ''' columns store True for a first character of 1, t or y, and False otherwise or when blank.
    ''' Other types are written as typed. When a write throws, a cleaned value is tried once more.
    ''' </summary>
    Public Function SaveToCell(ByVal TheCell As DataGridCell, ByVal Newvalue As String, ByVal tDirection As Direction) As Boolean

        Dim ret As Boolean = False

        'DO *NOT* SAVE ANY IS to a READONLY cell
        ' o/wise if is readonly cell stuff happens and computer crashes. THe cell is readonly only whe DATA was inserted directly into Dataset
        ' by program, and BEFORE this grid displayed it.
        '-------------------------------------------------------------------------------------------------------------------------------------
        Dim bYesWeSaved As Boolean = True

        bYesWeSaved = Not Me.IsReadonlyCell(TheCell.RowNumber, TheCell.ColumnNumber)

        If bYesWeSaved Then
            Dim oldboolvalue As Boolean = False
            Dim fldname As String = GridColumnInfo(TheCell.ColumnNumber, GridColumnXInfo.MappingName)
            Dim fldtype As String = GridColumnInfo(TheCell.ColumnNumber, GridColumnXInfo.Type).ToLower
            Dim fldLen As Integer = CType(grdDataTable.Columns(fldname), DataColumn).MaxLength
            Try
                If fldtype = "string" And fldLen > 0 And Newvalue.Length > fldLen Then
                    ret = False
                    ' Returning True after a discard lets callers carry on moving as if the save
                    ' succeeded, while the cell keeps its old value.
                    If Main.bsMsgBox(ThisForm, 1010, "Value '" + Newvalue + "' is too long. Max length of " + fldLen.ToString + " exceeded. Discard value?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        ret = True
                    End If
                    Return ret
                ElseIf fldtype = "boolean" Then
                    'may need to adjust datframe BEFORE save
                    If Newvalue Is Nothing OrElse Newvalue.TrimStart.Length = 0 Then
                        SaveToCellBase(TheCell, False)
                    Else
                        Newvalue = Newvalue.Trim.ToLower
                        Select Case Newvalue.Substring(0, 1)
                            Case "1", "t", "y"
                                SaveToCellBase(TheCell, True)
                            Case Else
                                SaveToCellBase(TheCell, False)
                        End Select

                    End If
                    ret = True

                Else
                    SaveToCellBase(TheCell, Newvalue)
                    ret = True

                End If

            Catch ex As Exception
                ' Fallback after a failed write. The text is reshaped for the column type and
                ' written once more, and ret reports whether that second write worked.
                Dim DispValue As String = Newvalue

                Select Case fldtype
                    Case "boolean"
                        DispValue = "false"
                        If Newvalue.Trim.Length > 0 Then
                            Select Case Newvalue.Trim.ToLower.Substring(0, 1)
                                Case "f"
                                Case "n"
                                Case "0"
                                Case Else
                                    DispValue = "true"
                            End Select
                        End If
                    ' Keeps only digits and dots, so signs, letters and units are dropped.
                    ' Example: "12.5kg" becomes "12.5", which a decimal column accepts. An int32
                    ' column still rejects the dot, and "-5" turns into "5".
                    Case "int16", "int32", "int64", "integer", "decimal"
                        Dim numval As String = ""
                        Dim nextchar As String = ""
                        For intLoop As Integer = 0 To Newvalue.Length - 1
                            nextchar = Newvalue.Substring(intLoop, 1)
                            If nextchar >= "0" And nextchar <= "9" Then
                                numval = numval + nextchar
                            ElseIf nextchar = "." Then
                                numval = numval + nextchar
                            End If
                        Next
                        DispValue = numval
                    ' Text with '-', '/' or '.' at index 4 is left as typed. Other text goes
                    ' through CDate and is reformatted as yyyy-MM-dd. If CDate fails, the
                    ' unchanged text is retried.
                    Case "date", "datetime"
                        If Newvalue.Trim.Length > 0 Then
                            If Newvalue.IndexOf("-") = 4 Or Newvalue.IndexOf("/") = 4 Or Newvalue.IndexOf(".") = 4 Then 'do nothing
                            Else
                                Try
                                    DispValue = Format(CDate(Newvalue), "yyyy-MM-dd")
                                Catch exDate As Exception
                                End Try
                            End If
                        End If
                    ' An unlisted type shows a message, yet the raw text is still tried once more
                    ' below.
                    Case Else
                        Main.bsMsgBox(ThisForm, 1020, "Column type '" + fldtype + "' is unknown for Value='" + Newvalue + "'", MsgBoxStyle.Critical)

                End Select

                Try
                    SaveToCellBase(TheCell, DispValue)
                    ret = True
                Catch exdb As Exception
                    ret = False
                End Try

            End Try

            ' The grid is redrawn before OnCellSave so handlers see the new value. A failed write
            ' shows a critical message instead and raises no event.
            If ret Then
                Me.Refresh()
                Dim c As New DataGridCell(TheCell.RowNumber, TheCell.ColumnNumber)
                Dim args As New grdOnSaveEventArgs(c, tDirection)
                RaiseEvent OnCellSave(Me, args)
            Else
                Main.bsMsgBox(ThisForm, 1030, "Unable to save. " + "Column type '" + fldtype + "' is unknown for Value='" + Newvalue + "'", MsgBoxStyle.Critical)
            End If

        End If
        Return ret

    End Function

    ''' <summary>
    ''' Closes popups and saves to the cell, moving nowhere.
    ''' </summary>
    Public Sub CloseAllPopups()
        CloseAllPopups(True)
    End Sub

    ''' <summary>
    ''' Lets the caller skip the save, still with no movement.
    ''' </summary>
    Public Sub CloseAllPopups(ByVal DoSaveToCell As Boolean)
        CloseAllPopups(DoSaveToCell, Direction.None)
    End Sub

    ''' <summary>
    ''' Implemented by derived grids, which own any popup editors. DoSaveToCell says whether their
    ''' pending text should be written first.
    ''' </summary>
    Public MustOverride Sub CloseAllPopups(ByVal DoSaveToCell As Boolean, ByVal Direction As Direction)

    ''' <summary>
    ''' Implemented by derived grids to push the grid's data on.
    ''' </summary>
    Public MustOverride Function SaveToDataTable() As MsgBoxResult

    ''' <summary>
    ''' Implemented by derived grids to write the grid's data to a file.
    ''' </summary>
    Public MustOverride Function SaveToFile() As MsgBoxResult



    Public Sub ForceRowstatesToUpdate()
        ForceRowstatesToUpdate(Nothing)
    End Sub
    ''' <summary>
    ''' Calls EndEdit on every row of the given table, or of the grid's table when dt is Nothing, so
    ''' pending proposed values are committed and RowState reflects them. IsDirty only sees edits
    ''' that went through this. Without a table (a vBindingList source) it does nothing.
    ''' </summary>
    Public Sub ForceRowstatesToUpdate(ByVal dt As DataTable)
        If dt Is Nothing Then dt = grdDataTable()
        If Not dt Is Nothing Then
            For Each dr As DataRow In dt.Rows
                dr.EndEdit()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Setting the style rebuilds the layout at once. The stored value is rebuilt again on every
    ''' Resize.
    ''' </summary>
    Public Property ColumnDisplayStyle() As ColumnDisplayStyle
        Get
            Return m_ColumnDisplayStyle
        End Get
        Set(ByVal Value As ColumnDisplayStyle)
            m_ColumnDisplayStyle = Value
            SetColumnDisplayStyle(Value)
        End Set
    End Property
    Private Sub SetColumnDisplayStyle()
        SetColumnDisplayStyle(TeltaLio.ColumnDisplayStyle.Natural)
    End Sub
    ''' <summary>
    ''' Applies only when the source is a DataTable or DataView with at least one column. It drops
    ''' any style already mapped to the table name, then adds a fresh one from NewTableStyle.
    ''' Natural shows all columns at their preference or caption widths. Columns1 to Columns4 show
    ''' the first n columns sharing the width evenly. BasicList shows only the forced columns at
    ''' preference or caption widths.
    ''' </summary>
    Private Sub SetColumnDisplayStyle(ByVal NewValue As ColumnDisplayStyle)

        ' column widths calculatd so that all extends outer limit of grid(s client width)
        '================================================================================
        If Me.ColumnCount > 0 AndAlso (TypeOf (Me.DataSource) Is DataTable Or TypeOf (Me.DataSource) Is DataView) Then
            Dim tbl As DataTable = grdDataTable()
            If TableStyles.Contains(tbl.TableName) Then TableStyles.Remove(TableStyles.Item(tbl.TableName))

            Select Case NewValue
                Case TeltaLio.ColumnDisplayStyle.Natural
                    '  NumCols=-1 - meaning all. Windows colum width = length of column text
                    TableStyles.Add(NewTableStyle(-1, True))
                Case TeltaLio.ColumnDisplayStyle.Columns1
                    '  exactly n columns spread accross entire screen. 
                    TableStyles.Add(NewTableStyle(1, False))
                Case TeltaLio.ColumnDisplayStyle.Columns2
                    '  exactly n columns spread accross entire screen. 
                    TableStyles.Add(NewTableStyle(2, False))
                Case TeltaLio.ColumnDisplayStyle.Columns3
                    '  exactly n columns spread accross entire screen. 
                    TableStyles.Add(NewTableStyle(3, False))
                Case TeltaLio.ColumnDisplayStyle.Columns4
                    '  exactly n columns spread accross entire screen. 
                    TableStyles.Add(NewTableStyle(4, False))
                ' NewTableStyle turns 4 with UnlimitedWidth into the count of
                ' ForcedColumnNameOrder names found, so the 4 here does not limit the columns.
                Case TeltaLio.ColumnDisplayStyle.BasicList
                    '  n columns (columns 1 2 and 3, so only good for universal files) spread accross entire screen. 
                    '  if a column has no columnwidthbasic entry then given 5. Set all and u wsee the effect. 
                    TableStyles.Add(NewTableStyle(4, True))
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Declares a field on the bound table. A missing column is created with FldType as a full .NET
    ''' type name for System.Type.GetType, such as "System.String". It takes the default value,
    ''' allows nulls and gets MaxLength, except for date types. An existing column of the same type
    ''' gets its MaxLength and default updated. An existing column of another type keeps its type,
    ''' and the values go into extended properties only where those keys are absent, so the first
    ''' value stored wins.
    ''' </summary>
    Public Sub SetDataFieldProps(ByVal FldName As String, ByVal FldType As String, ByVal FldDefault As String, ByVal FldLen As Integer)
        If Me.DataSource Is Nothing Then
            Exit Sub
        End If
        Dim tbl As DataTable

        If TypeOf Me.DataSource Is DataTable Then
            tbl = CType(Me.DataSource, DataTable)
        ElseIf TypeOf Me.DataSource Is DataView Then
            tbl = CType(Me.DataSource, DataView).Table
        Else
            Exit Sub
        End If

        If tbl.Columns.Contains(FldName) = False Then
            Dim dc As DataColumn = New DataColumn(FldName, System.Type.GetType(FldType))
            dc.DefaultValue = FldDefault
            dc.AllowDBNull = True
            Dim typ As String = dc.DataType.Name.ToLower
            ' DataType.Name lowercased is "datetime" for System.DateTime, so date columns never
            ' receive a MaxLength.
            If Not (typ = "date") And Not (typ = "datetime") Then
                dc.MaxLength = FldLen
            End If
            tbl.Columns.Add(dc)
        Else
            Dim xcol As DataColumn = tbl.Columns(FldName)
            Dim xtype As System.Type = xcol.DataType
            xcol.AllowDBNull = True
            If xtype.FullName = FldType Then
                Dim typ As String = xtype.Name.ToLower
                xcol.MaxLength = FldLen
                xcol.DefaultValue = FldDefault
            Else
                If Not xcol.ExtendedProperties.Contains("flddefault") Then xcol.ExtendedProperties.Add("flddefault", FldDefault)
                If Not xcol.ExtendedProperties.Contains("fldlength") Then xcol.ExtendedProperties.Add("fldlength", FldLen.ToString)
                If Not xcol.ExtendedProperties.Contains("fldtype") Then xcol.ExtendedProperties.Add("fldtype", FldType)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Stores the size in the shared preferences as well as applying it, so later grids start at
    ''' the same size.
    ''' </summary>
    Public Sub SetGridFont(ByVal NewSize As Integer)
        Main.gv.Preferences.FontHeight = NewSize
        Me.FontSize = NewSize
    End Sub
    ''' <summary>
    ''' Rebuilds ReadOnlyColumns from ReadOnlyColumnNames against the current display order.
    ''' Clearing first drops indices from an older layout. It must run again after any change of
    ''' table style, because hidden or forced columns shift the indices. The names must be
    ''' lowercase.
    ''' </summary>
    Public Function SetReadOnlyColumns() As Integer
        Me.ReadOnlyColumns.Clear()
        For n As Integer = 0 To Me.ColumnCount - 1
            Dim FldName As String = Me.GridColumnInfo(n, GridColumnXInfo.MappingName).ToLower
            If Me.ReadOnlyColumnNames.Contains(FldName) Then
                Me.ReadOnlyColumns.Add(n)
            End If
        Next
    End Function
    ''' <summary>
    ''' Resizes the scrollbars, growing them toward the cells.
    ''' </summary>
    Public Sub SetScrollBarWidths(ByVal NewValue As Integer)
        SetScrollBarWidths(NewValue, TeltaLio.Expand.Inwards)
    End Sub
    ''' <summary>
    ''' Inwards keeps the outer edges fixed, the vertical bar's right edge and the horizontal bar's
    ''' bottom, and grows toward the cells. Outwards keeps the left and top edges and grows away.
    ''' Example: a vertical bar at Left 227 with Width 13 ends at 240. Inwards with 20 gives Left
    ''' 220 and Width 20, so it still ends at 240.
    ''' </summary>
    Public Sub SetScrollBarWidths(ByVal NewValue As Integer, ByVal Expansion As Expand)
        Select Case Expansion
            Case TeltaLio.Expand.Inwards
                If Not Me.VertScrollBar Is Nothing Then
                    Me.VertScrollBar.Left = Me.VertScrollBar.Right - NewValue
                    Me.VertScrollBar.Width = NewValue
                End If
                If Not Me.HorizScrollBar Is Nothing Then
                    Me.HorizScrollBar.Top = Me.HorizScrollBar.Bottom - NewValue
                    Me.HorizScrollBar.Height = NewValue
                End If
            Case TeltaLio.Expand.Outwards
                If Not Me.VertScrollBar Is Nothing Then
                    Me.VertScrollBar.Width = NewValue
                End If
                If Not Me.HorizScrollBar Is Nothing Then
                    Me.HorizScrollBar.Height = NewValue
                End If
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Searches the grid's own view.
    ''' </summary>
    Public Function SimpleFind(ByVal SeekExpr As String, ByVal SeekValue As String) As Integer
        Return SimpleFind(SeekExpr, SeekValue, Nothing)
    End Function
    ''' <summary>
    ''' Builds a separate view with the same table, row filter and row state filter, sorted by
    ''' SeekExpr, so the caller's view keeps its sort. DataView.Find then needs an exact key match,
    ''' not a prefix. The row it finds is returned by its position in the caller's view, and -1 means
    ''' no match, a Nothing argument or no view. SeekExpr is a sort expression, normally one column name.
    ''' </summary>
    Public Function SimpleFind(ByVal SeekExpr As String, ByVal SeekValue As String, ByVal dv As DataView) As Integer
        '    DataView.Find uses a binary search to locate the requested row. ->  Sort The table by a search column.
        '     Use DataView.Find(value) to locate the row.
        'DataView.Find searches only the current sort column
        '-----------------------------------------------------------------------------------------------------------
        Dim ret As Integer = -1

        If SeekValue Is Nothing Or SeekExpr Is Nothing Then
            Return ret
        End If
        If dv Is Nothing Then
            dv = Me.grdDataView()

        End If

        If dv Is Nothing Then
            ret = -1

        Else


            Dim dx As New DataView
            dx.Table = dv.Table
            dx.RowFilter = dv.RowFilter
            dx.RowStateFilter = dv.RowStateFilter
            dx.Sort = SeekExpr
            ret = dx.Find(SeekValue)
            If ret > -1 Then ret = FindDataRow(dv, dx(ret).Row)
            dx.Dispose()

        End If

        Return ret
    End Function

    ''' <summary>
    ''' Reads the base grid's non-public vertical scrollbar field by reflection, as HsbRef does for
    ''' the horizontal one.
    ''' </summary>
    Private Function VsbRef() As VScrollBar
        Dim Dataprop As Reflection.FieldInfo = MyBase.GetType.GetField("m_sbVert", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.FlattenHierarchy)
        Return CType(Dataprop.GetValue(Me), VScrollBar)
    End Function

    ''' <summary>
    ''' Yes/No/Cancel question owned by the grid's form. Only GetYN uses it.
    ''' </summary>
    Private Function Ync(ByVal id As Integer, ByVal MsgText As String) As MsgBoxResult
        Return Main.bsMsgBox(ThisForm, id, MsgText, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)

    End Function
    ''' <summary>
    ''' Only for EditGrid and Lookup grids, and it works on the first table style, which must exist.
    ''' A stored width is applied with a floor of 5, so a saved 2 shows as 5. A column without a
    ''' stored width records its current one. For a vBindingList the key comes from FileHelper
    ''' column n, so the style's columns must be in FileHelper order.
    ''' </summary>
    Public Sub SetColumnWidthsAsPerPreferences()
        'arls runtime thta we now only grdExistingLPN
        If Me.GridStyle = GridType.EditGrid Or Me.GridStyle = GridType.Lookup Then
            Dim ColName As String
            Dim GridCol As GridColumnStylesCollection = MyBase.TableStyles(0).GridColumnStyles
            For n As Integer = 0 To GridCol.Count - 1
                'workaround, look for file ListMenuItems(), and from this replace all v2BindingList.FileHelper.Columns[x].FldName with dataGrid1Objects_DataGrid.TableStyles[0].GridColumnStyles[x].HeaderText;

                If TypeOf MyBase.DataSource Is vBindingList Then
                    'With Phys Inv moet oransterisk zoine vir spesifieke version of group bly
                    ColName = Me.v2BindingList.FileHelper.Columns(n).FldName.ToUpper
                Else
                    ColName = GridCol(n).MappingName.ToUpper
                End If
                    If Main.gv.Preferences.ColumnWidthPreference.ContainsKey(ColName) Then
                        Dim pref As Integer = Main.gv.Preferences.ColumnWidthPreference(ColName)
                        If pref < 5 Then
                            pref = 5
                        End If
                        GridCol(n).Width = pref
                    Else
                        Main.gv.Preferences.ColumnWidthPreference.Add(ColName, GridCol(n).Width)
                    End If
                Next
            GridCol = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Disposes the overlay and the search box, empties and drops the column lists and Sort2List,
    ''' disposes the popup menu, then lets the base grid dispose. Nothing here can be used after
    ''' this returns.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'Clears all private global objects. Note that the variables NOT explicitly identified here should
        'still automatically disposed at the end of the active scope. 
        '----------------------------------------------------------------------------------------------------------------------------
        If Not TextBox1 Is Nothing Then
            Me.TextBox1.Dispose()
            Me.TextBox1 = Nothing

        End If
        If Not Me.Sort2List Is Nothing Then Me.Sort2List.Clear()
        Me.MostRecentCell = Nothing
        If Not ReadOnlyColumnNames Is Nothing Then Me.ReadOnlyColumnNames.Clear()
        Me.ReadOnlyColumnNames = Nothing
        If Not ReadOnlyColumns Is Nothing Then Me.ReadOnlyColumns.Clear()
        Me.ReadOnlyColumns = Nothing
        If Not Me.DoNotDisplayColumnNames Is Nothing Then Me.DoNotDisplayColumnNames.Clear()
        Me.DoNotDisplayColumnNames = Nothing
        If Not Me.ForcedColumnNameOrder Is Nothing Then Me.ForcedColumnNameOrder.Clear()
        Me.ForcedColumnNameOrder = Nothing
        If Not Me.txtGrdLookupSearchBuffer Is Nothing Then
            Me.txtGrdLookupSearchBuffer.Dispose()
            Me.txtGrdLookupSearchBuffer = Nothing
        End If
        'dispose of combo and datapicker
        'Note that the objects inside a datagrid's textbox collection only gets disposed when the grid itself is disposed.
        'So we do both TextBox and DataGrid cells explcitly in the remove event for those ctls.
        '--------------------------------------------------------------------------------------------------------------------

        Me.Mnu_Popup.Dispose()


        MyBase.Dispose(disposing)

    End Sub
    ''' <summary>
    ''' With the overlay open, a click saves its text into MostRecentCell, with a direction taken
    ''' from the clicked cell relative to the edited one. Rows are compared before columns. The
    ''' overlay is then hidden and focus returns to the grid. Example: editing (3,1) and clicking
    ''' (5,0) saves with Down.
    ''' </summary>
    Private Sub bsBaseDataGridClass_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.TextBox1.Visible Then
            If Me.LastCellHit.HitInfo.Row < Me.MostRecentCell.RowNumber Then
                Me.SaveToCell(Me.MostRecentCell, Me.TextBox1.Text.ToString, Direction.Up)
            ElseIf Me.LastCellHit.HitInfo.Row > Me.MostRecentCell.RowNumber Then
                Me.SaveToCell(Me.MostRecentCell, Me.TextBox1.Text.ToString, Direction.Down)
            ElseIf Me.LastCellHit.HitInfo.Column < Me.MostRecentCell.ColumnNumber Then
                Me.SaveToCell(Me.MostRecentCell, Me.TextBox1.Text.ToString, Direction.Left)
            ElseIf Me.LastCellHit.HitInfo.Column > Me.MostRecentCell.ColumnNumber Then
                Me.SaveToCell(Me.MostRecentCell, Me.TextBox1.Text.ToString, Direction.Right)
            Else
                Me.SaveToCell(Me.MostRecentCell, Me.TextBox1.Text.ToString, Direction.None)
            End If
            Me.TextBox1.Visible = False
            If MyBase.Visible And Not MyBase.Focused Then MyBase.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Ignores row numbers outside 0 to RowCount-1, and unselects only a selected row.
    ''' </summary>
    Private Sub UnselectRow(ByVal RowNumber As Integer)
        If RowNumber >= 0 And RowNumber < Me.RowCount Then
            If IsSelected(RowNumber) Then UnSelect(RowNumber)
        End If
    End Sub
    ''' <summary>
    ''' Unselects the row of the given cell.
    ''' </summary>
    Private Sub UnselectRow(ByVal Cell As DataGridCell)
        UnselectRow(Cell.RowNumber)
    End Sub
    ''' <summary>
    ''' On focus, moves to the first editable column at or right of the current one. If none is
    ''' left, it searches again from column 0. Example: 4 columns with {1,2} readonly and current
    ''' column 1 move to 3. With {2,3} readonly and current column 2 it wraps to 0. With all four
    ''' readonly the search ends at 4, so the cell stays. A -1 lock-all entry is not considered
    ''' here.
    ''' </summary>
    Private Sub bsBaseDataGridClass_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        '---------------------------------------------------------------------------------------------------------------------------
        'If the cell has focus, but the menu does not,then the first (if NOT colno=0) readonly column container the value is loaded.
        'Note the popupnote object attaches the menu to the same parent as the grid is on. Usually a form. 
        Dim xcolno As Integer = Me.CurrentCell.ColumnNumber
        Dim ycolno As Integer = xcolno
        Do While Me.ReadOnlyColumns.Contains(ycolno)
            ycolno = ycolno + 1
        Loop
        If ycolno > Me.ColumnCount - 1 Then
            ycolno = 0
            Do While Me.ReadOnlyColumns.Contains(ycolno)
                ycolno = ycolno + 1
            Loop
        End If
        If ycolno < Me.ColumnCount Then
            Me.CurrentCell = New DataGridCell(Me.CurrentCell.RowNumber, ycolno)
        End If

        '-----------------------------------------------------------------------------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Enter first snaps to LockEditsToColumn when set, then notifies LastCellHit. Because OrElse
    ''' binds looser than And, PageDown comes from the Next key alone or from Alt with 3 on the
    ''' numpad or top row. PageUp works the same way with Prior and 9.
    ''' </summary>
    Private Sub bsBaseDataGridClass_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            If Me.LockEditsToColumn > -1 AndAlso Me.CurrentCell.ColumnNumber <> Me.LockEditsToColumn Then
                Me.CurrentCell = New DataGridCell(Me.CurrentCell.RowNumber, Me.LockEditsToColumn)
            End If
            Me.LastCellHit.KeyDn(Me, Me.CurrentCell)
        ElseIf e.KeyCode = Keys.Next OrElse (e.KeyCode = Keys.NumPad3 Or e.KeyCode = Keys.D3) And e.Alt Then
            'SCPage down
            Dim OldFirstVisibleRow As Integer = Me.FirstVisibleRow
            Dim OldLastVisibleRow As Integer = Me.LastVisibleRow
            Dim OldVisibleRowCount As Integer = Me.VisibleRowCount
            ' A last row cut off by the grid's bottom or hidden under the horizontal scrollbar is
            ' left out. A page then only counts fully visible rows.
            Dim RowAttentionBox As Rectangle = Me.GetCellBounds(OldLastVisibleRow, 0)
            Dim e1 As Boolean = RowAttentionBox.Bottom > Me.ClientSize.Height
            Dim e2 As Boolean = Me.HorizScrollBar.Visible AndAlso RowAttentionBox.Bottom > Me.HorizScrollBar.Top
            If e1 Or e2 Then
                OldLastVisibleRow = OldLastVisibleRow - 1
                OldVisibleRowCount = OldVisibleRowCount - 1
            End If

            'RowAttentionBox.Bottom > Me.Grid.Bounds.Bottom
            'Grid is scrolled down a few pixels to make fully visible. 
            With Me
                ' Fewer rows left than a page goes to the last row. A current row above the last
                ' full row goes to that row. Otherwise it advances a page. Example: 50 rows and 10
                ' visible. Current 3 with last visible 9 goes to 9, and the next press goes to 19.
                ' At 45, 50-45-1=4 is under 10, so it goes to 49.
                If .RowCount - .CurrentRowIndex - 1 < OldVisibleRowCount Then
                    .CurrentRowIndex = .RowCount - 1
                ElseIf .CurrentRowIndex < OldLastVisibleRow Then
                    .CurrentRowIndex = OldLastVisibleRow
                Else
                    .CurrentRowIndex = .CurrentRowIndex + OldVisibleRowCount
                End If
            End With
        ElseIf e.KeyCode = Keys.Prior OrElse (e.KeyCode = Keys.NumPad9 Or e.KeyCode = Keys.D9) And e.Alt Then
            With Me
                'SCPage up
                Dim OldFirstVisibleRow As Integer = .FirstVisibleRow
                Dim OldLastVisibleRow As Integer = .LastVisibleRow
                Dim OldVisibleRowCount As Integer = .VisibleRowCount
                Dim RowAttentionBox As Rectangle = .GetCellBounds(OldLastVisibleRow, 0)
                Dim e1 As Boolean = RowAttentionBox.Bottom > Me.ClientSize.Height
                Dim e2 As Boolean = Me.HorizScrollBar.Visible AndAlso RowAttentionBox.Bottom > Me.HorizScrollBar.Top
                If e1 Or e2 Then
                    OldLastVisibleRow = OldLastVisibleRow - 1
                    OldVisibleRowCount = OldVisibleRowCount - 1
                End If


                'RowAttentionBox.Bottom > Me.Grid.Bounds.Bottom
                'Grid is scrolled up a few pixels to make fully visible. 
                With Me
                    ' Within the first page it goes to row 0. Away from the top visible row it
                    ' goes to that row. Otherwise it goes back a page. Example: with 10 visible
                    ' and first visible row 20, current 25 goes to 20, and the next press to 10.
                    ' Current 7 is within the first page and goes to 0.
                    If .CurrentRowIndex <= OldVisibleRowCount - 1 Then
                        .CurrentRowIndex = 0
                    ElseIf .CurrentRowIndex <> OldFirstVisibleRow Then
                        .CurrentRowIndex = OldFirstVisibleRow
                    Else
                        .CurrentRowIndex = .CurrentRowIndex - OldVisibleRowCount
                    End If
                End With
            End With
        End If
    End Sub
    Private Sub bsBaseDataGridClass_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Vertical arrows end a soft lookup, so the typed letters are cleared and their box
        ' hidden.
        If e.KeyCode = Keys.Down Or e.KeyCode = Keys.Up Then
            Me.txtGrdLookupSearchBuffer.Text = ""
            Me.txtGrdLookupSearchBuffer.Visible = False
        ElseIf e.KeyCode = Keys.Enter Then
            ' Enter release completes the press that KeyDown started. A release with no matching
            ' press resets the tracker and is swallowed.
            If Me.LastCellHit.WaitingForUp Then
                Me.LastCellHit.KeyUp(Me, Me.CurrentCell)
            Else
                Me.LastCellHit.Reset()
                e.Handled = True
            End If
        End If


    End Sub
    Private Sub bsBaseDataGridClass_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim a As Boolean = True
    End Sub
    ''' <summary>
    ''' Starts a press in LastCellHit, recording the point and the hit under it, so the Click,
    ''' MouseDown and MouseUp handlers that follow know what was tapped.
    ''' </summary>
    Private Sub bsBaseDataGridClass_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.LastCellHit.MouseDn(Me, e)
    End Sub
    ''' <summary>
    ''' The search buffer is positioned in parent coordinates, so it moves to the grid's new parent.
    ''' </summary>
    Private Sub bsBaseDataGridClass_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not Me.Parent Is Nothing Then Me.Parent.Controls.Add(Me.txtGrdLookupSearchBuffer)
    End Sub
    ''' <summary>
    ''' ColumnResize stores every column's width, not only the resized one, in the preferences under
    ''' the uppercase name, using the same key rule as SetColumnWidthsAsPerPreferences. A click on a
    ''' column header sorts by that column through sort2 when sorting is allowed, columns exist,
    ''' headers are visible and the hit has a column. Other hits do nothing here.
    ''' </summary>
    Private Sub bsBaseDataGridClass_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        'This gets called directly off windows hook. 
        'LastCellHit object will get popualted. If a signature then it does it all  - otherwise mus
        '---------------------------------------------------------------------------------------------------------------------------

        Me.LastCellHit.MouseUp()

        If Not Me.LastCellHit.HitInfo Is Nothing Then
            Select Case Me.LastCellHit.HitInfo.Type
                Case DataGrid.HitTestType.ColumnResize
                    'Save colum widths in preference .xml
                    Dim ColName As String
                    Dim GridCol As GridColumnStylesCollection = MyBase.TableStyles(0).GridColumnStyles
                    For n As Integer = 0 To GridCol.Count - 1
                        'workaround, look for file ListMenuItems(), and from this replace all v2BindingList.FileHelper.Columns[x].FldName with dataGrid1Objects_DataGrid.TableStyles[0].GridColumnStyles[x].HeaderText;
                        If TypeOf MyBase.DataSource Is vBindingList Then
                            'With Phys Inv moet oransterisk zoine vir spesifieke version of group bly
                            ColName = Me.v2BindingList.FileHelper.Columns(n).FldName.ToUpper
                        Else
                            ColName = GridCol(n).MappingName.ToUpper
                        End If

                        If Main.gv.Preferences.ColumnWidthPreference.ContainsKey(ColName) Then
                            Main.gv.Preferences.ColumnWidthPreference.Item(ColName) = GridCol(n).Width
                        Else
                            Main.gv.Preferences.ColumnWidthPreference.Add(ColName, GridCol.Item(n).Width)
                        End If
                    Next
                    GridCol = Nothing

                Case DataGrid.HitTestType.ColumnHeader
                    If Me.AllowSorting AndAlso Me.ColumnCount > 0 AndAlso Me.ColumnHeadersVisible AndAlso Me.LastCellHit.HitInfo.Column >= 0 Then
                        Me.sort2(Me, Me.LastCellHit.HitInfo.Column)
                    End If

                Case Else

                    'do nothing. When processing cell we need to know if up or down left or rightetc. 

            End Select

        End If


    End Sub
    ''' <summary>
    ''' After a horizontal scroll the overlay is realigned to column 1 of the current row, then
    ''' hidden when its left edge falls past the thresholds set by the row headers, the grid's left
    ''' side, the scrollbar or the right edge.
    ''' </summary>
    Private Sub bsBaseDataGridClass_OnHsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Hide the textbox when scrollbar position changes - otherwise the textbox floats on the screen
        'relative to the screan and NOT the active cell within the grid. 
        '------------------------------------------------------------------------------------------------------------------
        If Me.TextBox1.Visible Then
            Me.TextBox1.Bounds = Me.CalcTextBoxBounds(Me.GetCellBounds(Me.CurrentRowIndex, 1))
            If MyBase.RowHeadersVisible Then
                If Me.TextBox1.Left < 20 Then Me.TextBox1.Visible = False
            Else
                If Me.TextBox1.Left < 0 Then Me.TextBox1.Visible = False
            End If
            If Me.VertScrollBar.Visible Then
                If Me.TextBox1.Left > Me.VertScrollBar.Left - 5 Then Me.TextBox1.Visible = False
            Else
                If Me.TextBox1.Left > Me.Right - 5 Then Me.TextBox1.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' After a vertical scroll the overlay is realigned the same way and hidden once its top rises
    ''' more than 4 above the grid's top.
    ''' </summary>
    Private Sub bsBaseDataGridClass_OnVsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Hide the textbox when scrollbar position changes - otherwise the textbox floats on the screen
        'relative to the screan and NOT the active cell within the grid. 
        '------------------------------------------------------------------------------------------------------------------
        If Me.TextBox1.Visible Then
            Me.TextBox1.Bounds = Me.CalcTextBoxBounds(Me.GetCellBounds(Me.CurrentRowIndex, 1))
            If Me.TextBox1.Top < -4 Then Me.TextBox1.Visible = False

        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the table style so column widths fit the new size.
    ''' </summary>
    Private Sub bsBaseDataGridClass_Resize(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.SetColumnDisplayStyle(Me.m_ColumnDisplayStyle)

    End Sub
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)
    End Sub
    ''' <summary>
    ''' Escape hides the overlay without saving and returns the current cell to MostRecentCell. Up
    ''' and Down save only when the text differs from the current cell's displayed value. A refused
    ''' save leaves the overlay open and the cell unchanged. Otherwise the overlay is hidden, the
    ''' grid takes focus and the cell moves one row.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                'clear any currently entered value
                'Windows control positioned on grid but after a lookup type text box MIGHT be popped. 
                If Me.TextBox1.Visible Then
                    Me.TextBox1.Visible = False
                    e.Handled = True
                    If Me.Visible And Not Me.Focused Then Me.Focus()
                    Me.CurrentCell = New DataGridCell(Me.MostRecentCell.RowNumber, Me.MostRecentCell.ColumnNumber)
                End If

            Case Keys.Up
                If Not Me.TextBox1.Text = Me.Item(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber).ToString Then
                    If Not Me.SaveToCell(Me.TextBox1.Text, Direction.Up) Then
                        e.Handled = True
                        Exit Sub
                    End If
                End If

                If Me.TextBox1.Visible Then Me.TextBox1.Visible = False
                If Me.Visible And Not Me.Focused Then Me.Focus()
                Me.MovePerDirection(Direction.Up)

                e.Handled = True
            Case Keys.Down
                If Not Me.TextBox1.Text = Me.Item(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber).ToString Then
                    If Not Me.SaveToCell(Me.TextBox1.Text, Direction.Down) Then
                        e.Handled = True
                        Exit Sub
                    End If
                End If
                If Me.TextBox1.Visible Then Me.TextBox1.Visible = False
                If Me.Visible And Not Me.Focused Then Me.Focus()
                Me.MovePerDirection(Direction.Down)
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Saves the overlay text into MostRecentCell when it differs from the current cell, then hides
    ''' the overlay. It returns False only when SaveToCell refuses, and then the overlay stays open.
    ''' The grid takes focus either way. MovePerDirection calls it for Down on the last row.
    ''' </summary>
    Public Function SaveExitTextBox() As Boolean
        Dim ret As Boolean = True
        If Me.TextBox1.Visible Then
            If Not Me.TextBox1.Text = Me.Item(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber).ToString Then
                If Not Me.SaveToCell(Me.TextBox1.Text, Direction.Down) Then
                    Return False
                End If
            End If
            Me.TextBox1.Visible = False
        End If
        If Not Me.Focused Then Me.Focus()

        Return ret

    End Function

    ''' <summary>
    ''' Lowercase letters are inserted uppercase at the caret, and the default key handling is
    ''' suppressed. On Enter, an InputGrid row whose sigflag is not "N" asks Main.GetSignature. It
    ''' passes whether the typed text differs from the stored "value", ignoring trailing spaces. The
    ''' cell then moves by TextBoxMovementAferEnterKey, after changed overlay text has been saved
    ''' into MostRecentCell.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        'TEXTBOX EVENTS =======================================================================================================================================
        'This event applies to all contexts... EXCEPT text contained in signature clases in which other routine handles signature and entertext boxes.
        'Both us replaces lower case letters wioth captial letter automatically. 
        ' first variable is the textboxbase object, which it is NOT, is a textbox. 
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        If Char.IsLetter(e.KeyChar) Then
            If Char.IsLower(e.KeyChar) Then
                Dim CursorPos As Integer = TextBox1.SelectionStart
                TextBox1.Text = TextBox1.Text.Insert(CursorPos, Char.ToUpper(e.KeyChar).ToString)
                TextBox1.SelectionStart = CursorPos + 1
                e.Handled = True
            End If
        ElseIf e.KeyChar = Chr(13) Then
            'Default handling of characters easy - just send to grid cell. Control char return for sig and text control handled here.
            '----------------------------------------------------------------------------------------------------------------------------
            If Me.GridStyle = GridType.InputGrid AndAlso Not Me.grdDataRow(Me.dtInputRowNumber).Item("sigflag").ToString = "N" Then
                Dim DoCalcDBValue As Boolean = Not (Me.grdDataRow(dtInputRowNumber).Item("value").ToString.TrimEnd = TextBox1.Text.TrimEnd)
                Main.GetSignature(Me.ThisForm, Me, dtInputRowNumber, DoCalcDBValue)
            End If

            'Save value to cell n go down one
            If Not TextBox1.Text = Me.Item(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber).ToString Then
                If Not Me.SaveToCell(TextBox1.Text, TextBoxMovementAferEnterKey) Then
                    e.Handled = True
                    Exit Sub
                End If
            End If
            If TextBox1.Visible Then TextBox1.Visible = False
            MovePerDirection(TextBoxMovementAferEnterKey)
            If Me.Visible And Not Me.Focused Then Me.Focus()
            e.Handled = True
        End If


    End Sub

    ''' <summary>
    ''' A click inside the overlay saves changed text into MostRecentCell and closes the overlay.
    ''' Unchanged text leaves it open for more typing.
    ''' </summary>
    Private Sub TextBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBox1.MouseDown
        'Saves mosr recent data. 
        '=============================================================================================================================================
        If TextBox1.Text <> Me.Item(MostRecentCell.RowNumber, MostRecentCell.ColumnNumber).ToString Then
            SaveToCell(Me.TextBox1.Text, Direction.Down)
            TextBox1.Visible = False
            If Me.Visible And Not Me.Focused Then Me.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Hidden when the buffer is empty or the grid is not visible. Otherwise it sits above the
    ''' current cell, shifted right, with cell bounds moved into parent coordinates by adding the
    ''' grid's Top and Left, so the box must share the grid's parent. Example: grid Top 40, cell Y
    ''' 10 and box height 20 put Top at 30, which is above the grid, so it moves below the cell.
    ''' Past the grid's right edge it shifts left.
    ''' </summary>
    Public Sub RefreshSearchbufVisibility()
        'used for grid 'soft' direct lookups to show a search textbox of last letters sreen. 
        If String.IsNullOrEmpty(Me.txtGrdLookupSearchBuffer.Text) OrElse Not MyBase.Visible Then
            Me.txtGrdLookupSearchBuffer.Visible = False
        Else
            If Not Me.txtGrdLookupSearchBuffer.Visible Then
                Me.txtGrdLookupSearchBuffer.BringToFront()
                Me.txtGrdLookupSearchBuffer.Visible = True
            End If
            Dim CellBox As Rectangle = Me.GetCellBounds(CurrentCell.RowNumber, CurrentCell.ColumnNumber)
            CellBox.Y = CellBox.Y + Me.Top
            CellBox.X = CellBox.X + Me.Left
            'the cellbox is by default VERY tall - this base on full row height. If there is only ONE row then its huge - which 
            Me.txtGrdLookupSearchBuffer.Top = CType(CellBox.Top - Me.txtGrdLookupSearchBuffer.Height, Integer)
            Me.txtGrdLookupSearchBuffer.Left = CType(CellBox.Left + 20, Integer)

            If Me.txtGrdLookupSearchBuffer.Top < Me.Top Then
                'If there is no space above the cell then put the textbox below the cell.
                Me.txtGrdLookupSearchBuffer.Top = CellBox.Bottom + 5
            End If
            If Me.txtGrdLookupSearchBuffer.Right > Me.Right Then
                'like if the screen is too small and full Text word is longer than one screen width then we just shiuft it left so it cover
                'covers part of the word already typed - but is tehre is a number longer than the remaining space pn the screen then the 
                ' entire serach ut it remainds visible. 
                Me.txtGrdLookupSearchBuffer.Left = CType(Me.Right - Me.txtGrdLookupSearchBuffer.Width - 5, Integer)
            End If

        End If

    End Sub
    '==============================================================================================================================================
    ' Next suite of routines uses reflection and various tricks to CIRCUMVENT our current problems with .NET RC1 (finals release unknown). As much
    ' as possible, routines needed to intervent when DataSources r changed somehow shoule be fields of this class, if it doesn't negative
    ' consequences to doing so. Sorry for mess. 
    '==============================================================================================================================================

    Public Function grdCurrentDataView() As DataView
        ' The view the grid reads. A DataTable source gives its DefaultView.
        Dim ret As DataView = CType(grdCurrentDvt(True), DataView)
        Return ret
    End Function
    ''' <summary>
    ''' The table behind the grid, whichever of the two types is bound.
    ''' </summary>
    Public Function grdCurrentDataTable() As DataTable
        Dim ret As DataTable = CType(grdCurrentDvt(False), DataTable)
        Return ret

    End Function
    ''' <summary>
    ''' DataSource must not be Nothing, since GetType is called on it. Only the exact DataTable and
    ''' DataView types are handled, and others return Nothing.
    ''' </summary>
    Public Function grdCurrentDvt(ByVal ReturnView As Boolean) As Object
        Dim typ As String = Me.DataSource.GetType.ToString
        Dim tbl As DataTable
        Dim View1 As DataView


        Select Case typ
            Case "System.Data.DataTable"
                tbl = CType(Me.DataSource, DataTable)
                View1 = tbl.DefaultView
            Case "System.Data.DataView"
                View1 = CType(Me.DataSource, DataView)
                tbl = View1.Table
            Case Else
                Return Nothing
        End Select

        If ReturnView Then
            Return View1
        Else
            Return tbl
        End If

    End Function

    ''' <summary>
    ''' Looks up the entry cell with no row given, which only an InputGrid can resolve.
    ''' </summary>
    Private Function EntryCell(ByVal FldName As String) As DataGridCell
        Return EntryCell(FldName, -1)
    End Function


    ''' <summary>
    ''' Maps a field to the cell holding its value. An EditGrid uses the given row and the column
    ''' from ColumnIndexOf. An InputGrid uses the row whose "field" matches and the
    ''' LockEditsToColumn column. Any other grid type gives (-1,-1).
    ''' </summary>
    Private Function EntryCell(ByVal FldName As String, ByVal EditGridRowNumber As Integer) As DataGridCell
        Dim RowNo As Integer = -1
        Dim ColNo As Integer = -1
        Select Case Me.GridStyle
            Case GridType.EditGrid
                'find out ColNO
                RowNo = EditGridRowNumber
                ColNo = Me.ColumnIndexOf(FldName)
            Case GridType.InputGrid
                RowNo = Me.InputRowIndexOf(FldName)
                ColNo = Me.LockEditsToColumn
        End Select


        Return New DataGridCell(RowNo, ColNo)
    End Function
    ''' <summary>
    ''' Takes the row from a cell, for EditGrid lookups.
    ''' </summary>
    Private Function EntryCell(ByVal FldName As String, ByVal Cell As DataGridCell) As DataGridCell
        Return EntryCell(FldName, Cell.RowNumber)
    End Function
    ''' <summary>
    ''' Passes row -1, which resolves only in an InputGrid, so an EditGrid must use an overload that
    ''' gives a row.
    ''' </summary>
    Public Property EntryValue(ByVal FldName As String) As Object
        Get
            Return Me.EntryValue(FldName, -1)
        End Get
        Set(ByVal Value As Object)
            Me.EntryValue(FldName, -1) = value

        End Set
    End Property
    ''' <summary>
    ''' Reads or writes through the grid's Item indexer. Any -1 coordinate throws an exception
    ''' naming the field, the row asked for, the coordinates found and the grid's row and column
    ''' ranges.
    ''' </summary>
    Public Property EntryValue(ByVal FldName As String, ByVal EditGridRowNumber As Integer) As Object
        Get
            Dim cell As DataGridCell = EntryCell(FldName, EditGridRowNumber)
            If cell.RowNumber <> -1 AndAlso cell.ColumnNumber <> -1 Then
                Return Me.Item(cell.RowNumber, cell.ColumnNumber)
            End If
            Throw New Exception(String.Format("Field name [{0}], Cell Row [{1}] resulted in Cell Coordinates [{2},{3}]. Grid=[{4}..{5},{6}..{7}]", FldName, EditGridRowNumber, cell.RowNumber, cell.ColumnNumber, 0, Me.RowCount, 0, Me.ColumnCount))

        End Get
        Set(ByVal Value As Object)
            Dim cell As DataGridCell = EntryCell(FldName, EditGridRowNumber)
            If cell.RowNumber <> -1 AndAlso cell.ColumnNumber <> -1 Then
                Me.Item(cell.RowNumber, cell.ColumnNumber) = value
                Exit Property
            End If
            Throw New Exception(String.Format("Field name [{0}], Cell Row [{1}] resulted in Cell Coordinates [{2},{3}]. Grid=[{4}..{5},{6}..{7}]", FldName, EditGridRowNumber, cell.RowNumber, cell.ColumnNumber, 0, Me.RowCount, 0, Me.ColumnCount))

        End Set
    End Property
    ''' <summary>
    ''' Takes the row from a cell for EditGrid access.
    ''' </summary>
    Public Property EntryValue(ByVal FldName As String, ByVal Cell As DataGridCell) As Object
        Get
            Return EntryValue(FldName, Cell.RowNumber)
        End Get
        Set(ByVal Value As Object)
            Me.EntryValue(FldName, Cell.RowNumber) = value

        End Set
    End Property


    '===============================================================================================================
    '  ####ITEM section ####
    '===============================================================================================================

    Public ReadOnly Property CurrentTableStyle() As DataGridTableStyle
        Get
            ' Returns the style whose mapping name matches the source. A vBindingList is matched
            ' by its runtime type name, and tables and views by the table name. It returns Nothing
            ' when there are no styles or none matches, and GridColumnInfo and ColumnIndexOf then
            ' fall back or give up.
            If MyBase.TableStyles.Count > 0 Then
                Dim TableName As String = Nothing

                If TypeOf Me.DataSource Is vBindingList Then

                    TableName = Me.DataSource.GetType().Name 'column object
                ElseIf TypeOf Me.DataSource Is DataTable Then
                    TableName = CType(Me.DataSource, DataTable).TableName
                ElseIf TypeOf Me.DataSource Is DataView Then
                    TableName = CType(Me.DataSource, DataView).Table.TableName
                End If
                If TableName Is Nothing Then
                    Return Nothing
                Else
                    If MyBase.TableStyles.Contains(TableName) Then
                        Return MyBase.TableStyles.Item(TableName)
                    End If
                End If
            End If

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Position in the source's own column list, counting hidden columns, so it can differ from a
    ''' display index. It returns -1 for no source or a missing name.
    ''' </summary>
    Public ReadOnly Property DataSourceIndexOf(ByVal FldName As String) As Integer
        Get
            If Not MyBase.DataSource Is Nothing Then
                If TypeOf MyBase.DataSource Is vBindingList Then
                    Return CType(MyBase.DataSource, vBindingList).FileHelper.ColumnOffsetOf(FldName)
                ElseIf TypeOf MyBase.DataSource Is DataView Then
                    Return CType(MyBase.DataSource, DataView).Table.Columns.IndexOf(FldName)
                ElseIf TypeOf MyBase.DataSource Is DataTable Then
                    Return CType(MyBase.DataSource, DataTable).Columns.IndexOf(FldName)
                End If


            End If

            Return -1
        End Get
    End Property
    ''' <summary>
    ''' Row index meaning depends on the source: through a DataView it follows the view's filter and
    ''' sort, on a DataTable it is the raw row. TypeOf on Nothing is False, so with no source this
    ''' returns Nothing.
    ''' </summary>
    Public ReadOnly Property DataSourceValueOf(ByVal FldName As String, ByVal RecordNo As Integer) As Object
        Get
            If TypeOf MyBase.DataSource Is vBindingList Then
                Return CType(MyBase.DataSource, vBindingList).CellValue(RecordNo, FldName)
            ElseIf TypeOf MyBase.DataSource Is DataView Then
                Return CType(MyBase.DataSource, DataView).Item(RecordNo).Item(FldName)
            ElseIf TypeOf MyBase.DataSource Is DataTable Then
                Return CType(MyBase.DataSource, DataTable).Rows(RecordNo).Item(FldName)
            End If

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Same row rules as the name overload, with the column given by source position.
    ''' </summary>
    Public ReadOnly Property DataSourceValueOf(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Object
        Get
            If TypeOf MyBase.DataSource Is vBindingList Then
                Return CType(MyBase.DataSource, vBindingList).CellValue(RowIndex, ColumnIndex)
            ElseIf TypeOf MyBase.DataSource Is DataView Then
                Return CType(MyBase.DataSource, DataView).Item(RowIndex).Item(ColumnIndex)
            ElseIf TypeOf MyBase.DataSource Is DataTable Then
                Return CType(MyBase.DataSource, DataTable).Rows(RowIndex).Item(ColumnIndex)
            End If

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Counts every source column, including ones the grid hides.
    ''' </summary>
    Public ReadOnly Property DataSourceColumnCount() As Integer
        get

            If MyBase.DataSource Is Nothing Then 
	            Return 0
            End If
            If TypeOf MyBase.DataSource Is vBindingList Then
                Return CType(MyBase.DataSource, vBindingList).FileHelper.Columns.Count
            ElseIf TypeOf MyBase.DataSource Is DataTable Then
                Return CType(MyBase.DataSource, DataTable).Columns.Count
            ElseIf TypeOf MyBase.DataSource Is DataView Then
                Return CType(MyBase.DataSource, DataView).Table.Columns.Count
            End If


            Return 0
        End Get
    End Property

    ''' <summary>
    ''' For a DataView this counts every row of the underlying table, not just the filtered rows
    ''' RowCount reports.
    ''' </summary>
    Public ReadOnly Property DataSourceRowCount() As Integer
        get
            If MyBase.DataSource is Nothing Then
                Return 0
            End If

            If TypeOf MyBase.DataSource is vBindingList Then
                Return CType(MyBase.DataSource, vBindingList).Count
            ElseIf TypeOf MyBase.DataSource is DataTable Then
                Return CType(MyBase.DataSource, DataTable).Rows.Count
            ElseIf TypeOf MyBase.DataSource is DataView Then
                Return CType(MyBase.DataSource, DataView).Table.Rows.Count
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Name of the source column at a source position, not a display index.
    ''' </summary>
    Public ReadOnly Property DataSourceFieldName(ByVal ColumnIndex As Integer) As String
        Get
            If TypeOf Me.DataSource Is vBindingList Then
                Return CType(Me.DataSource, vBindingList).FileHelper.Columns.Item(ColumnIndex).FldName
            ElseIf TypeOf Me.DataSource Is DataTable Then
                Return CType(Me.DataSource, DataTable).Columns.Item(ColumnIndex).ColumnName
            ElseIf TypeOf Me.DataSource Is DataView Then
                Return CType(Me.DataSource, DataView).Table.Columns.Item(ColumnIndex).ColumnName
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Searches the current style's mapping names, lowercased, for FldName as given, so callers
    ''' must pass it in lowercase. Without a style, it falls back to the source position. It returns
    ''' -1 for Nothing or no match.
    ''' </summary>
    Public ReadOnly Property ColumnIndexOf(ByVal FldName As String) As Integer
        Get

            Dim GridCol As GridColumnStylesCollection

            Dim ColNo As Integer
            Dim TableStyle As DataGridTableStyle

            Dim Ret As Integer = -1

            If Not FldName Is Nothing Then
                TableStyle = Me.CurrentTableStyle
                If Not TableStyle Is Nothing Then
                    'for FldName search 
                    Dim n As Integer
                    GridCol = TableStyle.GridColumnStyles
                    For n = 0 To GridCol.Count - 1
                        If GridCol(n).MappingName.ToLower = FldName Then
                            Ret = n
                            Exit For
                        End If
                    Next
                    GridCol = Nothing
                Else
                    Ret = Me.DataSourceIndexOf(FldName)
                End If

            End If

            Return Ret

        End Get
    End Property

    ''' <summary>
    ''' Only meaningful for InputGrids, whose rows each describe one field in a "field" column. The
    ''' match ignores case.
    ''' </summary>
    Public ReadOnly Property InputRowIndexOf(ByVal FldName As String) As Integer
        Get
            'returns ROW INDEX given a fldname for InputGrids only.
            '=============================================================================================
            If Not FldName Is Nothing Then
                Dim fldColNo As Integer = Me.DataSourceIndexOf("field")
                Dim reccount As Integer = Me.DataSourceRowCount
                Dim ncolcount As Integer = Me.DataSourceColumnCount

                FldName = FldName.ToLower
                If (fldColNo > -1) And (fldColNo < ncolcount) Then
                    For i As Integer = 0 To reccount - 1
                        If CType(Me.DataSourceValueOf("field", i), String).ToLower = FldName Then
                            Return i
                        End If
                    Next
                End If
            End If

            Return -1

            '=====================================================================
        End Get
    End Property

    ''' <summary>
    ''' For an InputGrid it returns the trimmed "caption" of the row whose "field" matches. For
    ''' EditGrid and Lookup grids it returns the trimmed header of the style column with that
    ''' mapping name. Otherwise it returns Nothing.
    ''' </summary>
    Public ReadOnly Property [CaptionOf](ByVal FldName As String) As String
        Get
            Dim TableStyle As DataGridTableStyle
            Dim GridCol As GridColumnStylesCollection

            Dim Ret As String = Nothing

            If Not FldName Is Nothing Then
                If Me.GridStyle = GridType.InputGrid Then
                    'find caption that equals fldname 
                    'find tbl row that corresponds tot his
                    '=====================================================================
                    Dim fldColNo As Integer = Me.DataSourceIndexOf("field")
                    Dim reccount As Integer = Me.DataSourceRowCount
                    Dim ncolcount As Integer = Me.DataSourceColumnCount

                    FldName = FldName.ToLower
                    If (fldColNo > -1) And (fldColNo < ncolcount) Then
                        For i As Integer = 0 To reccount - 1
                            If CType(Me.DataSourceValueOf("field", i), String).ToLower = FldName Then
                                Return Me.DataSourceValueOf("caption", i).ToString.Trim
                            End If
                        Next
                    End If
                    '=====================================================================
                ElseIf Me.GridStyle = GridType.EditGrid Or Me.GridStyle = GridType.Lookup Then

                    If Not Me.CurrentTableStyle Is Nothing AndAlso Me.CurrentTableStyle.GridColumnStyles.Contains(FldName) Then
                        Return Me.CurrentTableStyle.GridColumnStyles.Item(FldName).HeaderText.Trim
                    End If
                End If
            End If

            Return Ret

        End Get
    End Property

    '==============================================================================================================================================

    'suite of variables and routines needed to handle buitn dictinary sort - combined with one that allows additional fields to be entered
    'to create a hierachial dictionary type sort. 
    '==============================================================================================================================================
    Public Event OnSortBegin(ByVal sender As Object, ByVal e As grdSortEventArgs)
    ''' <summary>
    ''' Raised after every sort attempt with the list and whether the sort was applied.
    ''' </summary>
    Public Event OnSortEnd(ByVal sender As Object, ByVal e As grdSortEventArgs)
    ''' <summary>
    ''' Accumulated sort fields. Item(0) is the primary field that decides the column check and the
    ''' vBindingList sort, and SortString is the full expression applied to views.
    ''' </summary>
    Public Sort2List As SortItemList


    ''' <summary>
    ''' Re-sorts with the accumulated list.
    ''' </summary>
    Public Function sort2() As Boolean
        Return sort2(Me.Sort2List)

    End Function
    ''' <summary>
    ''' Adds a field to the list, then sorts.
    ''' </summary>
    Public Function sort2(ByVal NewFldName As String) As Boolean
        Me.Sort2List.AddSortField(NewFldName)
        Return Me.sort2()
    End Function
    ''' <summary>
    ''' Adds the field shown in that grid column, then sorts. A header click arrives here.
    ''' </summary>
    Public Function sort2(ByVal CallingGrid As DataGridExposed, ByVal ColumnNumber As Integer) As Boolean
        Me.Sort2List.AddSortField(CallingGrid, ColumnNumber)
        Return Me.sort2()
    End Function

    ''' <summary>
    ''' An OnSortBegin handler that sets Handled takes over, and its Sorted value is returned.
    ''' Otherwise sorting needs a source, a non-empty list, at least one row and a primary field
    ''' shown as a column. It keeps the same record current. Example: current index 2 holds row R,
    ''' and after sorting R sits at 7, so CurrentRowIndex becomes 7. The cursor is restored and
    ''' OnSortEnd raised in every case.
    ''' </summary>
    Public Function sort2(ByVal SortList As SortItemList) As Boolean
        Dim Cancel As Boolean = False
        Dim args As New grdSortEventArgs(SortList, Cancel)
        RaiseEvent OnSortBegin(Me, args)

        If args.Handled Then
            Return args.Sorted
        End If
        Dim Ret As Boolean = False
        Dim sortstr As String

        Dim oldcursor As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor

        If Not Me.DataSource Is Nothing AndAlso SortList IsNot Nothing AndAlso SortList.Count > 0 AndAlso Me.RowCount > 0 Then
            'Return in the current view the row number that the passed rowno (which MIGHT be filtered whicj means the new rotation is 
            'probably completely different) equates to. 
            Dim sortcol As Integer

            sortstr = SortList.SortString
            sortcol = Me.ColumnIndexOf(SortList.Item(0).FldName)
            Dim startRowNo As Integer = 0

            If sortcol > -1 Then
                Dim newrowno As Integer = Me.CurrentRowIndex
                Dim foundrow As Integer = 0
                'New section using vBindingList
                If TypeOf (Me.DataSource) Is vBindingList Then
                    Dim vSource As vBindingList = CType(Me.DataSource, vBindingList)
                    ' A vBindingList is sorted by the primary field and its direction only. Record
                    ' numbers map the old current row to its new position.
                    Dim PropDesc As PropertyDescriptor = Me.CurrentTableStyle.GridColumnStyles(SortList.Item(0).FldName).PropertyDescriptor
                    Dim recno As Integer = vSource.CurrentRecordOf(newrowno)
                    vSource.ApplySort(PropDesc, SortList.Item(0).Direction)
                    foundrow = vSource.CurrentRowOf(recno)
                    vSource = Nothing
                ElseIf TypeOf (Me.DataSource) Is DataView Then

                    Dim dv As DataView = CType(Me.DataSource, DataView)
                    Dim drToFind As DataRow = dv(newrowno).Row
                    ' A DataView takes the full sort string. The remembered DataRow is then found
                    ' again by a linear scan.
                    dv.Sort = sortstr

                    For ncount As Integer = 0 To dv.Count - 1
                        Dim currentViewdr As DataRow = dv.Item(ncount).Row
                        If currentViewdr.Equals(drToFind) Then
                            foundrow = ncount
                            Exit For
                        End If
                    Next
                    dv = Nothing

                ElseIf TypeOf (Me.DataSource) Is DataTable Then

                    Dim tbl As dataTable = CType(Me.DataSource, DataTable)
                    ' The starting row is taken from the DefaultView at the grid position, then
                    ' located in the re-sorted DefaultView.
                    Dim startingRow As DataRow = tbl.DefaultView.Item(newrowno).Row
                    tbl.DefaultView.Sort = sortstr

                    For ncount As Integer = 0 To tbl.DefaultView.Count - 1
                        Dim thiscurrenciewRow As DataRow = tbl.DefaultView.Item(ncount).Row
                        If thiscurrenciewRow.Equals(startingRow) Then
                            foundrow = ncount
                            Exit For
                        End If
                    Next
                    tbl = Nothing

                End If
                ' foundrow stays 0 if the remembered row is not found, so the grid then goes to
                ' the top.
                Me.CurrentRowIndex = foundrow
                Ret = True

            End If
        End If

        Me.Refresh()
        Cursor.Current = oldcursor
        Dim args2 As New grdSortEventArgs(SortList, Ret)
        RaiseEvent OnSortEnd(Me, args2)

        Return Ret


    End Function
End Class
End Namespace
