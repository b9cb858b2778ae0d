Imports System.Runtime.InteropServices
Imports Symbol.Barcode
Imports InTheHand.WindowsMobile.PocketOutlook

Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form

#Region " windows code "

#End Region

    ''' <summary>
    ''' With ForceRebuild, the existing table loses its rows and columns and both views are dropped,
    ''' so the schema block below runs again. Without it, the schema is built only once.
    ''' </summary>
    Public Sub BuildTable(ByVal ForceRebuild As Boolean)
        If ForceRebuild AndAlso dtInput IsNot Nothing Then
            dtInput.Clear()
            dtInput.AcceptChanges()
            dtInput.Columns.Clear()
            dtInput.AcceptChanges()
            If dvTagView IsNot Nothing Then dvTagView.Dispose()
            If dvTakeView IsNot Nothing Then dvTakeView.Dispose()
            dvTagView = Nothing
            dvTakeView = Nothing
        End If
        ' The caption column acts as the marker that the schema exists. After a forced rebuild it
        ' is gone, so the columns, views, style and font are all set up again.
        If Not dtInput.Columns.Contains("caption") Then

            grdInput.ColumnHeadersVisible = False
            grdInput.RowHeadersVisible = False

            ' Value is the second column (index 1), which lines up with the cell read by
            ' grdInput.Item(row, 1) in the lookup searches.
            dtInput.Columns.Add("caption", Type.GetType("System.String"))
            dtInput.Columns.Add("value", Type.GetType("System.String"))
            dtInput.Columns.Add("type", Type.GetType("System.String"))
            dtInput.Columns.Add("size", Type.GetType("System.String"))

            'invisible
            dtInput.Columns.Add("field", Type.GetType("System.String"))
            ' intag and intake filter the two views, and tagfldorder and takefldorder sort them.
            ' Lookup holds an index into Main.gv.LuViewArr, and a negative value means the field
            ' has no lookup table.
            dtInput.Columns.Add("intag", Type.GetType("System.Boolean"))
            dtInput.Columns.Add("intake", Type.GetType("System.Boolean"))
            dtInput.Columns.Add("tagentry", Type.GetType("System.Int32"))
            dtInput.Columns.Add("takeentry", Type.GetType("System.Int32"))
            dtInput.Columns.Add("tagfldorder", Type.GetType("System.Int32"))
            dtInput.Columns.Add("takefldorder", Type.GetType("System.Int32"))
            dtInput.Columns.Add("unsortedfldorder", Type.GetType("System.Int32"))
            dtInput.Columns.Add("lookup", Type.GetType("System.Int32"))
            dtInput.Columns.Add("rxpattern", Type.GetType("System.String"))
            dtInput.Columns.Add("rxreplace", Type.GetType("System.String"))
            dtInput.Columns.Add("sigflag", Type.GetType("System.String"))
            dtInput.Columns.Add("signature", Type.GetType("System.String"))
            dtInput.Columns.Add("sigmk", Type.GetType("System.String"))

            ' DataSet.Tables.Add throws if a table of the same name is already present, so the
            ' name is checked first.
            If Not (dsInput.Tables.Contains(dtInput.TableName)) Then
                dsInput.Tables.Add(dtInput)
            End If

            If dvTagView IsNot Nothing Then dvTagView.Dispose() : dvTagView = Nothing
            If dvTakeView IsNot Nothing Then dvTakeView.Dispose() : dvTakeView = Nothing

            ' Each view keeps only the current rows flagged for its mode, ordered by that mode's
            ' field order. Ties are broken by unsortedfldorder.
            dvTagView = New DataView(dtInput, "intag=true", "tagfldorder,unsortedfldorder", DataViewRowState.CurrentRows)
            dvTakeView = New DataView(dtInput, "intake=true", "takefldorder,unsortedfldorder", DataViewRowState.CurrentRows)

            'sizing all below set defaultsize for the table, so this adds to table only when that table is first opened
            Me.AddDataTableStyle()

            'last need to select a font size for this table, enable the menu item for that size
            Select Case Main.gv.Preferences.FontHeight
                ' Any stored height other than 6, 8, 10 or 12 falls to Case Else and is rewritten
                ' as 14. For example, a stored 9 becomes 14 in the preferences.
                Case 6
                    Me.SetGridFont(6, mnuInputFont6)
                Case 8
                    Me.SetGridFont(8, mnuInputFont8)
                Case 10
                    Me.SetGridFont(10, mnuInputFont10)
                Case 12
                    Me.SetGridFont(12, mnuInputFont12)
                Case Else : Main.gv.Preferences.FontHeight = 14
                    Me.SetGridFont(14, mnuInputFont14)
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Widens the cell by one pixel on each side and shifts only Y by the grid's Top. It then trims
    ''' the width so the editor does not run over a visible vertical scrollbar. Example: a cell at
    ''' X=0 with W=100 gives X=-1, W=102, Right=101. With the scrollbar Left at 95, the width drops
    ''' by 5 to 97, giving Right=96.
    ''' </summary>
    Private Function CalcPopupEditBounds(ByVal cellbounds As Rectangle) As Rectangle
        Dim cb As Rectangle = New Rectangle(cellbounds.X - 1, cellbounds.Y - 1, cellbounds.Width + 2, cellbounds.Height + 2)
        cb.Y += grdInput.Top
        With grdInput.VertScrollBar
            If .Visible Then
                If cb.Right >= .Left Then
                    cb.Width -= (cb.Right - .Left) - 1
                End If
            End If
        End With
        Return cb
    End Function

    ''' <summary>
    ''' Classifies a field by its prefix. l_ and ud_l give Current, o_ and ud_o give Prior, and
    ''' anything else (including Nothing) gives Unknown. The test is case-sensitive, and
    ''' BuildNewValArrV2 passes a lowercased name.
    ''' </summary>
    Public Function GetLocAge(ByVal CurrentFieldName As String) As LocationAge
        GetLocAge = LocationAge.Unknown
        Dim CurFld As String = "l_"
        Dim PriorFld As String = "o_"

        If CurrentFieldName IsNot Nothing Then
            If CurrentFieldName.StartsWith(CurFld) Then
                GetLocAge = LocationAge.Current
            ElseIf CurrentFieldName.StartsWith(PriorFld) Then
                GetLocAge = LocationAge.Prior
            ElseIf CurrentFieldName.StartsWith("ud_l") Then
                GetLocAge = LocationAge.Current
            ElseIf CurrentFieldName.StartsWith("ud_o") Then
                GetLocAge = LocationAge.Prior

            Else
                GetLocAge = LocationAge.Unknown
            End If
        End If
    End Function

    ''' <summary>
    ''' The value is padded with "NNN" and cut to three characters, so "Y" becomes "YNN", "" becomes
    ''' "NNN", and "NYYNN" becomes "NYY". Position 0 is tag, 1 is take and 2 is service. Only an
    ''' uppercase "Y" counts, so a numeric value such as "1123" always yields False.
    ''' </summary>
    Public Function GetDoPpcCopy(ByVal PpcInitValue As String) As Boolean
        'PpcInit values is yynnn or 1123 may be twice as long
        'this function takes only first 3 values
        'function returns true if the flag for the current mode (tag, take or service) is Y
        ' otherwise return false
        'note: this is not ppcinit for the fields to receive data, but for the lookup (book) table fields that are sending data

        PpcInitValue = (PpcInitValue & "NNN").Substring(0, 3)
        ' so if 11 or 3 char nn, still do substring(0,3)

        If PpcInitValue.Substring(0, 1) = "Y" AndAlso DefaultTagTakeValue = GlobalVars.TagOrTakeType.Tag Then Return True
        If PpcInitValue.Substring(1, 1) = "Y" AndAlso DefaultTagTakeValue = GlobalVars.TagOrTakeType.Take Then Return True
        If PpcInitValue.Substring(2, 1) = "Y" AndAlso DefaultTagTakeValue = GlobalVars.TagOrTakeType.Service Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Scans input rows from last to first and stops at the first row that matches, so the lowest
    ''' matching row in the grid wins. For each row the rules are tried in order: exact field name,
    ''' location mapping, ud_ suffix, fixed equivalents, then caption. Returns -1 if nothing
    ''' matches. Only LookupFldName is lowercased, so input field names must already be lowercase to
    ''' match.
    ''' </summary>
    Public Function AdjustedTargetRow(ByVal GrdInputFldname As String, ByVal LookupFldName As String, ByVal LookupFldCaption As String, ByVal LocAge As LocationAge) As Integer
        GrdInputFldname = GrdInputFldname.ToLower
        LookupFldName = LookupFldName.ToLower
        'For table adjustment, convert field names to lowercase first to make comparison easier
        AdjustedTargetRow = -1
        Dim cap As String = ""
        Dim fld As String = ""
        Dim subfld As String = ""
        Dim rtype As String = ""

        For g As Integer = NumInputRows() - 1 To 0 Step -1
            Dim dr As DataRow = grdInputDataRow(g)
            rtype = dr.Item("type").ToString
            fld = dr.Item("field").ToString
            cap = dr.Item("caption").ToString
            subfld = dr.Item("type").ToString
            ' An exact field-name match wins without consulting LocAge.
            If fld = LookupFldName Then
                AdjustedTargetRow = g
            ElseIf LocAge <> LocationAge.Unknown Then
                Select Case LocAge
                    Case LocationAge.Current
                        Select Case LookupFldName
                            Case "prjreg" : If fld = "l_prjreg" Then AdjustedTargetRow = g
                            Case "bldg" : If fld = "l_bldg" Then AdjustedTargetRow = g
                            Case "floor" : If fld = "l_floor" Then AdjustedTargetRow = g
                            Case "rm_area" : If fld = "l_rm_area" Then AdjustedTargetRow = g
                            Case "xlo05" : If fld = "l_xlo05" Then AdjustedTargetRow = g
                            Case "xlo06" : If fld = "l_xlo06" Then AdjustedTargetRow = g
                            Case "xlo07" : If fld = "l_xlo07" Then AdjustedTargetRow = g
                            Case "xlo08" : If fld = "l_xlo08" Then AdjustedTargetRow = g
                            Case "xlo09" : If fld = "l_xlo09" Then AdjustedTargetRow = g
                            Case "rm_tag" : If fld = "l_rm_tag" Then AdjustedTargetRow = g
                            Case "loc_desc" : If fld = "l_desc" Then AdjustedTargetRow = g
                        End Select
                    Case LocationAge.Prior
                        Select Case LookupFldName
                            Case "prjreg" : If fld = "o_prjreg" Then AdjustedTargetRow = g
                            Case "bldg" : If fld = "o_bldg" Then AdjustedTargetRow = g
                            Case "floor" : If fld = "o_floor" Then AdjustedTargetRow = g
                            Case "rm_area" : If fld = "o_rm_area" Then AdjustedTargetRow = g
                            Case "xlo05" : If fld = "o_xlo05" Then AdjustedTargetRow = g
                            Case "xlo06" : If fld = "o_xlo06" Then AdjustedTargetRow = g
                            Case "xlo07" : If fld = "o_xlo07" Then AdjustedTargetRow = g
                            Case "xlo08" : If fld = "o_xlo08" Then AdjustedTargetRow = g
                            Case "xlo09" : If fld = "o_xlo09" Then AdjustedTargetRow = g
                            Case "rm_tag" : If fld = "o_rm_tag" Then AdjustedTargetRow = g
                            Case "loc_desc" : If fld = "o_desc" Then AdjustedTargetRow = g
                        End Select
                End Select
            End If

            'look for field ending after last underscore and use this match (for user defined fields)
            If AdjustedTargetRow = -1 And fld.StartsWith("ud_") And Not LookupFldName.StartsWith("ud_") And LookupFldName.Length >= 3 Then
                Dim subfld2 As String = fld.Substring(3)
                Dim subfld1 As String = LookupFldName.Replace("_", "")
                If subfld2 = subfld1 Then AdjustedTargetRow = g
            End If
            ' The mirror case: lookup name "ud_abc" matches an input field "abc" or "a_bc".
            If AdjustedTargetRow = -1 And Not fld.StartsWith("ud_") And LookupFldName.StartsWith("ud_") Then
                Dim subfld2 As String = LookupFldName.Substring(3)
                Dim subfld1 As String = fld.Replace("_", "")
                If subfld2 = subfld1 Then AdjustedTargetRow = g
            End If


            ' Equivalents 
            If AdjustedTargetRow = -1 Then
                ' Fixed pairs: comments, o_note and l_note all land on the input field comment,
                ' and o_name and l_name land on ow_name.
                If LookupFldName = "comments" And fld = "comment" Then AdjustedTargetRow = g
                If LookupFldName = "o_note" And fld = "comment" Then AdjustedTargetRow = g
                If LookupFldName = "l_note" And fld = "comment" Then AdjustedTargetRow = g
                If LookupFldName = "o_name" And fld = "ow_name" Then AdjustedTargetRow = g
                If LookupFldName = "l_name" And fld = "ow_name" Then AdjustedTargetRow = g
            End If

            ' The last resort is the caption, compared trimmed and case-insensitively.
            If AdjustedTargetRow = -1 And cap.ToLower.Trim = LookupFldCaption.ToLower.Trim Then
                AdjustedTargetRow = g
            End If
            If AdjustedTargetRow > -1 Then Exit For
        Next
    End Function

    ''' <summary>
    ''' A row number that is already known wins. Otherwise the value in column 1 of the input row is
    ''' searched: by BinarySearch on the V2 list, or by Find on the field's LuViewArr view. Returns
    ''' -1 when there is no input row, no lookup, no view or no rows.
    ''' </summary>
    Public Function GetLookupDataRow(ByVal grdInputRow As Integer, ByVal drLookupDataRowno As Integer, ByVal IsV2 As Boolean) As Integer
        If drLookupDataRowno > -1 Then
            Return drLookupDataRowno
        ElseIf grdInputRow > -1 And IsV2 Then
            Dim grdfield As String = grdInputDataRow(grdInputRow).Item("field").ToString.ToLower
            Dim grdVal As String = grdInput.Item(grdInputRow, 1).ToString
            Return v2BindingList.BinarySearch(0, grdVal, True)
        ElseIf grdInputRow > -1 And Not IsV2 Then
            Dim drInput As DataRow = grdInputDataRow(grdInputRow)
            Dim lu As Integer = CType(drInput.Item("lookup").ToString, Integer)
            If lu < 0 Then 'there is no lookup file/datatable
                Return -1
            ElseIf Main.gv.LuViewArr(lu) Is Nothing Then 'datatable not created
                Return -1
            ElseIf Main.gv.LuViewArr(lu).Count = 0 Then 'no rows to search through
                Return -1
            Else
                Dim grdVal As String = grdInput.Item(grdInputRow, 1).ToString
                ' DataView.Find searches the view's sort key and returns -1 when no row matches.
                Return Main.gv.LuViewArr(lu).Find(grdVal)
            End If
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Produces one DataHolder per lookup column, carrying its value, its caption and the input row
    ''' it should go to (RowCol, or -1 if none). Returns an empty list when no lookup row is found.
    ''' </summary>
    Public Function BuildNewValArrV2(ByVal grdInputRow As Integer, ByVal drLookupDataRowNo As Integer, ByVal IsV2 As Boolean) As List(Of DataHolder)

        BuildNewValArrV2 = New List(Of DataHolder)          'clear out list first
        Dim drLookup As DataRow = Nothing
        Dim drInput As DataRow
        Dim LocAge As LocationAge
        Dim lu As Integer = -1

        'look for specific row to use from the lookup rows
        drLookupDataRowNo = GetLookupDataRow(grdInputRow, drLookupDataRowNo, IsV2)

        If drLookupDataRowNo >= 0 Then
            'now loop through the lookup row and add data to dataholder array
            Dim lookupFldCount As Integer = -1
            Dim grdInput_Fieldname As String = grdInputDataRow(grdInputRow).Item("field").ToString.ToLower
            LocAge = GetLocAge(grdInput_Fieldname)
            ' In V2 mode the column list comes from the binding list's FileHelper. Otherwise
            ' lookupFldCount starts at 0, so any early exit leaves the list empty.
            If IsV2 Then
                lookupFldCount = v2BindingList.FileHelper.Columns.Count
            Else
                lookupFldCount = 0
                ' When no lookup grid is displayed, the row number is recomputed by a fresh Find
                ' on the input value, replacing the one passed in.
                If grdLookup.DataSource Is Nothing Then                                     'if undisplayed
                    drInput = grdInputDataRow(grdInputRow)                                  'get drinput
                    lu = CType(drInput.Item("lookup").ToString, Integer)                    'do lookup work
                    If lu >= 0 Then                                                         'does the lookup exist
                        ' Jumping to FieldCountSet with the count still 0 skips the copy loop, so
                        ' the result is an empty list.
                        If Main.gv.LuViewArr(lu) Is Nothing Then GoTo FieldCountSet             'datatable not created
                        Dim grdVal As String = grdInput.Item(grdInputRow, 1).ToString      'get search value at this field's grdinput value
                        drLookupDataRowNo = Main.gv.LuViewArr(lu).Find(grdVal)              'get match in lookup given knowing the lookup value for the one input field
                        drLookup = Main.gv.LuViewArr(lu).Item(drLookupDataRowNo).Row        'simply set return row = this row
                        lookupFldCount = Main.gv.LuViewArr(lu).Table.Columns.Count          'set loop counter to number of fields here
                    End If
                Else
                    ' When the lookup grid is shown, the row number is a position in that grid's
                    ' source, resolved through grdLookupDataRow.
                    drLookup = grdLookupDataRow(drLookupDataRowNo)                          'simply set return row = this row
                    lookupFldCount = drLookup.Table.Columns.Count                           'set loop counter to number of fields here
                End If
            End If
