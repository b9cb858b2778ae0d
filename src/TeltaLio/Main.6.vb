Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports TeltaLio.vFile
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace TeltaLio
Partial Module Main

#Region "Lookup Grid w/prefs lookup assignment and field indexing routines"
    ''' <summary>
    ''' Finds where a lookup field lands in the calling grid and returns -1 if nothing matches. For
    ''' an EditGrid the index is a column; for an InputGrid it is a row, because each row describes
    ''' one field through its "field" and "caption" columns. A position matches on the exact name,
    ''' on the location prefix overlay, on the ud_ rules, on a fixed alias, or finally on the
    ''' caption.
    ''' </summary>
    Public Function AdjustedTargetRow( _
    ByVal CallingGrid As bsBaseDataGridClass, _
    ByVal LookupFldName As String, _
    ByVal LookupFldCaption As String, _
    ByVal LocAge As LocationAge) As Integer

        ' Names are compared in lower case from here on, so callers may pass any case. Captions
        ' are compared separately, case-insensitively and trimmed.
        LookupFldName = LookupFldName.ToLower
        Dim IdealRow As Integer = -1
        Dim GridColumnName, CurrentCaption As String
        GridColumnName = ""
        CurrentCaption = ""
        Dim colcount As Integer = 0
        ' Any other grid style gives a count of 0, so the loop never runs and the result is -1.
        Select Case CallingGrid.GridStyle
            Case GridType.EditGrid
                colcount = ColumnCount(CallingGrid)
            Case GridType.InputGrid
                colcount = CallingGrid.RowCount
            Case Else
                colcount = 0
        End Select

        ' Scanning runs from the last position down to 0 and stops at the first hit, so the
        ' highest-indexed match wins. For example, if positions 2 and 5 both match, 5 is returned.
        For i As Integer = colcount - 1 To 0 Step -1

            Select Case CallingGrid.GridStyle
                Case GridType.EditGrid
                    GridColumnName = ColumnFieldName(CallingGrid, i).ToLower
                    CurrentCaption = ColumnCaption(CallingGrid, i)
                Case GridType.InputGrid
                    ' This relies on grdDataRow returning a row for this index, which it does only
                    ' for a DataTable or DataView source.
                    Dim dr As DataRow = grdDataRow(CallingGrid, i)
                    GridColumnName = dr.Item("field").ToString.ToLower
                    CurrentCaption = dr.Item("caption").ToString
            End Select
            ' An exact name match takes priority only within the current position. An earlier,
            ' higher-indexed position that matched any rule has already ended the loop.
            If GridColumnName = LookupFldName Then
                'Exact name for name
                IdealRow = i
            Else
                ' exact Wild card overlay
                If LocAge <> LocationAge.Unknown Then
                    ' A generic location name is overlaid onto the prefixed column for the
                    ' requested age. For example, "bldg" with LocationAge.Current matches a column
                    ' named "l_bldg", and with Prior it matches "o_bldg". Names not listed here
                    ' get no overlay.
                    Select Case LocAge
                        Case LocationAge.Current
                            Select Case LookupFldName
                                Case "prjreg"
                                    If GridColumnName = "l_prjreg" Then IdealRow = i
                                Case "bldg"
                                    If GridColumnName = "l_bldg" Then IdealRow = i
                                Case "floor"
                                    If GridColumnName = "l_floor" Then IdealRow = i
                                Case "rm_area"
                                    If GridColumnName = "l_rm_area" Then IdealRow = i
                                Case "xlo05"
                                    If GridColumnName = "l_xlo05" Then IdealRow = i
                                Case "xlo06"
                                    If GridColumnName = "l_xlo06" Then IdealRow = i
                                Case "xlo07"
                                    If GridColumnName = "l_xlo07" Then IdealRow = i
                                Case "xlo08"
                                    If GridColumnName = "l_xlo08" Then IdealRow = i
                                Case "xlo09"
                                    If GridColumnName = "l_xlo09" Then IdealRow = i
                                Case "rm_tag"
                                    If GridColumnName = "l_rm_tag" Then IdealRow = i
                                Case "loc_desc"
                                    ' The description is the one exception to the plain prefix
                                    ' pattern: "loc_desc" maps to "l_desc", not "l_loc_desc".
                                    If GridColumnName = "l_desc" Then
                                        IdealRow = i
                                    End If
                            End Select
                        Case LocationAge.Prior
                            Select Case LookupFldName
                                Case "prjreg"
                                    If GridColumnName = "o_prjreg" Then IdealRow = i
                                Case "bldg"
                                    If GridColumnName = "o_bldg" Then IdealRow = i
                                Case "floor"
                                    If GridColumnName = "o_floor" Then IdealRow = i
                                Case "rm_area"
                                    If GridColumnName = "o_rm_area" Then IdealRow = i
                                Case "xlo05"
                                    If GridColumnName = "o_xlo05" Then IdealRow = i
                                Case "xlo06"
                                    If GridColumnName = "o_xlo06" Then IdealRow = i
                                Case "xlo07"
                                    If GridColumnName = "o_xlo07" Then IdealRow = i
                                Case "xlo08"
                                    If GridColumnName = "o_xlo08" Then IdealRow = i
                                Case "xlo09"
                                    If GridColumnName = "o_xlo09" Then IdealRow = i
                                Case "rm_tag"
                                    If GridColumnName = "o_rm_tag" Then IdealRow = i
                                Case "loc_desc"
                                    ' The prior-location description likewise maps to "o_desc".
                                    If GridColumnName = "o_desc" Then
                                        IdealRow = i
                                    End If
                            End Select
                    End Select
                End If
            End If
            ' These two checks apply only when exactly one of the two names carries the "ud_"
            ' prefix. They compare the prefixed name with its first three characters removed
            ' against the other name with all underscores removed.
            If IdealRow = -1 And GridColumnName.StartsWith("ud_") And Not LookupFldName.StartsWith("ud_") Then
                If GridColumnName.Substring(3) = LookupFldName.Replace("_", "") Then IdealRow = i
            End If
            If IdealRow = -1 And Not GridColumnName.StartsWith("ud_") And LookupFldName.StartsWith("ud_") Then
                If LookupFldName.Substring(3) = GridColumnName.Replace("_", "") Then IdealRow = i
            End If
            ' Fixed aliases that are tried only when no earlier rule matched. Comments and both
            ' note fields fall back to a "comment" column, and both name fields fall back to
            ' "ow_name".
            If IdealRow = -1 Then
                If LookupFldName = "comments" And GridColumnName = "comment" Then IdealRow = i
                If LookupFldName = "o_note" And GridColumnName = "comment" Then IdealRow = i
                If LookupFldName = "l_note" And GridColumnName = "comment" Then IdealRow = i
                If LookupFldName = "o_name" And GridColumnName = "ow_name" Then IdealRow = i
                If LookupFldName = "l_name" And GridColumnName = "ow_name" Then IdealRow = i
            End If
            ' The caption comparison is the last resort, so a column whose caption happens to
            ' equal the lookup caption is used only when no name rule matched.
            If IdealRow = -1 And CurrentCaption.ToLower.Trim = LookupFldCaption.ToLower.Trim Then
                IdealRow = i
            End If

            ' IdealRow is never reset inside the loop, so once any rule sets it, this exit fires
            ' on the same pass.
            If IdealRow > -1 Then
                Exit For
            End If

        Next i

        ' The result is -1 when the grid is empty, its style is unrecognised, or no position
        ' matched.
        Return IdealRow

    End Function

    ''' <summary>
    ''' Classifies a field name by its prefix. "l_" and "ud_l" give Current, "o_" and "ud_o" give
    ''' Prior, and anything else, including Nothing, gives Unknown. The prefix checks are
    ''' case-sensitive, so "L_BLDG" is Unknown. The result feeds the LocAge argument of
    ''' AdjustedTargetRow.
    ''' </summary>
    Public Function GetLocAge(ByVal CurrentFieldName As String) As LocationAge
        Dim LocationKeyCurrent, LocationKeyPrior As String
        GetLocAge = LocationAge.Unknown
        LocationKeyCurrent = "l_"
        LocationKeyPrior = "o_"
        If CurrentFieldName Is Nothing Then Exit Function
        ' The plain prefixes are tested first. For example, "l_bldg" returns Current here, and
        ' "ud_loc" is reached only through the "ud_l" branch.
        If CurrentFieldName.StartsWith(LocationKeyCurrent) Then
            GetLocAge = LocationAge.Current
        ElseIf CurrentFieldName.StartsWith(LocationKeyPrior) Then
            GetLocAge = LocationAge.Prior
        ElseIf CurrentFieldName.StartsWith("ud_l") Then
            GetLocAge = LocationAge.Current
        ElseIf CurrentFieldName.StartsWith("ud_o") Then
            GetLocAge = LocationAge.Prior
        Else
            GetLocAge = LocationAge.Unknown
        End If

    End Function

    ''' <summary>
    ''' Counts the columns that the grid actually shows. When there are no table styles, this is
    ''' every column of the source. When styles exist, only the style whose mapping name matches the
    ''' source is counted, and 0 is returned if none matches. A null source gives 0, and an
    ''' unrecognised source type throws.
    ''' </summary>
    Public ReadOnly Property ColumnCount(ByVal CallingGrid As DataGridExposed) As Integer
        Get
            If CallingGrid.DataSource Is Nothing Then
                Return 0
            End If
            ' Without a table style the grid shows every source column. For a vBindingList the
            ' count comes from its FileHelper column definitions.
            If CallingGrid.TableStyles.Count = 0 Then
                If TypeOf CallingGrid.DataSource Is vBindingList Then
                    Dim vBDg As vBindingList = CType(CallingGrid.DataSource, vBindingList)
                    Return vBDg.FileHelper.Columns.Count
                ElseIf TypeOf CallingGrid.DataSource Is DataTable Then
                    Dim CastDst As DataTable = CType(CallingGrid.DataSource, DataTable)
                    Return CastDst.Columns.Count
                ElseIf TypeOf CallingGrid.DataSource Is DataView Then
                    Dim CastDsv As DataView = CType(CallingGrid.DataSource, DataView)
                    Return CastDsv.Table.Columns.Count
                Else
                    Throw New Exception("Unknown type of datasource with no Table style.")
                End If
            End If
            ' These are the same mapping-name rules that CurrentTableStyle uses: the runtime type
            ' name for a vBindingList, and the table name for a DataTable or DataView.
            Dim aName As String = Nothing
            If TypeOf CallingGrid.DataSource Is vBindingList Then
                aName = CallingGrid.DataSource.GetType.Name
            ElseIf TypeOf CallingGrid.DataSource Is DataTable Then
                Dim CastDst As DataTable = CType(CallingGrid.DataSource, DataTable)
                aName = CastDst.TableName
            ElseIf TypeOf CallingGrid.DataSource Is DataView Then
                Dim CastDsv As DataView = CType(CallingGrid.DataSource, DataView)
                aName = CastDsv.Table.TableName
            Else
                Throw New Exception("Unknown type of datasource obtaining Mapping Name.")
            End If

            ' A style collection that holds no style for this source counts as zero columns. It
            ' does not fall back to the source's column count.
            If Not String.IsNullOrEmpty(aName) AndAlso CallingGrid.TableStyles.Contains(aName) Then
                Dim t As DataGridTableStyle = CallingGrid.TableStyles.Item(aName)
                Return t.GridColumnStyles.Count
            End If

            Return 0

        End Get
    End Property


    ''' <summary>
    ''' Returns the DataRow at a grid row index. For a DataView the index follows the view's current
    ''' sort and filter, not the table's storage order. For a DataTable it is the raw Rows position.
    ''' Any other source, including a vBindingList, yields Nothing.
    ''' </summary>
    Public Function grdDataRow(ByVal CallingGrid As DataGridExposed, ByVal RowIndex As Integer) As DataRow

        Dim dr As DataRow
        If TypeOf CallingGrid.DataSource Is DataView Then
            Dim CastDsv As DataView = CType(CallingGrid.DataSource, DataView)
            Dim drv As DataRowView = CastDsv.Item(RowIndex)
            dr = drv.Row
        ElseIf TypeOf CallingGrid.DataSource Is DataTable Then
            Dim CastDst As DataTable = CType(CallingGrid.DataSource, DataTable)
            dr = CastDst.Rows.Item(RowIndex)
        Else
            dr = Nothing
        End If
        Return dr
    End Function

    ''' <summary>
    ''' Returns the text the user sees over a column. With a matching table style this is the
    ''' style's HeaderText.
    ''' </summary>
    Public ReadOnly Property ColumnCaption(ByVal CallingGrid As DataGridExposed, ByVal ColumnIndex As Integer) As String
        Get
            Dim sCaption As String = Nothing
            Dim aTableStyle As DataGridTableStyle = CurrentTableStyle(CallingGrid)
            If aTableStyle IsNot Nothing Then
                ' mapping name does not match the Headertext so use the 
                ' 'HeaderText' That was set at the filehead Definition
                ' so that the caption is consistent throughout the program.
                sCaption = aTableStyle.GridColumnStyles(ColumnIndex).HeaderText
            Else
                ' Without a table style this returns the field name, not the source column's
                ' Caption. DataSourceFieldCaption is the separate route to that Caption.
                sCaption = DataSourceFieldName(CallingGrid, ColumnIndex)
            End If
            Return sCaption

        End Get
    End Property

    ''' <summary>
    ''' Returns the bound field name for a column. On a grid styled by AssignDsFromV2LookupItem the
    ''' mapping names are "Col00", "Col01" and so on, so those names come back rather than the
    ''' file's field names.
    ''' </summary>
    Public ReadOnly Property ColumnFieldName(ByVal CallingGrid As DataGridExposed, ByVal ColumnIndex As Integer) As String
        Get
            Dim sFldName As String = Nothing
            Dim aTableStyle As DataGridTableStyle = CurrentTableStyle(CallingGrid)
            If aTableStyle IsNot Nothing Then
                ' Mapping name has to be same as Database Fieldname.
                sFldName = aTableStyle.GridColumnStyles(ColumnIndex).MappingName
            Else
                sFldName = DataSourceFieldName(CallingGrid, ColumnIndex)
            End If
            Return sFldName
        End Get
    End Property

    ''' <summary>
    ''' Returns the column index for a field name, or -1 when FldName is Nothing or no column
    ''' matches.
    ''' </summary>
    Public ReadOnly Property ColumnIndexOf(ByVal CallingGrid As DataGridExposed, ByVal FldName As String) As Integer
        Get
            Dim x As Integer = -1
            If Not FldName Is Nothing Then
                Dim aTableStyle As DataGridTableStyle = CurrentTableStyle(CallingGrid)
                If aTableStyle IsNot Nothing Then
                    ' Grid has a Tablestyle
                    Dim aColStyle As GridColumnStylesCollection = aTableStyle.GridColumnStyles
                    Dim ItemCount As Integer = aColStyle.Count
                    For i As Integer = 0 To ItemCount - 1
                        ' Only the mapping name is lowered before comparing, so with a table style
                        ' a match happens only when FldName is already lower case.
                        If aColStyle.Item(i).MappingName.ToLower = FldName Then
                            x = i
                            Exit For
                        End If
                    Next

                Else
                    ' Grid doesn't have a Tablestyle so use the datasource for MappingName
                    x = DataSourceIndexOf(CallingGrid, FldName)
                End If
            End If
            Return x
        End Get
    End Property

    ''' <summary>
    ''' Returns the table style that the grid is actually using for its current source, or Nothing.
    ''' Nothing comes back when the grid has no styles, when the source type is unrecognised, or
    ''' when no style carries the source's mapping name. The other column helpers use this to decide
    ''' between style columns and source columns.
    ''' </summary>
    Public ReadOnly Property CurrentTableStyle(ByVal CallingGrid As DataGridExposed) As DataGridTableStyle
        Get
            If CallingGrid.TableStyles.Count > 0 Then
                Dim aName As String = Nothing
                If TypeOf CallingGrid.DataSource Is vBindingList Then
                    aName = CallingGrid.DataSource.GetType.Name
                ElseIf TypeOf CallingGrid.DataSource Is DataTable Then
                    Dim CastDst As DataTable = CType(CallingGrid.DataSource, DataTable)
                    aName = CastDst.TableName
                ElseIf TypeOf CallingGrid.DataSource Is DataView Then
                    Dim CastDsv As DataView = CType(CallingGrid.DataSource, DataView)
                    aName = CastDsv.Table.TableName
                End If

                If Not aName Is Nothing Then
                    If CallingGrid.TableStyles.Contains(aName) Then
                        Return CallingGrid.TableStyles.Item(aName)
                    End If
                End If
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns a field's offset in the source itself, ignoring any table style, or -1 when there is
    ''' no source or the source type is unrecognised. A vBindingList answers through its FileHelper;
    ''' the ADO.NET sources answer through their Columns collection.
    ''' </summary>
    Public ReadOnly Property DataSourceIndexOf(ByVal CallingGrid As DataGridExposed, ByVal FldName As String) As Integer
        Get
            If Not CallingGrid.DataSource Is Nothing Then
                Dim CastV2LBdg As vBindingList = Nothing
                Dim CastDst As DataTable = Nothing
                Dim CastDsv As DataView = Nothing
                If TypeOf CallingGrid.DataSource Is vBindingList Then
                    CastV2LBdg = CType(CallingGrid.DataSource, vBindingList)
                    Return CastV2LBdg.FileHelper.ColumnOffsetOf(FldName)
                ElseIf TypeOf CallingGrid.DataSource Is DataView Then
                    CastDsv = CType(CallingGrid.DataSource, DataView)
                    Return CastDsv.Table.Columns.IndexOf(FldName)
                ElseIf TypeOf CallingGrid.DataSource Is DataTable Then
                    CastDst = CType(CallingGrid.DataSource, DataTable)
                    Return CastDst.Columns.IndexOf(FldName)
                End If
            End If
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Returns the source's field name at a column index, or Nothing for an unrecognised source.
    ''' The index is a source offset, which equals the grid column only when no table style reorders
    ''' or limits the columns.
    ''' </summary>
    Public ReadOnly Property DataSourceFieldName(ByVal CallingGrid As DataGridExposed, ByVal ColumnIndex As Integer) As String
        Get
            If TypeOf CallingGrid.DataSource Is vBindingList Then
                Dim CastV2Bdg As vBindingList = CType(CallingGrid.DataSource, vBindingList)
                Return CastV2Bdg.FileHelper.Columns(ColumnIndex).FldName
            ElseIf TypeOf CallingGrid.DataSource Is DataTable Then
                Dim CastDst As DataTable = CType(CallingGrid.DataSource, DataTable)
                Return CastDst.Columns(ColumnIndex).ColumnName
            ElseIf TypeOf CallingGrid.DataSource Is DataView Then
                Dim CastDsv As DataView = CType(CallingGrid.DataSource, DataView)
                Return CastDsv.Table.Columns(ColumnIndex).ColumnName
            End If
            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Returns the source's own caption at a column index. For a DataTable column with no caption
    ''' set, ADO.NET returns the column name.
    ''' </summary>
    Public ReadOnly Property DataSourceFieldCaption(ByVal CallingGrid As DataGridExposed, ByVal ColumnIndex As Integer) As String
        Get
            If TypeOf CallingGrid.DataSource Is vBindingList Then
                Dim CastV2Bdg As vBindingList = CType(CallingGrid.DataSource, vBindingList)
                Return CastV2Bdg.FileHelper.Columns(ColumnIndex).Caption
            ElseIf TypeOf CallingGrid.DataSource Is DataTable Then
                Dim CastDst As DataTable = CType(CallingGrid.DataSource, DataTable)
                Return CastDst.Columns(ColumnIndex).Caption
            ElseIf TypeOf CallingGrid.DataSource Is DataView Then
                Dim CastDsv As DataView = CType(CallingGrid.DataSource, DataView)
                Return CastDsv.Table.Columns(ColumnIndex).Caption
            End If
            Return Nothing
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Assigns the PK field to the Lookup's DataSource.
    ''' </summary>
    ''' <param name="LookupGrid"></param>
    ''' <param name="v2LookupItem"></param>
    ''' <returns></returns>
    ''' <remarks>Note the LookupItem may change if the user invokes
    ''' the export feature or if another copy of Binscan changes and
    ''' copies and replace the underlying files.</remarks>
    Public Function AssignDsFromV2LookupItem(ByVal LookupGrid As bsBaseDataGridClass, _
    ByVal v2LookupItem As LookupListItem) As Boolean
        ' A fresh vBindingList is built on every call, so the grid picks up a lookup item that has
        ' been replaced since the last binding. With no item, the grid is left unbound and the
        ' method returns False.
        If v2LookupItem IsNot Nothing Then
            LookupGrid.v2BindingList = New vBindingList(v2LookupItem)
        Else
            LookupGrid.v2BindingList = Nothing
            Return False
        End If

        ' The source is assigned before the style is built, because the style's mapping name is
        ' taken from the source's runtime type name, and CurrentTableStyle later matches on that
        ' same name.
        LookupGrid.DataSource = CType(LookupGrid.v2BindingList, Object)
        Dim bFirstTimeFlg As Boolean = False
        ' What the following loop does is assign the grid column minumum widths
        Dim minColWd As Integer = 100 ' pixels
        Dim aTableStyle As New DataGridTableStyle()
        ' mapping name HAS TO be set to TYPE NAME of DataSource.
        ' For vBindingList, 'LookupItem'
        ' For Datatables it is the Name of the 'DataTable'
        aTableStyle.MappingName = LookupGrid.DataSource.GetType.Name
        ' Each file column becomes one text column in the style. The loop ends early once
        ' MaxNumDisplayableColumns columns have been added. For example, with a limit of 5 it
        ' exits right after colIdx 4.
        For colIdx As Integer = 0 To LookupGrid.v2BindingList.FileHelper.Columns.Count - 1
            Dim aTextCol As New bsDataGridTextBoxColumn(LookupGrid)
            With aTextCol
                ' HeaderText assigns looks to user.
                .HeaderText = LookupGrid.v2BindingList.FileHelper.Columns(colIdx).Caption
                ' Mapping names are positional, formatted to two digits: colIdx 3 gives "Col03".
                ' These are the names that the grid asks the vBindingList for.
                .MappingName = "Col" & Format(colIdx, "00")
                If LookupGrid.v2BindingList.FileHelper.Columns.Count <= 1 Then
                    .Width = LookupGrid.ClientSize.Width
                Else
                    ' Columns start as an equal share of the client width, but never narrower than
                    ' minColWd. For example, 240 pixels shared by 4 columns gives 60 each, which
                    ' is raised to 100.
                    .Width = CInt(LookupGrid.ClientSize.Width / LookupGrid.v2BindingList.FileHelper.Columns.Count)
                End If
                If .Width < minColWd Then .Width = minColWd
                Dim UCfldName As String = LookupGrid.v2BindingList.FileHelper.Columns(colIdx).FldName.ToUpper
                ' A stored width preference, keyed by the upper-cased field name, replaces the
                ' computed width outright, even when it is below the 100-pixel minimum.
                If gv.Preferences.ColumnWidthPreference.ContainsKey(UCfldName) Then
                    .Width = gv.Preferences.ColumnWidthPreference.Item(UCfldName)
                End If
                aTableStyle.GridColumnStyles.Add(aTextCol)

            End With
            If colIdx >= LookupGrid.v2BindingList.FileHelper.MaxNumDisplayableColumns - 1 Then
                Exit For
            End If
        Next
        ' Any earlier styles are removed, so only this style's mapping name can be found by
        ' CurrentTableStyle.
        LookupGrid.TableStyles.Clear()
        LookupGrid.TableStyles.Add(aTableStyle)
        LookupGrid.ColumnHeadersVisible = True
        LookupGrid.RowHeadersVisible = False
        ' bFirstTimeFlg is never set to True, so a successful binding also returns False.
        Return bFirstTimeFlg
    End Function

    ''' <summary>
    ''' Incremental search driven by the grid's search buffer. It searches the column last clicked
    ''' and does nothing until a cell hit has been recorded. On a match, it moves the current row
    ''' and selection there. On no match, it drops the last typed character from the buffer, so a
    ''' keystroke that finds nothing does not stay in it.
    ''' </summary>
    Public Function grdLookupMyFind2(ByVal LookupGrid As bsBaseDataGridClass, ByVal WhatToFind As String) As Integer
        Dim FldName As String
        Dim fldValue As String
        Dim iNewRecNum As Integer
        Dim iGotoCol As Integer
        Dim x As Integer
        Dim bRefreshIt As Boolean
        Dim bSeekError As Boolean
        x = -1
        bRefreshIt = False
        bSeekError = True
        If WhatToFind Is Nothing Then WhatToFind = ""

        If LookupGrid.LastCellHit.HitInfo IsNot Nothing Then
            If LookupGrid.DataSource IsNot Nothing Then
                iGotoCol = LookupGrid.LastCellHit.HitInfo.Column

                If TypeOf LookupGrid.DataSource Is vBindingList Then
                    ' A vBindingList is searched by its own BinarySearch on the hit column index.
                    ' The ADO.NET sources take the filter-and-resort route below.
                    x = LookupGrid.v2BindingList.BinarySearch(iGotoCol, WhatToFind, True)
                Else

                    Dim dt As DataTable = Nothing
                    If TypeOf LookupGrid.DataSource Is DataView Then
                        Dim dv As DataView = CType(LookupGrid.DataSource, DataView)
                        dt = dv.Table
                    ElseIf TypeOf LookupGrid.DataSource Is DataTable Then
                        dt = CType(LookupGrid.DataSource, DataTable)
                    End If

                    If dt IsNot Nothing Then
                        FldName = dt.Columns(iGotoCol).ColumnName
                        Dim sortExpr As String = FldName
                        ' Quote and wildcard characters typed by the user are matched literally.
                        Dim SafeFind As New System.Text.StringBuilder()
                        ' The user's text is escaped for a DataView filter before use. A quote is
                        ' doubled and filter wildcards are bracketed, so typing O'B* builds the
                        ' pattern 'O''B[*]*'.
                        For Each ch As Char In WhatToFind
                            Select Case ch
                                Case "'"c
                                    SafeFind.Append("''")
                                Case "*"c, "%"c, "["c, "]"c
                                    SafeFind.Append("[").Append(ch).Append("]")
                                Case Else
                                    SafeFind.Append(ch)
                            End Select
                        Next
                        ' A temporary view filtered to values starting with the typed text and
                        ' sorted by the field supplies the smallest such value. That value is then
                        ' located in the grid's own view.
                        Dim fdv As DataView = New DataView(dt, FldName & " like '" & SafeFind.ToString() & "*'" _
                            , sortExpr, DataViewRowState.CurrentRows)
                        If fdv.Count > 0 Then
                            fldValue = fdv.Item(0).Item(FldName).ToString
                            ' The field name is passed as the seek expression and Nothing as the
                            ' new sort field. grdLookupResort2 therefore finds the row under that
                            ' sort and then returns the view to the grid's original ordering.
                            x = grdLookupResort2(LookupGrid, fldValue, sortExpr, Nothing)
                        End If
                        fdv.Dispose()
                        fdv = Nothing
                    End If
                End If
                If x > -1 Then
                    ' This part re-writes, (but doesn't change) the 'CurrentRowIndex' value if the rows have been re-sorted.
                    If LookupGrid.CurrentRowIndex > -1 Then
                        ' The previously current row is unselected first, so only the new row
                        ' stays highlighted after the move.
                        If LookupGrid.IsSelected(LookupGrid.CurrentRowIndex) Then
                            LookupGrid.UnSelect(LookupGrid.CurrentRowIndex)
                        End If
                    End If
                    LookupGrid.CurrentRowIndex = x
                    LookupGrid.Select(x)
                    LookupGrid.Refresh()
                Else
                    ' No match was found, so the last character is removed from the search buffer.
                    LookupGrid.txtGrdLookupSearchBuffer.Text = LookupGrid.txtGrdLookupSearchBuffer.Text.Substring(0, LookupGrid.txtGrdLookupSearchBuffer.Text.Length - 1)
                End If
                LookupGrid.RefreshSearchbufVisibility()
            End If
        End If
        Return iNewRecNum
    End Function

    ' Searches data in a grid that must be resorted to be found,
    ' keeping the found row selected after the re-sort.
    Public Function grdLookupResort2(ByVal LookupGrid As bsBaseDataGridClass, ByVal SeekValue As String, ByVal SeekExpr As String, ByVal NewSortFldname As String) As Integer
        Dim i As Integer, aCol As Integer
        Dim myDataView As DataView
        Dim myDataRow As DataRow
        Dim myOrigDataRow As DataRow
        Dim CurrentSort As String
        Dim FoundRowIndex As Integer
        Dim DVMode As Boolean

        ' The source is matched by exact type name, so a class derived from DataTable or DataView
        ' falls to the Else branch and gets -1. For a DataTable, sorting is applied to its
        ' DefaultView.
        Select Case LookupGrid.DataSource.GetType.ToString
            Case "System.Data.DataTable"
                myDataView = CType(LookupGrid.DataSource, DataTable).DefaultView
                DVMode = False
            Case "System.Data.DataView"
                myDataView = CType(LookupGrid.DataSource, DataView)
                DVMode = True
            Case Else
                Return -1
        End Select
        ' The original sort is saved before the view is re-sorted to seek. It is later handed to
        ' SortItemList so the grid ends up in its original order plus any new sort field.
        CurrentSort = myDataView.Sort
        If CurrentSort IsNot Nothing Then CurrentSort = UCase(CurrentSort) 'This assures that the sort is considered to be a variable by vb even if it is automatically passed.

        Dim myGridCell As DataGridCell
        myGridCell = LookupGrid.CurrentCell
        aCol = myGridCell.ColumnNumber

        ' The row under the grid cursor is the fallback target when nothing is sought or the seek
        ' fails.
        myDataRow = myDataView.Item(LookupGrid.CurrentRowIndex).Row
        If SeekValue Is Nothing Or SeekExpr Is Nothing Then
            ' Nothing to seek; keep the current row.
        Else
            ' Find matches the complete sort-key value exactly and needs the view sorted on the
            ' sought key. A result of -1 leaves the fallback row in place.
            myDataView.Sort = SeekExpr
            'Use .FIND if the data is SORTED!
            i = myDataView.Find(SeekValue)
            ' Save the currently selected row on this column so that it can be re-selected after the re-sort.
            If i >= 0 Then myDataRow = myDataView.Item(i).Row
        End If

        ' The final sort is the saved sort, optionally extended with NewSortFldname. If it differs
        ' from the seek sort now on the view, applying it moves rows again, so the target row's
        ' new position must be recovered below.
        Dim newList As New SortItemList()
        newList.SortString = CurrentSort

        If NewSortFldname IsNot Nothing Then
            newList.AddSortField(NewSortFldname)
        End If

        ' Only do the sort if it is functionally different than the current sort.
        If Not UCase(LTrim(RTrim(newList.SortString))) = UCase(LTrim(RTrim(myDataView.Sort))) Then
            ' Applying a sort equal to the current one is skipped, so the view keeps its current
            ' order when the sorts already agree.
            myDataView.Sort = newList.SortString
        End If

        ' re-establish the record pointer on the Row by setting the
        ' current datarecord in the list to be equal to the previously selected Row.
        FoundRowIndex = -1
        ' The target row's new position is found by a linear scan comparing row references,
        ' because row indexes change with every re-sort. If the row is no longer in the view, the
        ' result is -1 and the current cell is left alone.
        For i = 0 To myDataView.Count - 1
            myOrigDataRow = myDataView.Item(i).Row
            ' Objects are handles, thus they are references to object
            ' memory addresses.  We can therefore compare them to see if
            ' the handle an object refers to are the same.
            If myOrigDataRow.Equals(myDataRow) Then
                ' The current column is kept, so only the row moves.
                LookupGrid.CurrentCell = New DataGridCell(i, aCol)
                FoundRowIndex = i
                Exit For
            End If
        Next i
        LookupGrid.Refresh()
        Return FoundRowIndex

    End Function

    ''' <summary>
    ''' Uses a minimum height of 16 pixels.
    ''' </summary>
    Public Sub ReSizePerFont(ByVal Ctrl As Control)
        ReSizePerFont(Ctrl, 16)
    End Sub

    ''' <summary>
    ''' Grows or shrinks a control's height to fit its text when wrapped to the control's width.
    ''' Lines needed is the measured text width divided by the control width, rounded up, and the
    ''' height is that many line heights. For example, text 300 wide and 18 high in a 120-wide
    ''' control needs ceil(2.5) = 3 lines, giving 54 pixels.
    ''' </summary>
    Public Sub ReSizePerFont(ByVal Ctrl As Control, ByVal MinHt As Integer)
        ' Excerpted from Microsoft Article PSS ID Number: Q319922
        Dim g As Graphics
        Dim ht As Integer = 20
        Dim WholeWidth As Integer
        Dim sign As String = Ctrl.Text
        WholeWidth = 1
        Dim myRect As SizeF
        With Ctrl

            If Ctrl.Text Is Nothing Then
                sign = "A"
            Else
                ' One extra "W" is measured as padding, so text that nearly fills a line is
                ' counted as needing the next one. Text of Nothing measures a single "A" to get
                ' one line's height.
                sign = sign & "W"
            End If
            Try
                g = CType(Ctrl.TopLevelControl, Form).CreateGraphics
                myRect = g.MeasureString(sign, .Font)
                ht = CInt(myRect.Height)
                ' The division needs a nonzero control width and a Form as the top-level control.
                ' Any exception in the Try leaves ht at the last value it was given, either 20 or
                ' the single-line height, and the minimum below still applies.
                WholeWidth = CInt(Math.Ceiling(myRect.Width / Ctrl.Width))
                If WholeWidth < 1 Then WholeWidth = 1
                ht = WholeWidth * ht
                g.Dispose()
            Catch ex As Exception
            End Try

        End With
        ' The minimum applies even when measurement succeeded, so a short single line never falls
        ' below MinHt.
        If ht < MinHt Then ht = MinHt
        If ht <> Ctrl.Height Then
            ' A fill-docked control takes its height from its parent, so the parent is resized
            ' instead of the control.
            If Ctrl.Dock = DockStyle.Fill Then
                Ctrl.Parent.Height = ht
            Else
                Ctrl.Height = ht
            End If
        End If

    End Sub

    ''' <summary>
    ''' Native window-style calls from the Windows CE core library, which is where these functions
    ''' live on this platform.
    ''' </summary>
    Private Declare Function GetWindowLong Lib "coredll.dll" Alias "GetWindowLong" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    Private Declare Function SetWindowLong Lib "coredll.dll" Alias "SetWindowLong" (ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    ''' <summary>
    ''' GWL_STYLE selects the window's style word in the GetWindowLong and SetWindowLong calls.
    ''' </summary>
    Private Const GWL_STYLE As Integer = (-16)
    Private Const BS_VCENTER As Integer = &HC00
    Private Const BS_MULTILINE As Integer = &H2000

    ''' <summary>
    ''' Adds the native multi-line and vertical-centre button styles to a control's window so its
    ''' caption wraps. This only affects controls backed by a native button window.
    ''' </summary>
    Public Sub MakeButtonMultiLine(ByVal ctrl As Control)

        'Borrowed from: http://support.microsoft.com/kb/181770
        'BS_MULTILINE registers the fact that we plan to use multiple lines on the button. Without this style, the button caption will not wrap.
        'If we are using more than one line but our text is not wrapping to the next line, it is because we have not set the BS_MULTILINE style.
        'It appears that BS_VCENTER is also reqd for multi-line to work in CF.
        'BS_VCENTER anchors the text at the mid point of the control, so if the
        'text is too big for the height of the control, it is clipped at the top.

        If ctrl Is Nothing Then Return
        ' Reading Handle forces the native window to be created if it does not exist yet, so the
        ' style can be set before the control is first shown.
        Dim hwnd As IntPtr = ctrl.Handle
        Dim style As Integer = GetWindowLong(hwnd, GWL_STYLE)
        ' The new flags are ORed into the existing style, so the control's other style bits are
        ' kept.
        SetWindowLong(hwnd, GWL_STYLE, style Or BS_VCENTER Or BS_MULTILINE)
        ctrl.Refresh()

    End Sub
    ''' <summary>
    ''' A wrapper to take a string and convert it to a date, even in the event that ymd was
    ''' passed thereby circumventing ParseExact etc.
    ''' </summary>
    ''' <param name="sDate"></param>
    ''' <returns></returns>
    ''' <remarks>We need this because the string from ViewPoint is ymd and
    ''' Date.ParseExact doesn't like it.</remarks>
    Public Function GetDate(ByVal sDate As String) As Date
        Dim dtDate As New Date
        ' Only the exact upper-case words NOW and TODAY are recognised. Both return today's date
        ' at midnight.
        If sDate = "NOW" Or sDate = "TODAY" Then
            Return Today()
        End If

        ' The invariant yyyy-MM-dd form is tried first, so it parses the same way under every
        ' regional setting.
        Try
            dtDate = Date.ParseExact(sDate, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Catch ex As Exception

        End Try
        ' A Date compared with Nothing is tested against its default value, so the
        ' culture-dependent CDate fallback runs only when the exact parse failed.
        If dtDate = Nothing Then
            Try
                dtDate = CDate(sDate)
            Catch ex As Exception

            End Try
        End If
        ' Input that neither parse accepts, including Nothing, returns the default Date instead of
        ' throwing.
        Return dtDate
    End Function
    ''' <summary>
    ''' Compares a string to date and returns true if yyyy-mm-dd or true date.
    ''' </summary>
    ''' <param name="sDate"></param>
    ''' <returns></returns>
    ''' <remarks> This is needed because the bsMasked editboxes reformat the string 
    ''' to the current calendar format.</remarks>
    Public Function ValidDate(ByVal sDate As String) As Boolean
        Dim dt As Date
        ' Accepts the invariant yyyy-MM-dd form, or anything CDate accepts under the current
        ' culture. Any conversion exception is turned into False.
        Try
            If IsYyyyMmDd(sDate) Then
                Return True
            End If
            dt = CDate(sDate)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    '''checks the formatting of the date... Depends on regional system
    ''' date display format being yyyy-MM-dd, or ymd format.  Do not rely on
    ''' this module for anything other than sorting ViewPoint dates.
    ''' </summary>
    ''' <param name="sValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsYyyyMmDd(ByVal sValue As String) As Boolean
        ' Date.Parse requires that the dates be in the format expected by the client.
        ' For the format that ViewPoint sends us (YMD) we have to use ParseExact and we 
        ' have to specify the format (yyyymmdd) in a format that it accepts (-).
        Try
            ' An exact parse under the invariant culture accepts only four-digit year, two-digit
            ' month and two-digit day separated by hyphens. Nothing, empty or any other layout
            ' throws, and the method returns False.
            Date.ParseExact(sValue, "yyyy-MM-dd", CultureInfo.InvariantCulture)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function


    Public Function GetInitials() As MsgBoxResult
        ' The prompt is prefilled with the stored initials, so accepting unchanged keeps them.
        Dim sAns As String = bsInputBox("Your initials:", Nothing, gv.Preferences.CurrentInitials, Nothing)
        If String.IsNullOrEmpty(sAns) Then
            bsMsgBox(Nothing, 556, "You must enter valid initials.", MsgBoxStyle.Exclamation)
            Return MsgBoxResult.No
        Else
            ' Initials are stored trimmed and upper-cased. A null or empty answer returns No and
            ' leaves the stored initials untouched.
            gv.Preferences.CurrentInitials = sAns.Trim.ToUpper
            Return MsgBoxResult.Yes
        End If
    End Function

End Module
End Namespace
