Option Strict On
Option Explicit On

Imports System
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlTypes
Imports System.ComponentModel
Imports Microsoft.WindowsCE.Forms
Imports TeltaLio.GlobalVars

Imports Symbol
Imports Symbol.Barcode
Imports System.Net.Sockets
Imports System.Runtime.InteropServices


Namespace TeltaLio
Partial Module Main

    ''' <summary>
    ''' Maps the operation type to its display word, and any value outside Tag, Take and Service to
    ''' "Unknown"; TagOrTakeLabel builds on this.
    ''' </summary>
    Public Function TagOrTakeText(ByVal OpType As TagOrTakeType) As String
        Select Case OpType
            Case GlobalVars.TagOrTakeType.Tag
                Return "Tag"
            Case GlobalVars.TagOrTakeType.Take
                Return "Take"
            Case GlobalVars.TagOrTakeType.Service
                Return "Service"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Joins the operation word and the record description with one space, e.g. Tag with row 5
    ''' gives "Tag (5)" and Take with row -1 gives "Take (Reinventory)".
    ''' </summary>
    Public Function TagOrTakeLabel(ByVal OpType As TagOrTakeType, ByVal RowNumber As Integer) As String
        Dim returnStr As String = TagOrTakeText(OpType) & " " & TagOrTakeRecordDesc(OpType, RowNumber)
        Return returnStr
    End Function

    ''' <summary>
    ''' A negative row number means there is no existing record, so each operation shows its own
    ''' placeholder; any non-negative row number is shown the same way for every operation, as the
    ''' number in parentheses.
    ''' </summary>
    Public Function TagOrTakeRecordDesc(ByVal OpType As TagOrTakeType, ByVal RowNumber As Integer) As String
        Select Case OpType
            Case GlobalVars.TagOrTakeType.Tag
                If RowNumber < 0 Then
                    Return "(New Asset)"
                Else
                    Return "(" & CStr(RowNumber) & ")"
                End If
            Case GlobalVars.TagOrTakeType.Take
                If RowNumber < 0 Then
                    Return "(Reinventory)"
                Else
                    Return "(" & CStr(RowNumber) & ")"
                End If
            Case GlobalVars.TagOrTakeType.Service
                If RowNumber < 0 Then
                    Return "(New Service)"
                Else
                    Return "(" & CStr(RowNumber) & ")"
                End If
            Case Else
                If RowNumber < 0 Then
                    Return "(New Entry)"
                Else
                    Return "(" & CStr(RowNumber) & ")"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Overload that always asks for the full wording rather than the abbreviation.
    ''' </summary>
    Public Function ObjectText(ByVal OpType As TagOrTakeType) As String
        Return ObjectText(OpType, False)
    End Function

    ''' <summary>
    ''' Tag and Take both name the object "Asset", so UseAbbreviation only changes the text for
    ''' Service ("S.O.") and for unrecognised types.
    ''' </summary>
    Public Function ObjectText(ByVal OpType As TagOrTakeType, ByVal UseAbbreviation As Boolean) As String
        Select Case OpType
            Case GlobalVars.TagOrTakeType.Tag
                Return "Asset"
            Case GlobalVars.TagOrTakeType.Take
                Return "Asset"
            Case GlobalVars.TagOrTakeType.Service
                If UseAbbreviation Then
                    Return "S.O."
                Else
                    Return "Service Order"
                End If
            Case Else
                If UseAbbreviation Then
                    Return "Unknown"
                Else
                    Return "Unknown Item"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Only the first character after leading whitespace is examined, case-insensitively: "  Yes",
    ''' "true" and "1" give True, while Nothing, "", "   " and "N" give False.
    ''' </summary>
    Public Function IsTrue(ByVal TY1string As String) As Boolean
        If TY1string Is Nothing Then Return False
        ' TrimStart removes leading whitespace only, so " y" still counts; ToLower lets "T" and
        ' "Y" match the lowercase cases below.
        Dim ty As String = TY1string.TrimStart.ToLower
        If ty.Length = 0 Then
            Return False
        Else
            Select Case ty.Substring(0, 1)
                Case "1", "t", "y"
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function

    ''' <summary>
    ''' Overload that removes the rows whose move number appears in the list and keeps the rest.
    ''' </summary>
    Public Sub RemoveWorkOrders(ByVal dt As DataTable, ByVal WoAlreadySentBack As ArrayList)
        RemoveWorkOrders(dt, WoAlreadySentBack, False)
    End Sub

    ''' <summary>
    ''' KeepItemsOnlyInList reverses the filter so only listed move numbers survive; with a Nothing
    ''' list nothing is listed, so keep mode empties the table and remove mode leaves it untouched.
    ''' </summary>
    Public Sub RemoveWorkOrders(ByVal dt As DataTable, ByVal WoAlreadySentBack As ArrayList, ByVal KeepItemsOnlyInList As Boolean)
        If dt Is Nothing Then Exit Sub
        Dim drRow As DataRow
        ' The loop runs from the last row to the first so that RemoveAt never shifts a row that is
        ' still to be visited.
        For intRowLp As Integer = dt.Rows.Count - 1 To 0 Step -1
            drRow = dt.Rows(intRowLp)
            Dim blnIsPartOfWorkOrderAlreadyBack As Boolean
            If WoAlreadySentBack Is Nothing Then
                blnIsPartOfWorkOrderAlreadyBack = False
            Else
                ' The row's l_movenum is lowercased before ArrayList.Contains, which compares with
                ' Equals, so the list must hold lowercase strings to match.
                blnIsPartOfWorkOrderAlreadyBack = WoAlreadySentBack.Contains(drRow("l_movenum").ToString.ToLower)
            End If
            If KeepItemsOnlyInList Then
                If Not blnIsPartOfWorkOrderAlreadyBack Then dt.Rows.RemoveAt(intRowLp)
            Else
                If blnIsPartOfWorkOrderAlreadyBack Then dt.Rows.RemoveAt(intRowLp)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Empties gv.dsWM in dependency order: relations first, then foreign keys, then the remaining
    ''' constraints, then the tables, so that no table is still bound to another by a relation or
    ''' constraint when the tables are dropped.
    ''' </summary>
    Public Sub dsWmClear()
        Dim intColLp As Integer

        gv.dsWM.Relations.Clear()

        For Each dt As DataTable In gv.dsWM.Tables
            ' Foreign keys are removed before the general Clear below, because a DataTable will
            ' not drop a unique constraint while a foreign key still refers to it; the loop runs
            ' backwards so RemoveAt keeps the remaining indexes valid.
            For intColLp = dt.Constraints.Count - 1 To 0 Step -1
                If TypeOf dt.Constraints(intColLp) Is ForeignKeyConstraint Then
                    dt.Constraints.RemoveAt(intColLp)
                End If
            Next
        Next
        For Each dt As DataTable In gv.dsWM.Tables
            dt.Constraints.Clear()
        Next

        gv.dsWM.Tables.Clear()
        gv.dsWM.Clear()
    End Sub

    ''' <summary>
    ''' Copies per-field metadata from the prompt table in gv.dsWM onto the matching TargetTable
    ''' columns as captions and ExtendedProperties, and appends read-only field names to
    ''' ReadOnlyList. It returns True whenever the prompt table exists, even if no field matched,
    ''' and False, changing nothing, when it is absent.
    ''' </summary>
    Public Function SetExtendedProps(ByVal PromptTable As String, ByRef TargetTable As DataTable, ByRef ReadOnlyList As ArrayList) As Boolean
        Dim dr As DataRow
        Dim dc As DataColumn
        Dim lLookup As Integer
        Dim strTable As String
        Dim strField As String

        Dim strLbl As String
        Dim lOrd As Integer
        Dim strRegex As String
        Dim strRxPattern As String
        Dim strRxReplace As String
        Dim strFlags As String
        Dim intAt As Integer
        Dim strCrLf As String
        Dim intLp As Integer

        Dim blnHasFields As Boolean
        blnHasFields = False

        If gv.dsWM.Tables.Contains(PromptTable) Then
            blnHasFields = True
            ' first, clear the allownull flag--may not be originally set that way
            For Each dc In TargetTable.Columns
                ' Every target column becomes nullable, including columns the prompt table never
                ' mentions.
                dc.AllowDBNull = True
            Next

            ' lOrd is the prompt table's own row position, which is later saved as
            ' "unsortedfldorder" next to the declared "fldorder".
            For lOrd = 0 To gv.dsWM.Tables(PromptTable).Rows.Count - 1
                dr = gv.dsWM.Tables(PromptTable).Rows(lOrd)
                strLbl = dr("fldcaption").ToString
                ' The field name is lowercased here, so ReadOnlyList and the lookup-table
                ' comparison below always see lowercase names.
                strField = dr("fldname").ToString.ToLower
                If TargetTable.Columns.Contains(strField) Then
                    TargetTable.Columns(strField).Caption = strLbl
                    With TargetTable.Columns(strField).ExtendedProperties
                        strRegex = dr("fldregex").ToString
                        ' fldregex may hold a pattern and a replacement separated by "-->": for
                        ' example "^(\d+)$-->$1" gives pattern "^(\d+)$" and replacement "$1";
                        ' without the separator the whole text is the pattern and the replacement
                        ' is empty.
                        If strRegex.Length > 0 Then
                            strCrLf = "-->"
                            intAt = strRegex.IndexOf(strCrLf)
                            If intAt >= 0 Then
                                strRxPattern = strRegex.Substring(0, intAt)
                                strRxReplace = strRegex.Substring(intAt + strCrLf.Length)
                            Else
                                strRxPattern = strRegex
                                strRxReplace = ""
                            End If
                        Else
                            strRxPattern = ""
                            strRxReplace = ""
                        End If
                        strFlags = dr("fldflags").ToString
                        ' lLookup becomes the index of the first lookup table whose name, after
                        ' its first two characters, equals the field name case-insensitively, or
                        ' -1 when no table matches or LuTableArr is Nothing.
                        lLookup = -1
                        If Not gv.LuTableArr Is Nothing Then
                            For intLp = 0 To (gv.LuTableArr.Length - 1)
                                strTable = gv.LuTableArr(intLp).TableName.Substring(2)
                                If strTable.ToLower = strField.ToLower Then
                                    lLookup = intLp
                                    Exit For
                                End If
                            Next
                        End If
                        ' ExtendedProperties.Add fails on a key that already exists, so each
                        ' column can receive this metadata only once: the same table must not be
                        ' processed twice, and the prompt table must not list a field twice.
                        .Add("fldname", dr("fldname").ToString)
                        .Add("fldflags", dr("fldflags").ToString)
                        .Add("fldlength", dr("fldlength").ToString)
                        .Add("fldtype", dr("fldtype").ToString)
                        .Add("fldcaption", dr("fldcaption").ToString)
                        .Add("flddefault", dr("flddefault").ToString)
                        .Add("flddftsrc", dr("flddftsrc").ToString)
                        .Add("fldfillreq", dr("fldfillreq").ToString)
                        .Add("fldorder", dr("fldorder").ToString)
                        .Add("fldregex", dr("fldregex").ToString)
                        .Add("rxpattern", strRxPattern)
                        .Add("rxreplace", strRxReplace)
                        ' The lookup index is stored as text; -1 marks a field with no lookup
                        ' table.
                        .Add("lookup", lLookup.ToString)
                        .Add("unsortedfldorder", lOrd.ToString)
                        ' The signature columns are optional in the prompt table; when they are
                        ' absent the defaults are "" for signature and "N" for sigflag and sigmk.
                        If dr.Table.Columns.Contains("fldsigval") Then
                            .Add("signature", dr("fldsigval").ToString)
                        Else
                            .Add("signature", "")
                        End If
                        If dr.Table.Columns.Contains("fldsigflag") Then
                            .Add("sigflag", dr("fldsigflag").ToString)
                        Else
                            .Add("sigflag", "N")
                        End If
                        If dr.Table.Columns.Contains("fldsigmk") Then
                            .Add("sigmk", dr("fldsigmk").ToString)
                        Else
                            .Add("sigmk", "N")
                        End If
                        ' Bit 2 of the numeric fldflags sets rotationtop: "3" gives 3 And 2 = 2,
                        ' so "Y", and "5" gives 0, so "N"; CInt needs fldflags to hold a number.
                        If (CInt(strFlags) And 2) > 0 Then
                            .Add("rotationtop", "Y")
                        Else
                            .Add("rotationtop", "N")
                        End If
                        ' fldrdonly is "Y" only when the column exists and IsTrue accepts its
                        ' text; otherwise it is "N".
                        If dr.Table.Columns.Contains("fldrdonly") AndAlso IsTrue(dr("fldrdonly").ToString) Then
                            .Add("fldrdonly", "Y")
                        Else
                            .Add("fldrdonly", "N")
                        End If
                    End With
                End If
                ' This check sits outside the column match, so a read-only field is added to
                ' ReadOnlyList even when TargetTable has no column of that name.
                If dr.Table.Columns.Contains("fldrdonly") AndAlso IsTrue(dr("fldrdonly").ToString) Then
                    ReadOnlyList.Add(strField)
                End If
            Next
        End If
        Return blnHasFields
    End Function

    ''' <summary>
    ''' Reads widths from the preference string "mapping:width,mapping:width"; for "name:80,qty:40"
    ''' and mapping "qty" it returns 40, and it returns -1 when no entry names the mapping.
    ''' </summary>
    Public Function ChildColumnWidthPreference(ByVal ts As DataGridTableStyle, ByVal ColumnMapping As String) As Integer
        Dim strColWidths() As String
        Dim strColWidth() As String
        Dim intColLp As Integer
        With ts
            strColWidths = gv.Preferences.ChildColumnWidths.Split(","c)
            'fmt is ChildColumnWidths="ColumnMapping:Width,ColumnMapping:Width,ColumnMapping:Width,
            For intColLp = LBound(strColWidths) To UBound(strColWidths)
                strColWidth = strColWidths(intColLp).Split(":"c)
                ' The mapping comparison is case-sensitive, and the first matching entry wins.
                If strColWidth(0) = ColumnMapping Then Return CInt(strColWidth(1))
            Next
        End With
        Return -1
    End Function

    ''' <summary>
    ''' Attempts to locate a lookup's value based on current cell value, and 
    ''' copy the Supplemental (PpcInit) field values to the current row.
    ''' </summary>
    ''' <param name="CallingGrid">The grid we're filling in.</param>
    ''' <param name="CallingCell">The current cell, so we can find the main data item.</param>
    ''' <param name="LookupGrid">Our detail grid that has the Edit Control or Touch on it.</param>
    ''' <returns>True if the values were applied; False otherwise.</returns>
    Public Function FillInRelatedFieldsFromLookupV3(ByVal CallingGrid As bsBaseDataGridClass, ByVal CallingCell As DataGridCell, ByVal LookupGrid As bsLookupGridClass) As Boolean
        Dim blnShowPrompt As Boolean
        Dim blnFilled As Boolean
        Dim PopUpName As String = "" 'The field name of the lookup (Note:v2 only)
        ' Stays Nothing unless a V2 popup lookup is found below.
        Dim actualLookup As LookupListItem = Nothing ' The actual lookup (v3 probably doesn't have this permanently)

        'Grab config preference for whether to validate toughbook fields when scanned
        blnShowPrompt = gv.Preferences.VerifyRelatedDataOnScan

        'Use different methodologies to find the lookup
        If gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then
            ' For V2 popups the lookup is found by field name: on an edit grid this is the calling
            ' column's mapping name, and on an input grid it is the "field" value of the calling
            ' row.
            Select Case CallingGrid.GridStyle
                Case GridType.EditGrid
                    PopUpName = CallingGrid.GridColumnInfo(CallingCell.ColumnNumber, GridColumnXInfo.MappingName).ToLower
                Case GridType.InputGrid
                    PopUpName = CallingGrid.grdDataRow(CallingCell.RowNumber)("field").ToString.ToLower
                Case Else
                    ' Leaving here returns the default False without touching either grid.
                    Exit Function
            End Select
            'We seem to have to find the V2 lookup

            For Each lookupItem As LookupListItem In gv.bsLookupsFile
                ' The first lookup whose PopupName matches the field name case-insensitively is
                ' used.
                If (PopUpName = lookupItem.PopupName.ToLower) Then
                    actualLookup = lookupItem
                    Exit For
                End If
            Next

            ' When no V2 lookup matches, nothing is filled and the input grid cursor is not
            ' advanced.
            If actualLookup Is Nothing Then Return False
            'Fill our lookup grid so we can find it like a v3 lookup 
            AssignDsFromV2LookupItem(LookupGrid, actualLookup)
        End If
        'We can now pretend that we found a legit v3 lookup.

        Dim arrHold As List(Of DataHolder) = BuildNewValArrV2(CallingGrid, CallingCell, LookupGrid)
        ' The prompt preference is passed through; FillInFields still asks whenever a target lies
        ' before the current prompt.
        blnFilled = FillInFields(CallingGrid, CallingCell, LookupGrid, arrHold, blnShowPrompt)
        If CallingGrid.GridStyle = GridType.InputGrid Then
            ' On an input grid the cursor moves to the next cell and the grid takes focus again
            ' whether or not anything was filled; this runs after FillInFields has put the cursor
            ' back on the calling cell.
            CType(CallingGrid, bsInputGridClass).MoveToNextCell(1, False)
            CallingGrid.Focus()
        End If

        Return blnFilled
    End Function

    ''' <summary>
    ''' RowColNumber is a column index on an edit grid and a row index on an input grid; the result
    ''' is the field's type code, with "C" and "D" handled specially by the fill routines below.
    ''' </summary>
    Public Function DbfType(ByVal CallingGrid As bsBaseDataGridClass, ByVal RowColNumber As Integer) As String
        Dim dc As DataColumn
        Dim dr As DataRow
        ' Assigning the function name sets the fallback result "U", which is returned for unknown
        ' grid styles and data sources and for columns with no "fldtype" property, such as tables
        ' that never went through SetExtendedProps.
        DbfType = "U"
        With CallingGrid
            Select Case CallingGrid.GridStyle
                Case GridType.EditGrid
                    If TypeOf .DataSource Is vBindingList Then
                        With .v2BindingList.FileHelper.Columns(RowColNumber)
                            Return .DbfType
                        End With
                    ElseIf TypeOf .DataSource Is DataView Then
                        dc = CType(.DataSource, DataView).Table.Columns(RowColNumber)
                        With dc.ExtendedProperties
                            If .ContainsKey("fldtype") Then Return .Item("fldtype").ToString
                        End With
                    ElseIf TypeOf .DataSource Is DataTable Then
                        dc = CType(.DataSource, DataTable).Columns(RowColNumber)
                        With dc.ExtendedProperties
                            If .ContainsKey("fldtype") Then Return .Item("fldtype").ToString
                        End With
                    End If
                Case GridType.InputGrid
                    ' On an input grid each row describes one field, and its "type" column holds
                    ' the code.
                    dr = grdDataRow(CallingGrid, RowColNumber)
                    Return dr("type").ToString
            End Select
        End With

    End Function

    ''' <summary>
    ''' Turns the matched lookup row into a DataHolder list, one entry per lookup column: the
    ''' column's value, the target row or column on the calling grid (-1 when none), and whether
    ''' PpcInit says to copy it for this grid's operation. Entries stay in lookup-column order.
    ''' </summary>
    Public Function BuildNewValArrV2(ByVal CallingGrid As bsBaseDataGridClass, ByVal CallingCell As DataGridCell, ByVal LookupGrid As bsLookupGridClass) As List(Of DataHolder)

        ' On entry:
        'Lookup currently displays value that we are trying to set.
        'CallingGrid is our current data entry grid
        'CallingCell is the cell in the data grid we are currently on
        'We will return a list of DataHolder items, one for each lookup column.
        Dim dh As DataHolder   'This is a return list element
        Dim dr As DataRow    'We might examine the data row
        Dim dhList As New List(Of DataHolder)
        Dim l As Integer 'index
        Dim strField As String    'Name of lookups key field we are currently trying to lookup something for
        Dim strLuField As String  'Name of the lookup column being copied
        Dim strCapt As String
        Dim strFldPpcInit As String
        Dim strValue As String

        ' Note prior to this routine, we have satisfied that CallingCell column has lookup.  Lookup is currently
        ' displaying proper value.
        ' On return, lookup grid will be pointing at datarow (effectively) that triggered lookup

        Dim lKeyValueRow As Integer
        Dim lRowColSuffix As Integer

        ' Need to loop through all destination fields
        ' And find ppcinit field for each
        lKeyValueRow = GetLookupDataRow(CallingGrid, CallingCell, LookupGrid)
        ' When the calling cell's value matches no lookup row, an empty list is returned, and
        ' FillInFields then does nothing.
        If lKeyValueRow >= 0 Then
            ' The index into gv.LuViewArr that the column count needs below; a vBindingList source
            ' does not use it.
            lRowColSuffix = GetLuViewLookupIndex(CallingGrid, CallingCell, LookupGrid)
            Dim colsall As Integer = 0
            ' For DataView and DataTable sources the column count comes from the gv.LuViewArr
            ' entry, while column details are read from LookupGrid.DataSource, so the two must
            ' have the same column layout.
            If TypeOf LookupGrid.DataSource Is vBindingList Then
                colsall = LookupGrid.v2BindingList.FileHelper.Columns.Count
            ElseIf TypeOf LookupGrid.DataSource Is DataView Then
                colsall = gv.LuViewArr(lRowColSuffix).Table.Columns.Count
            ElseIf TypeOf LookupGrid.DataSource Is DataTable Then
                colsall = gv.LuViewArr(lRowColSuffix).Table.Columns.Count
            Else
                ' Any other kind of lookup source yields an empty list.
                Return dhList
            End If
            For l = 0 To colsall - 1
                strLuField = ""
                strCapt = ""
                strFldPpcInit = ""
                ' Value from the matched lookup row in column l, with trailing padding removed.
                strValue = LookupGrid.Item(lKeyValueRow, l).ToString.TrimEnd
                strField = ""
                ' strField is the calling cell's own field and is the same for every lookup
                ' column; it decides the location age passed when the target is chosen.
                If Not CallingGrid.DataSource Is Nothing AndAlso Not LookupGrid.DataSource Is Nothing Then
                    Select Case CallingGrid.GridStyle
                        Case GridType.EditGrid
                            strField = CallingGrid.GridColumnInfo(CallingCell.ColumnNumber, GridColumnXInfo.MappingName)
                        Case GridType.InputGrid
                            strField = CallingGrid.grdDataRow(CallingCell.RowNumber)("field").ToString.ToLower
                        Case Else
                            'Nada
                    End Select
                End If
                If TypeOf LookupGrid.DataSource Is vBindingList Then
                    With LookupGrid.v2BindingList.FileHelper.Columns(l)
                        strLuField = .FldName
                        strCapt = .Caption
                        strFldPpcInit = .PpcInit
                    End With

                ElseIf TypeOf LookupGrid.DataSource Is DataView Then
                    With CType(LookupGrid.DataSource, DataView).Table.Columns(l)
                        strLuField = .ColumnName
                        strCapt = .Caption
                        ' The "PPCINIT" key is uppercase; a column without it gets "", which
                        ' GetDoPpcCopy reads as no copy for every operation.
                        If .ExtendedProperties.ContainsKey("PPCINIT") Then
                            strFldPpcInit = .ExtendedProperties("PPCINIT").ToString
                        Else
                            strFldPpcInit = ""
                        End If
                    End With
                ElseIf TypeOf LookupGrid.DataSource Is DataTable Then
                    With CType(LookupGrid.DataSource, DataTable).Columns(l)
                        strLuField = .ColumnName
                        strCapt = .Caption
                        If .ExtendedProperties.ContainsKey("PPCINIT") Then
                            strFldPpcInit = .ExtendedProperties("PPCINIT").ToString
                        Else
                            strFldPpcInit = ""
                        End If
                    End With
                End If

                '(here we populate dhList responses and decide to populate columns we know about)
                Dim TargetAge As LocationAge = GetLocAge(strField)
                ' rowCelDest is where this lookup column would land on the calling grid (a column
                ' on an edit grid, a row on an input grid), or -1 when there is no place for it.
                Dim rowCelDest As Integer = AdjustedTargetRow(CallingGrid, strLuField, strCapt, TargetAge)
                dh = New DataHolder
                ' Decided before the collision check because the check compares this entry's copy
                ' flag with the earlier one's.
                dh.Ppc = GetDoPpcCopy(CallingGrid, strFldPpcInit)
                ' If an earlier entry already targets the same place, a copying entry beats a
                ' non-copying one: for example, "location" (no copy) followed by "last location"
                ' (copy) both aimed at row 3 sends "location" back to -1 with its own caption, and
                ' "last location" takes row 3. In every other case the newcomer gets -1.
                For Each datH As DataHolder In dhList
                    If datH.RowCol = rowCelDest Then
                        If datH.Ppc Or Not dh.Ppc Then
                            rowCelDest = -1
                        Else
                            datH.Ppc = False
                            datH.RowCol = -1
                            datH.Caption = datH.OriginalCaption

                        End If
                        Exit For
                    End If
                Next

                dh.Caption = strCapt
                dh.FieldName = strLuField
                dh.Value = strValue
                dh.RowCol = rowCelDest
                ' When there is a target, the field name and caption are taken from the calling
                ' grid's column or row, so the confirmation text uses the form's labels rather
                ' than the lookup's.
                If rowCelDest > -1 Then
                    Dim strLkStyleFld As String
                    strLkStyleFld = ""
                    Dim strLkStyleCapt As String
                    strLkStyleCapt = ""
                    Dim strDbfType As String  'Issue is that values like the 19000101 may refuse to transfer themselves as "1/01/1900"
                    strDbfType = DbfType(CallingGrid, rowCelDest)
                    Select Case CallingGrid.GridStyle
                        Case GridType.EditGrid
                            strLkStyleFld = ColumnFieldName(CallingGrid, rowCelDest).ToLower
                            strLkStyleCapt = ColumnCaption(CallingGrid, rowCelDest)
                        Case GridType.InputGrid
                            dr = grdDataRow(CallingGrid, rowCelDest)
                            strLkStyleFld = dr("field").ToString.ToLower
                            strLkStyleCapt = dr("caption").ToString
                    End Select
                    ' For a date target, a value made only of spaces and slashes, such as "  /  /
                    ' ", becomes "" so the field is left blank; a value like "19000101" is kept
                    ' unchanged.
                    If strDbfType = "D" Then
                        If String.IsNullOrEmpty(strValue) Then
                            strValue = ""
                        Else
                            Dim strToTest As String
                            strToTest = strValue.Replace(" ", "").Replace("/", "")
                            If strToTest.Length = 0 Then
                                strValue = ""   ' default the date to empty, not 1/1/1900
                            End If
                        End If
                    End If
                    dh.Value = strValue.TrimEnd
                    dh.FieldName = strLkStyleFld
                    ' Used to use the value of the cell on our Form to fill in the caption--problem is rows
                    ' may not always be the exact same
                    ' With the child data row, we should always be able to fill in the appropriate caption.
                    dh.Caption = strLkStyleCapt.Trim
                Else
                    dh.Value = strValue.TrimEnd
                    dh.FieldName = strLuField
                    dh.Caption = strCapt.Trim
                End If
                ' dh.OriginalCaption since child grid may say 'last location', but the caption for the grid row
                ' on the parent grid might end up being just 'location'
                dh.OriginalCaption = strCapt.Trim
                ' Entries with an empty field name, for example a target row whose "field" is
                ' blank, are dropped.
                If Not String.IsNullOrEmpty(dh.FieldName) Then dhList.Add(dh)
            Next
        End If

        Return dhList

    End Function

    ' Old form is (last value) set current view to same row that points at child value
    '             set childlu = new view(current row and columnname)
    '             map values within newchildlu
    '             must do one at a time--and probably in order?  (deal later)
    '             for each deal with prompt if requested
    '             move child to that field.
    Public Function FillInFields(ByVal CallingGrid As bsBaseDataGridClass, ByVal CallingCell As DataGridCell, ByVal LookupGrid As bsLookupGridClass, ByRef dh As List(Of DataHolder), ByVal ShowPrompt As Boolean) As Boolean
        ' Returns true if work done, SO things like the parent can update links (and ensure values are refreshed)

        ' On Entry,
        ' CallingGrid is the current grid.
        ' CallingCell is the cell calling us (so we know column and row for grids, and
        ' what column holds our primary data.
        ' LookupGrid is the current LookupGrid
        ' dh is a list of DataHolder containing {fieldname, value} pairs (in order by row as they appear
        ' on the form.
        '
        ' Description of values in the DataHolder class:
        ' DataHolder.FieldName is the name of the field we want to update
        ' DataHolder.Value is the value we want to set our field to
        ' DataHolder.OriginalCaption is the original caption (so 'last whatever' replaced is not lost
        ' DataHolder.Caption is the caption shown to the user for this value
        ' DataHolder.RowCol is -1 when the field has no target on the form,
        ' the 0-based column number on an edit grid, the 0-based row on an input grid
        ' DataHolder.Ppc says whether the value has PpcInit=Y
        ' We make no assumptions about the lookup that created the dh list, or the lookupGrid
        ' data (or cursor) other than we would prefer to leave the lookup alone, and make sure the callingcell
        ' points to the calling cell before exiting.

        FillInFields = False
        ' An empty or missing list returns False without showing a prompt or moving the cursor.
        If dh Is Nothing Then Exit Function
        If dh.Count = 0 Then Exit Function

        Dim strWhat As String        'string of all our possible captions and values (function level)
        Dim blnFilledBotched As Boolean 'one of our values pertains to a cell 'preceding the current cell
        Dim blnFilled As Boolean     'we think we have a value to put into a screen cell (function level)
        Dim intInRet As MsgBoxResult 'Our return value from query about this info with user
        Dim blnBotched As Boolean    'we found a value to write into the grid
        Dim intRowCol As Integer     'Temporary value
        Dim dcStillAt As DataGridCell 'If we move to a different cell, try returning to that cell quickly.

        strWhat = ""                  ' Valid captions and values (function level)
        blnFilled = False             ' Do we think we have valid data for the cells?
        blnFilledBotched = False      ' Anything up on the screen to process? (funct lvl)

        ' Takes the calling cell's column number on an edit grid and its row number on an input
        ' grid; a target whose RowCol is below this value is treated as lying before the current
        ' prompt.
        intRowCol = CInt(IIf(CallingGrid.GridStyle = GridType.EditGrid, CallingCell.ColumnNumber, CallingCell.RowNumber))

        ' A snapshot of the cursor, so the cell it started on can be restored after the writes
        ' below.
        dcStillAt = New System.Windows.Forms.DataGridCell(CallingGrid.CurrentCell.RowNumber, CallingGrid.CurrentCell.ColumnNumber)
        Dim strFill As String = ""

        ' Entries that will be written (copy flag set and a target exists) go into strFill; all the
        ' others are listed in strWhat as information only. Any target before the current position
        ' sets blnFilledBotched.
        For Each dhItem As DataHolder In dh
            'Compare the item against our ppcinit fields only
            'And keep track of what columns are heing updated
            If dhItem.Ppc And dhItem.RowCol > -1 Then
                strFill &= dhItem.Caption & "=" & dhItem.Value & vbCrLf
                blnFilled = True
            Else
                strWhat &= dhItem.Caption & "=" & dhItem.Value & vbCrLf
            End If
            If dhItem.RowCol < intRowCol AndAlso dhItem.RowCol > -1 Then
                blnFilledBotched = True
            End If
        Next

        ' Starts as Yes, so when nothing needs confirming, processing continues without a prompt.
        intInRet = MsgBoxResult.Yes
        'Here we possibly show the user a prompt box
        If blnFilled Or blnFilledBotched Then
            'Determine the data that was 'botched' or already set with user-typed or set PpcInit data
            Dim strAsk As String = ""
            ' Select Case True takes the first true branch: with strFill "Dept=12" and strWhat
            ' "Desc=Chair" the text is the Dept line, a blank line, "For your info only:", and
            ' then the Desc line.
            Select Case True
                Case ((strFill.Length > 0) And (strWhat.Length > 0))
                    strAsk = strFill & vbCrLf & "For your info only:" & vbCrLf & strWhat
                Case (strFill.Length > 0)
                    strAsk = strFill
                Case (strWhat.Length > 0)
                    strAsk = "For your info only:" & vbCrLf & strWhat
                Case Else
                    strAsk = "Nothing to display"
            End Select
            'If user wants to see the prompt, then have them do it here
            If (Not ShowPrompt) And (Not blnFilledBotched) Then
                intInRet = MsgBoxResult.Yes
            Else
                Dim frm As New frmMsgBoxWlist(CallingGrid.ThisForm, strAsk, Nothing)
                ' Lets pending window messages be processed before the modal dialog opens.
                Application.DoEvents()
                ' Any answer other than Yes cancels every write, and the function then returns
                ' False.
                If frm.ShowDialog = DialogResult.Yes Then
                    intInRet = MsgBoxResult.Yes
                Else
                    intInRet = MsgBoxResult.No
                End If
            End If
        End If

        ' if the original message didn't get canceled, do processing
        If intInRet = MsgBoxResult.Yes Then
            ' Set as soon as the user accepts, so it stays True even if every per-cell
            ' confirmation below is declined or cancelled.
            FillInFields = True
            For intLp As Integer = 0 To dh.Count - 1
                ' Should always go to cells left to right (since dh in that order)

                If dh.Item(intLp).Ppc And dh.Item(intLp).RowCol > -1 Then
                    blnBotched = True

                    ' A target before the current prompt needs its own confirmation; for later
                    ' targets intInRet keeps its last value, which is Yes here.
                    If dh.Item(intLp).RowCol < intRowCol Then
                        ' We blnFilled, but we need to confirm before setting a cell in front of 
                        ' where we are sitting.
                        intInRet = bsMsgBox(CallingGrid.ThisForm, 41, dh.Item(intLp).Caption & " is in front of the current prompt. Really overwrite its data?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)
                    End If
                    ' Yes writes the value, No skips this cell and resets intInRet to Yes so that
                    ' later cells are not blocked, and Cancel stops all remaining writes.
                    Select Case intInRet
                        Case MsgBoxResult.Yes
                            ' Set Value into grid
                            Dim strType As String
                            ' Character ("C") values lose trailing spaces before they are written,
                            ' while other types are written unchanged; an input grid writes to the
                            ' target row's LockEditsToColumn, and an edit grid writes to the
                            ' target column of the calling row.
                            strType = DbfType(CallingGrid, dh.Item(intLp).RowCol)
                            If CallingGrid.GridStyle = GridType.InputGrid Then
                                If strType = "C" Then
                                    CallingGrid.Item(dh.Item(intLp).RowCol, CallingGrid.LockEditsToColumn) = dh.Item(intLp).Value.TrimEnd
                                Else
                                    CallingGrid.Item(dh.Item(intLp).RowCol, CallingGrid.LockEditsToColumn) = dh.Item(intLp).Value
                                End If
                            Else
                                If strType = "C" Then
                                    CallingGrid.Item(CallingCell.RowNumber, dh.Item(intLp).RowCol) = dh.Item(intLp).Value.TrimEnd
                                Else
                                    CallingGrid.Item(CallingCell.RowNumber, dh.Item(intLp).RowCol) = dh.Item(intLp).Value
                                End If
                            End If

                        Case MsgBoxResult.No
                            intInRet = MsgBoxResult.Yes
                        Case MsgBoxResult.Cancel
                            Exit For
                    End Select
                End If
            Next
        End If
        ' Writing into other cells can move the cursor, so it is returned to the snapshot taken on
        ' entry.
        If CallingGrid.CurrentCell.RowNumber <> dcStillAt.RowNumber OrElse _
        CallingGrid.CurrentCell.ColumnNumber <> dcStillAt.ColumnNumber Then
            CallingGrid.CurrentCell = dcStillAt
        End If

        Return FillInFields

    End Function

    ''' <summary>
    ''' Gives the gv.LuViewArr index for the calling field, read from the edit grid's column
    ''' metadata or from the input grid row's "lookup" column; it returns -1 when either grid has no
    ''' data source or the grid style is neither of these.
    ''' </summary>
    Public Function GetLuViewLookupIndex(ByVal CallingGrid As bsBaseDataGridClass, ByVal CallingCell As DataGridCell, ByVal LookupGrid As bsLookupGridClass) As Integer

        GetLuViewLookupIndex = -1
        If CallingGrid.DataSource Is Nothing OrElse LookupGrid.DataSource Is Nothing Then
            Exit Function
        Else
            Dim strLu As String
            Select Case CallingGrid.GridStyle
                Case GridType.EditGrid
                    strLu = CallingGrid.GridColumnInfo(CallingCell.ColumnNumber, GridColumnXInfo.MappingName)
                    GetLuViewLookupIndex = CInt(CallingGrid.TableColumnInfo(strLu, TableColumnXInfo.fldLookup))
                Case GridType.InputGrid
                    strLu = CallingGrid.grdDataRow(CallingCell.RowNumber)("field").ToString.ToLower
                    GetLuViewLookupIndex = CInt(CallingGrid.grdDataRow(CallingCell.RowNumber)("lookup"))
            End Select
        End If

    End Function

    ''' <summary>
    ''' Overload that searches for the value currently in the calling cell.
    ''' </summary>
    Public Function GetLookupDataRow(ByVal CallingGrid As bsBaseDataGridClass, ByVal CallingCell As DataGridCell, ByVal LookupGrid As bsLookupGridClass) As Integer
        Return GetLookupDataRow(CallingGrid, CallingCell, LookupGrid, Nothing)
    End Function

    ''' <summary>
    ''' Finds the lookup row for ValueToFind and returns its index, or -1. A found row is kept only
    ''' if its first-column value equals the searched value or starts with it; for example,
    ''' searching "12" keeps "1234" but rejects "0012", and an empty value on either side always
    ''' rejects the row.
    ''' </summary>
    Public Function GetLookupDataRow(ByVal CallingGrid As bsBaseDataGridClass, ByVal CallingCell As DataGridCell, ByVal LookupGrid As bsLookupGridClass, ByVal ValueToFind As String) As Integer
        Dim strLuValue As String
        Dim lUsingLu As Integer
        GetLookupDataRow = -1
        strLuValue = "*"
        GetLookupDataRow = -1
        If CallingGrid.DataSource Is Nothing OrElse LookupGrid.DataSource Is Nothing Then
            'Nada
        Else
            If ValueToFind Is Nothing Then
                Select Case CallingGrid.GridStyle
                    Case GridType.EditGrid
                        ' An edit grid supplies the calling cell itself, while an input grid
                        ' supplies the row's value column, LockEditsToColumn.
                        ValueToFind = CallingGrid.Item(CallingCell.RowNumber, CallingCell.ColumnNumber).ToString
                    Case GridType.InputGrid
                        ValueToFind = CallingGrid.Item(CallingCell.RowNumber, CallingGrid.LockEditsToColumn).ToString
                End Select
            End If
            ' For any other grid style ValueToFind stays Nothing here, and the result is -1.
            If Not ValueToFind Is Nothing Then
                If TypeOf LookupGrid.DataSource Is vBindingList Then
                    With CType(LookupGrid, bsLookupGridClass)
                        GetLookupDataRow = .v2BindingList.BinarySearch(0, ValueToFind, True)
                        If GetLookupDataRow > -1 Then
                            ' The V2 list is searched on its first column, and the key found is
                            ' trimmed before the prefix check below.
                            strLuValue = .v2BindingList.CellValue(GetLookupDataRow, 0).ToString.TrimEnd
                        End If
                    End With
                Else
                    lUsingLu = GetLuViewLookupIndex(CallingGrid, CallingCell, LookupGrid)
                    If lUsingLu > -1 Then
                        If TypeOf LookupGrid.DataSource Is DataView Then
                            ' DataView.Find searches the view's sort key and returns the position
                            ' in sorted order; callers read lookup-grid cells at this position, so
                            ' the grid must show the view's rows in the same order.
                            GetLookupDataRow = gv.LuViewArr(lUsingLu).Find(ValueToFind)
                            If GetLookupDataRow > -1 Then
                                strLuValue = gv.LuViewArr(lUsingLu).Item(GetLookupDataRow).Item(0).ToString 'by col 1
                            End If
                        ElseIf TypeOf LookupGrid.DataSource Is DataTable Then
                            GetLookupDataRow = gv.LuViewArr(lUsingLu).Find(ValueToFind)
                            If GetLookupDataRow > -1 Then
                                strLuValue = gv.LuViewArr(lUsingLu).Item(GetLookupDataRow).Item(0).ToString 'by col 1
                            End If
                        End If
                    End If
                End If
                ' The prefix test keeps near matches from the search only when the lookup key
                ' begins with what was entered.
                If GetLookupDataRow >= 0 Then
                    If ValueToFind = strLuValue Then
                        'Good match
                    ElseIf (ValueToFind.Length = 0) OrElse (strLuValue.Length = 0) Then
                        GetLookupDataRow = -1
                    Else
                        If strLuValue.StartsWith(ValueToFind) Then
                            ' Good match
                        Else
                            GetLookupDataRow = -1
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' PpcInit holds one Y/N flag per operation: position 0 for Tag, 1 for Take and 2 for Service,
    ''' chosen by the calling grid's default operation. Only an uppercase "Y" counts.
    ''' </summary>
    Public Function GetDoPpcCopy(ByVal CallingGrid As bsBaseDataGridClass, ByVal PpcInitValue As String) As Boolean
        Dim frmCall As Form
        Dim fld As TagOrTakeType
        frmCall = CallingGrid.ThisForm

        ' Padding with "NNN" makes short values safe to index: "" becomes "NNN", so every flag is
        ' off, and "Y" becomes "YNNN", so only Tag copies.
        PpcInitValue = PpcInitValue & "NNN"
        fld = CallingGrid.DefaultTagTAkeValue
        Select Case fld
            Case GlobalVars.TagOrTakeType.Service
                Return (PpcInitValue.Substring(2, 1) = "Y")
            Case GlobalVars.TagOrTakeType.Tag
                Return (PpcInitValue.Substring(0, 1) = "Y")
            Case GlobalVars.TagOrTakeType.Take
                Return (PpcInitValue.Substring(1, 1) = "Y")
            Case Else
                Return False
        End Select

    End Function

End Module
End Namespace