FieldCountSet:
            'loop through all fields copying values, setting flags, etc
            For ct As Integer = 0 To lookupFldCount - 1
                Dim grdcaption As String
                Dim lookupFldName As String
                Dim PpcInitValue As String
                If IsV2 Then
                    lookupFldName = v2BindingList.FileHelper.Columns(ct).FldName
                    grdcaption = v2BindingList.FileHelper.Columns(ct).Caption
                    PpcInitValue = v2BindingList.FileHelper.Columns(ct).PpcInit
                Else
                    lookupFldName = drLookup.Table.Columns(ct).ColumnName
                    grdcaption = drLookup.Table.Columns(ct).Caption
                    ' Without a PPCINIT extended property the value is "", which GetDoPpcCopy
                    ' turns into False, so the column is never written.
                    If drLookup.Table.Columns(ct).ExtendedProperties.ContainsKey("PPCINIT") Then
                        PpcInitValue = drLookup.Table.Columns(ct).ExtendedProperties("PPCINIT").ToString
                    Else
                        PpcInitValue = ""
                    End If
                End If

                Dim dh As New DataHolder
                Dim RowCol As Integer = AdjustedTargetRow(grdInput_Fieldname, lookupFldName, grdcaption, LocAge)
                dh.Ppc = GetDoPpcCopy(PpcInitValue)
                ' Two columns may claim the same input row; a Ppc column beats a non-Ppc one.
                ' Example: column A maps to row 3 without Ppc and column B then maps to row 3 with
                ' Ppc. A is released (RowCol -1, original caption restored) and B takes row 3. If
                ' B lacked Ppc, B would get -1 instead.
                For Each d As DataHolder In BuildNewValArrV2
                    If d.RowCol = RowCol Then
                        If d.Ppc OrElse Not dh.Ppc Then
                            RowCol = -1
                        Else
                            d.Ppc = False
                            d.RowCol = -1
                            d.Caption = d.OriginalCaption
                        End If
                        Exit For
                    End If
                Next

                Dim cval As String
                If IsV2 Then
                    ' In V2 mode the value comes from the record at the found position, column ct.
                    cval = CType(v2BindingList(drLookupDataRowNo), vRecord).ColValue(ct).ToString.TrimEnd
                Else
                    cval = drLookup(ct).ToString.TrimEnd
                End If
                dh.RowCol = RowCol
                If RowCol > -1 Then
                    Dim drInputFocus As DataRow = grdInputDataRow(RowCol)
                    Dim valtype As String = drInputFocus("type").ToString
                    Dim fName As String = drInputFocus("field").ToString
                    Dim fCaption As String = drInputFocus("caption").ToString

                    'do some work on content
                    If valtype = "D" Then
                        If cval Is Nothing Then
                            cval = ""
                        Else
                            Dim vmodified As String = cval.Replace(" ", "").Replace("/", "")
                            If vmodified.Length = 0 Then cval = ""
                        End If
                    End If
                    ' A mapped holder takes the target row's field name and caption, so prompts
                    ' show the input grid's wording.
                    dh.Value = cval.TrimEnd
                    dh.Fieldname = fName        'grd field
                    dh.Caption = fCaption.Trim
                Else
                    ' An unmapped holder keeps the lookup's own name and caption, so FillInFields
                    ' can still list it as info.
                    dh.Value = cval.TrimEnd
                    dh.Fieldname = lookupFldName
                    dh.Caption = grdcaption.Trim
                End If
                dh.OriginalCaption = grdcaption.Trim
                BuildNewValArrV2.Add(dh)
            Next
        End If
    End Function

    ''' <summary>
    ''' Writes only holders that have Ppc and a target row. A dialog lists those holders plus the
    ''' info-only ones when any will be written or any target lies above grdEditRow. Returns True
    ''' once the write phase is entered, even if later per-field prompts are cancelled. Returns
    ''' False for an empty list or a No in the dialog.
    ''' </summary>
    Public Function FillInFields(ByRef dh As List(Of DataHolder), ByVal ShowPrompt As Boolean) As Boolean
        'returns true of any fields were changed
        'function updates dataholder array if errors detected with fldtofld check 
        Dim FillinMsg As String
        Dim FldtoFldMsg As String
        Dim FillinFlag As Boolean = False    'returns true of any fields were changed
        Dim FldToFldFlag As Boolean = False
        Dim frob As Boolean = False

        Dim RowToFill As Integer
        Dim result As MsgBoxResult

        If dh Is Nothing OrElse dh.Count = 0 Then Return FillinFlag ' dh is nothing or empty, so leave

        FillinMsg = ""
        FldToFldFlag = False
        frob = False
        FldtoFldMsg = ""

        ' Ppc holders with a target go into the write list, and all others into the info-only
        ' list.
        For Each d As DataHolder In dh
            If d.Ppc And d.RowCol > -1 Then
                FldtoFldMsg = FldtoFldMsg & d.Caption & "=" & d.Value & vbCrLf
                FldToFldFlag = True
            Else
                FillinMsg = FillinMsg & d.Caption & "=" & d.Value & vbCrLf
            End If

            ' Example: with grdEditRow 5, a holder targeting row 2 sets frob. This happens even
            ' for non-Ppc holders, which are never written.
            If d.RowCol < grdEditRow AndAlso d.RowCol > -1 Then frob = True
            'flags to decide whether or not to show warning below, either or both msgboxes
        Next
        ' Defaults to Yes, so when nothing will be written and nothing lies above, the write phase
        ' runs without any dialog.
        result = MsgBoxResult.Yes

        ' Tell user if any field to field was blocked by not doing the fillins
        If FldToFldFlag = True Or frob = True Then
            Dim msg As String = ""
            ' Select Case True takes the first true case, so both lists together get the combined
            ' message.
            Select Case True
                Case (FldtoFldMsg.Length > 0) And (FillinMsg.Length > 0)
                    msg = FldtoFldMsg & vbCrLf & "For your info only:" & vbCrLf & FillinMsg
                Case FldtoFldMsg.Length > 0
                    msg = FldtoFldMsg
                Case FillinMsg.Length > 0
                    msg = "For your info only:" & vbCrLf & FillinMsg
                Case Else
                    msg = "Nothing to display"
            End Select

            ' Override below: jump to popup in second pass, even if ShowPrompt is false
            If Not ShowPrompt And Not frob Then   ' If not showing prompt (ie, cannot cancel and popups turned off) 
                result = MsgBoxResult.Yes           ' then force a yes
            Else
                ' DoEvents lets pending UI messages run before the modal dialog opens. Any result
                ' other than Yes counts as No.
                Dim msg2 As New frmMsgBoxWlist(Me, msg, Nothing)
                Application.DoEvents()
                If msg2.ShowDialog = DialogResult.Yes Then
                    result = MsgBoxResult.Yes
                Else
                    result = MsgBoxResult.No
                End If
            End If

        End If

        If result = MsgBoxResult.Yes Then
            FillinFlag = True
            ' the following executes if yes pressed, and sets result for second pass
            'cycle through and fill in all fields. only do field to fields if yes or override did not happen
            Dim plswarn As Boolean
            ' Each above-row target gets its own question. Yes writes the value. No skips that
            ' field and resets result to Yes so later fields still proceed. Cancel stops the loop,
            ' but values already written stay.
            For RowToFill = 0 To dh.Count - 1
                If dh(RowToFill).Ppc And dh(RowToFill).RowCol > -1 Then
                    plswarn = True
                    If dh(RowToFill).RowCol < grdEditRow Then result = Main.bsMsgBox(Me, 754, dh(RowToFill).Caption & " is above the current prompt. Really overwrite its data?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)
                    Select Case result
                        Case MsgBoxResult.Yes
                            ' Type "C" keeps leading spaces and trims only the end; other types
                            ' are trimmed on both sides.
                            If grdInputDataRow(dh(RowToFill).RowCol).Item("type").ToString = "C" Then
                                grdInputDataRow(dh(RowToFill).RowCol).Item("value") = dh(RowToFill).Value.TrimEnd
                            Else
                                grdInputDataRow(dh(RowToFill).RowCol).Item("value") = dh(RowToFill).Value.Trim
                            End If
                        Case MsgBoxResult.No
                            result = MsgBoxResult.Yes
                        Case MsgBoxResult.Cancel : Exit For
                    End Select
                End If
            Next
        End If
        Return FillinFlag

    End Function

    Public Function FillInRelatedFieldsFromLookup(ByVal grdInputRow As Integer, ByVal drLookupDataRowNo As Integer, ByVal ShowFillinPrompt As Boolean) As Boolean
        'fill fields with info copied from database row, based on lookup field names based as parm
        'return false if cannot find the lookup table or row in that table, or if user says "no" to the fillin prompt

        Dim IsV2 As Boolean = TypeOf grdLookup.DataSource Is vBindingList  'v2popups
        ' The passed ShowFillinPrompt is always replaced by the VerifyRelatedDataOnScan
        ' preference.
        Dim popuplist As LookupListItem = Nothing
        Dim FillinFlag As Boolean = False    'returns true of any fields were changed
        Dim drInput As DataRow
        Dim lookupName As String

        ShowFillinPrompt = Main.gv.Preferences.VerifyRelatedDataOnScan

        ' V2 popups are matched to the input field by name, ignoring case. A new binding list is
        ' built on each call, and IsV2 stays true only if that list has rows; otherwise
        ' BuildNewValArrV2 uses the lookup-column path. With no matching popup the result is
        ' False.
        If Main.gv.UseCustomPopups = GlobalVars.CustomPopupType.V2 Then
            drInput = grdInputDataRow(grdInputRow)
            lookupName = LCase(drInput.Item("field").ToString)
            For Each luitem As LookupListItem In Main.gv.bsLookupsFile
                If lookupName = luitem.PopupName.ToLower Then
                    popuplist = luitem
                    Exit For
                End If
            Next

            If popuplist IsNot Nothing Then
                v2BindingList = New vBindingList(popuplist)
                drLookupDataRowNo = -1
                IsV2 = v2BindingList.Count > 0
                Dim newDh As List(Of DataHolder) = BuildNewValArrV2(grdInputRow, drLookupDataRowNo, IsV2)
                FillinFlag = FillInFields(newDh, ShowFillinPrompt)
            End If
        Else
            ' Classic lookups: the search mirrors the non-V2 branch of GetLookupDataRow. If no row
            ' is found, the method returns False without any prompt.
            drInput = grdInputDataRow(grdInputRow)
            Dim lu As Integer = CType(drInput.Item("lookup").ToString, Integer)

            'look for specific row to use from the lookup rows
            If drLookupDataRowNo < 0 Then
                If lu < 0 Then 'there is no lookup file/datatable
                    drLookupDataRowNo = -1
                ElseIf Main.gv.LuViewArr(lu) Is Nothing Then 'datatable not created
                    drLookupDataRowNo = -1
                ElseIf Main.gv.LuViewArr(lu).Count = 0 Then 'no rows to search through
                    drLookupDataRowNo = -1
                Else
                    'this finds the first match on the target row with the row from input grid.
                    'row should be the row that has key filed, might be many rows with that same key if not a prime field, this finds the first
                    Dim grdVal As String = grdInput.Item(grdInputRow, 1).ToString
                    ' Find returns the first match on the sort key, so with duplicate keys the
                    ' earliest row in view order is used.
                    drLookupDataRowNo = Main.gv.LuViewArr(lu).Find(grdVal)
                End If
            End If
            'now a row should be identified one way or another
            If drLookupDataRowNo > -1 Then
                Dim newDh As List(Of DataHolder) = BuildNewValArrV2(grdInputRow, drLookupDataRowNo, IsV2)
                Return FillInFields(newDh, ShowFillinPrompt)
            End If
        End If
        Return FillinFlag
    End Function

    ''' <summary>
    ''' Returns the position, in the mode's sorted view, of the first row whose field appears in the
    ''' comma-separated FldList. This is a view position, not necessarily a grid row. In any mode
    ''' other than Tag or Take, and with no Tag or Take default, it returns -1.
    ''' </summary>
    Private Function FindTopRowGivenFields(ByVal TagOrTake As GlobalVars.TagOrTakeType, ByVal FldList As String) As Integer
        Dim mvw As DataView
        Dim f1 As String
        If FldList Is Nothing Then Return -1
        If FldList.Length = 0 Then Return -1

        Select Case TagOrTake
            Case GlobalVars.TagOrTakeType.Tag : mvw = dvTagView
            Case GlobalVars.TagOrTakeType.Take : mvw = dvTakeView
            Case Else
                Select Case DefaultTagTakeValue
                    Case GlobalVars.TagOrTakeType.Tag : mvw = dvTagView
                    Case GlobalVars.TagOrTakeType.Take : mvw = dvTakeView
                    Case Else : Return -1
                End Select
        End Select
        ' Wrapping both sides in commas stops partial matches. Example: FldList "Bldg,Floor"
        ' becomes ",bldg,floor,", which matches ",floor," but not ",l_floor,". Spaces are not
        ' trimmed, so "bldg, floor" would not match floor.
        FldList = "," & LCase(FldList) & ","
        For ct As Integer = 0 To mvw.Count - 1
            f1 = "," & LCase(mvw(ct).Item("field").ToString) & ","
            If FldList.IndexOf(f1) > -1 Then
                Return ct
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' FlagField is used as the row index and FldName as the column name. A DBNull cell gives ""
    ''' from ToString, so it returns 0.
    ''' </summary>
    Private Function FldIntValue_BsReaderFields(ByVal FlagField As Integer, ByVal FldName As String) As Integer
        'returns int value of field FlagField within bsreaderfields row FldName

        If Main.gv.bsReaderFields.Rows(FlagField).Item(FldName) Is Nothing Then Return 0
        If Main.gv.bsReaderFields.Rows(FlagField).Item(FldName).ToString.Length = 0 Then Return 0
        Return CType(Main.gv.bsReaderFields.Rows(FlagField).Item(FldName), Integer)

    End Function

    ''' <summary>
    ''' Only the first character of InsertedString decides, in either case. Nothing is treated as
    ''' "?", which falls through to asking the user through Ync.
    ''' </summary>
    Public Function GetYN(ByVal Prompt As String, ByVal InsertedString As String) As MsgBoxResult
        ' Get Yes No answer either from given string or by asking user a modal y/n.
        ' This uses YNC as just Yes or No. Indended to simulate a single byte of data as part of a multi char field.
        If InsertedString Is Nothing Then InsertedString = "?"
        If InsertedString.StartsWith("Y") Or InsertedString.StartsWith("y") Then
            GetYN = MsgBoxResult.Yes
        ElseIf InsertedString.StartsWith("N") Or InsertedString.StartsWith("n") Then
            GetYN = MsgBoxResult.No
        Else
            Select Case Ync(350, Prompt)
                Case MsgBoxResult.Yes
                    GetYN = MsgBoxResult.Yes
                Case MsgBoxResult.No
                    GetYN = MsgBoxResult.No
                Case MsgBoxResult.Cancel
                    GetYN = MsgBoxResult.Cancel
            End Select
        End If
        Return GetYN
    End Function

    ''' <summary>
    ''' Handles both DataView and DataTable sources; with a DataView the count reflects the view's
    ''' filter.
    ''' </summary>
    Public Function grdInputRowCount() As Integer
        'also used as general grid function for datasource versions
        If TypeOf grdInput.DataSource Is DataView Then
            Return CType(grdInput.DataSource, DataView).Count
        Else
            Return CType(grdInput.DataSource, DataTable).Rows.Count
        End If

    End Function

    ''' <summary>
    ''' The index is a grid position. With a DataView source it maps through the view's filter and
    ''' sort to the underlying row, so it can differ from the table's own row index.
    ''' </summary>
    Public Function grdInputDataRow(ByVal grdRow As Integer) As DataRow
        'also used as general grid function for datasource versions
        If TypeOf grdInput.DataSource Is DataView Then
            Return CType(grdInput.DataSource, DataView).Item(grdRow).Row
        Else
            Return CType(grdInput.DataSource, DataTable).Rows(grdRow)
        End If

    End Function

    ''' <summary>
    ''' Same mapping for the lookup grid, used by BuildNewValArrV2 when that grid is displayed.
    ''' </summary>
    Public Function grdLookupDataRow(ByVal grdRow As Integer) As DataRow
        'also used as general grid function for datasource versions
        If TypeOf grdLookup.DataSource Is DataView Then
            Return CType(grdLookup.DataSource, DataView).Item(grdRow).Row
        Else
            Return CType(grdLookup.DataSource, DataTable).Rows(grdRow)
        End If

    End Function

End Class
End Namespace
