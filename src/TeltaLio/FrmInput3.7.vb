Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Validates the screen's rows in dtInput in two passes over the table. The first pass only
    ''' gathers settings that other rows depend on: the tag/take mode, both location types and the
    ''' access flag. The second pass applies the rules table and the per-field tests, and sets
    ''' presence flags that the cross-field rules at the end read. Every problem appends its field
    ''' name to ErrorFields and a line to errmsg2. A non-empty errmsg2 shows one message box and
    ''' returns a row index of 0 or more; otherwise the result is -1.
    ''' </summary>
    Public Function ValidateData() As Integer
        ' =================================================================================
        '   PURPOSE: To verify that all mandatory fields having values and that all values
        '            are correct.
        '            RETURNS -1 if everything is OK
        '            RETURNS >= 0 : The row of the first offending item
        ' =================================================================================
        Dim intx As Integer, icolor As Integer, iprefix As Integer, iquestion As Integer ' Set by Tag/Take.
        ' Starts as Unknown, so the default mode is applied to a new record (RowBeingEdited = -1)
        ' before the rows are read. The tr_tagtak row then overrides it; if several rows carry
        ' that field, the last one wins.
        Dim qTagOrTake As GlobalVars.TagOrTakeType = GlobalVars.TagOrTakeType.Unknown
        ' These presence flags are set in the second pass only for rows whose value is non-blank,
        ' and only the cross-field rules after the loop read them.
        Dim haveqty As Boolean = False
        Dim haveasset As Boolean = False
        Dim haveca As Boolean = False
        Dim haveloc As Boolean = False
        Dim havevalidloc As Boolean = False
        Dim haveupc As Boolean = False
        Dim haveupdateqty As Boolean = False
        ' Stays -1 unless errmsg2 ends up non-empty, so -1 is the success result.
        Dim topcolindex As Integer = -1
        ' Each message is appended with a leading vbCrLf, so the text usually starts with a line
        ' break. The non-blank test at the end decides pass or fail.
        Dim errmsg2 As String = ""

        ' Current element values
        Dim Caption As String, Value As String, DataType As String, SizeField As String, FieldName As String
        ' Taken from the row's intag and intake columns; they say whether the field belongs to the
        ' tag record, the take record or both.
        Dim qIntag As Boolean, qIntake As Boolean
        ' Length of the value with trailing spaces removed. The length tests for types C and M use
        ' it; uppercasing does not change it.
        Dim TestMe As Integer
        ' A new instance is built for every row from that row's entry code in the current mode.
        ' Rules found in the rules table are then loaded into it before the per-field tests read
        ' it.
        Dim FldFllr As FldFiller2
        Dim MsgAns As MsgBoxResult

        ' Added 10/09/04 maxlen in DB
        Dim maxlen As Integer

        ' Find location types enteredand ensure related fields are blank: "PALLET", "PROJECT", "SITE", "VAULT"
        Dim LTypeSiteOrVault As String = Nothing, OTypeSiteOrVault As String = Nothing
        ' End add 10/09/04

        ' Added 2/10/05 test access on/of
        Dim RoomTagIsOK As Boolean = False
        ' haveroom means the screen has any location field at all, filled or not. havevalidloc, by
        ' contrast, needs one of those fields to hold a value.
        Dim haveroom As Boolean = False
        ' Starts from the first character of the tr_access column default. A tr_access row on the
        ' screen replaces it in the first pass.
        Dim TestAccess As String = "" ' Will be "N" or "Y" after checking data
        Dim TestAccessCaption As String = ""
        ' Begins with a comma and every appended name ends with one, giving a list such as
        ' ",tr_access,ca_no,". FindTopRowGivenFields receives this list.
        Dim ErrorFields As String = "," ' Field names of errors saved here

        ' Advanced validation
        Dim CurrentAdvancedErrorMsg As String, CurrentErrorMsg As String
        ' Holds the popup search result; a negative value is treated as not found.
        Dim DBloc As Integer
        Dim ValTestInfo As String = ""


        ' Added test if tag or take in table -- if not, assume tag
        If RowBeingEdited = -1 And qTagOrTake = GlobalVars.TagOrTakeType.Unknown Then qTagOrTake = DefaultTagTakeValue
        ' End Addd

        ' Test Access
        ' 10/26/04 Previously inside while loop. Moved here.
        ' 
        ' Get desired value for test access
        ' =================================
        If Main.gv.bsTransa.Columns.Contains("tr_access") Then
            ' CStr turns the column default into text and (0) takes its first character. This acts
            ' as the fallback when the screen has no tr_access row.
            TestAccess = CStr(Main.gv.bsTransa.Columns("tr_access").DefaultValue)(0)
            ' Used in the message when no tr_access row supplies its own caption.
            TestAccessCaption = Main.gv.bsTransa.Columns("tr_access").Caption
        End If

        ' Added 11/04/03
        ' DECIDE IF INPUT OF ROOM TAG IS REQUIRED OR SHOULD BE BLANK
        '   Limit things to where there is a room tag
        ' ==========================================================
        For intx = 0 To dtInput.Rows.Count - 1

            ' Read current element values
            ' ===========================
            Caption = dtInput.Rows(intx)("caption").ToString
            ' ToString turns a DBNull cell into an empty string, so later tests see "" rather than
            ' Nothing.
            Value = dtInput.Rows(intx)("value").ToString
            DataType = dtInput.Rows(intx)("type").ToString
            SizeField = dtInput.Rows(intx)("size").ToString
            FieldName = dtInput.Rows(intx)("field").ToString
            qIntag = CBool(dtInput.Rows(intx)("intag"))
            qIntake = CBool(dtInput.Rows(intx)("intake"))
            ' transient elements for T/T and NOT to query tag/take
            iprefix = dtInput.Rows(intx)("tagentry")
            iquestion = dtInput.Rows(intx)("takeentry")

            TestMe = Len(RTrim(Value))
            ' Uppercasing lets "tag", "take", "site" and the access letters match the uppercase
            ' constants below.
            Value = UCase(Value) ' Chek under prior rule, why did I do this???

            ' Added 9/15/03
            If FieldName = "tr_tagtak" Then
                ' Only the exact texts TAG and TAKE set a mode, so a blank or misspelt value gives
                ' Unknown. For an edited existing row (RowBeingEdited of 0 or more) that leads to
                ' the tag/take error. A new record falls back to the default instead.
                Select Case Value
                    Case "TAG"
                        qTagOrTake = GlobalVars.TagOrTakeType.Tag
                    Case "TAKE"
                        qTagOrTake = GlobalVars.TagOrTakeType.Take
                    Case Else
                        qTagOrTake = GlobalVars.TagOrTakeType.Unknown
                        If RowBeingEdited < 0 Then qTagOrTake = DefaultTagTakeValue
                End Select
            End If

            ' DECIDE IF INPUT OF ROOM TAG IS REQUIRED OR SHOULD BE BLANK
            '   Limit things to where there is a room tag
            ' ==========================================================
            If FieldName = "l_xltyp" Then LTypeSiteOrVault = Value
            ' Both location types are captured during the first pass. They are therefore known
            ' before any location row is checked in the second pass, whatever order the rows have
            ' on the screen.
            If FieldName = "o_xltyp" Then OTypeSiteOrVault = Value

            ' If access on, must be Y or N
            If FieldName = "tr_access" Then
                ' A blank tr_access value counts as "Y", meaning access testing is on.
                If Value Is Nothing Then
                    TestAccess = "Y"
                ElseIf LTrim(Value).Length = 0 Then
                    TestAccess = "Y"
                Else
                    ' Takes the first character after leading spaces from the uppercased value.
                    ' For example, " no" gives "N" and passes, while "X" fails at the check below.
                    TestAccess = LTrim(Value)(0)
                End If
                ' The screen row's caption replaces the column caption, so the error names the
                ' field as the user sees it.
                TestAccessCaption = Caption
            End If
        Next
        ' These two checks come before anything else. When either fails, the second pass and the
        ' cross-field rules are skipped, so errmsg2 holds only that one message.
        If (TestAccess <> "Y") And (TestAccess <> "N") Then
            ErrorFields = ErrorFields & "tr_access,"
            errmsg2 = TestAccessCaption & " must be 'Y' or 'N'"
            ' No other errors
        ElseIf (qTagOrTake = GlobalVars.TagOrTakeType.Unknown) Then
            ErrorFields = ErrorFields & "tr_tagtak,"
            errmsg2 = "Please set whether this asset is TAG or TAKE."
            ' No other errors
        Else
            ' Declared outside the loop and never reset. Once the tr_access row is reached with
            ' TestAccess "N", that row and every later row skip the per-field tests below; earlier
            ' rows are still tested.
            Dim TestedTagTake As Boolean = False
            ' Rules-table key for the current row: TAG when intag is set, TAKE when intake is set,
            ' and TAKE when both are set. When neither is set it keeps the previous row's value,
            ' starting from TAG.
            Dim TagOrTake As String = "TAG"

            ' Second pass: per-row rules, value tests, presence flags, location-type limits, list
            ' lookups and length limits.
            For intx = 0 To dtInput.Rows.Count - 1

                ' The row is read again because the first pass's locals were overwritten on every
                ' iteration. The stored value here is in its original case.
                Caption = dtInput.Rows(intx)("caption").ToString
                Value = dtInput.Rows(intx)("value").ToString
                DataType = dtInput.Rows(intx)("type").ToString
                SizeField = dtInput.Rows(intx)("size").ToString
                FieldName = dtInput.Rows(intx)("field").ToString
                qIntag = CBool(dtInput.Rows(intx)("intag"))
                qIntake = CBool(dtInput.Rows(intx)("intake"))

                If qIntag Then TagOrTake = "TAG"
                If qIntake Then TagOrTake = "TAKE"
                ' Picks the tag or take entry code for the row. The mode can only be Tag or Take
                ' at this point, because Unknown stops at the checks above.
                If qTagOrTake = GlobalVars.TagOrTakeType.Tag Then
                    icolor = dtInput.Rows(intx)("tagentry")
                Else
                    icolor = dtInput.Rows(intx)("takeentry")
                End If

                ' Added 10/09/04
                TestMe = Len(RTrim(Value))
                ' Uppercased for all comparisons below; the row keeps its original text unless a
                ' rule rewrites it.
                Value = UCase(Value)
                ' End add

                FldFllr = New FldFiller2(icolor, Main.gv.PcBsVersion)

                ' Special handling if trans type "test access" type not allowed:
                ' For now, enforcing blank value -- later recast to merely be ignored.
                ' 
                ' If Access turned off, don't treat as error data except when they
                ' actually attempt to put data in tr_access
                If FieldName = "tr_access" AndAlso TestAccess = "N" Then
                    ' Marks the start of the rows that skip the per-field tests, as described
                    ' where TestedTagTake is declared.
                    TestedTagTake = True
                End If

                ' Now a general routine to catch trans type specific help and rules in HRULES
                If Main.gv.bsHrulesTable IsNot Nothing Then
                    Dim OldCaseSens As Boolean = Main.gv.bsHrulesView.Table.CaseSensitive
                    Dim vvCaseSens As Boolean = dtInput.CaseSensitive
                    ' With CaseSensitive set to False, FindRows on the rules view and the row
                    ' filter built below match text regardless of case.
                    Main.gv.bsHrulesView.Table.CaseSensitive = False
                    dtInput.CaseSensitive = False

                    ' FindRows with a two-value key needs the rules view to be sorted on two
                    ' columns, the tag/take type then the field name. Each rule found for this row
                    ' is applied in turn.
                    For Each rr In Main.gv.bsHrulesView.FindRows({TagOrTake, FieldName})
                        ' Only rules whose ENABLED column is exactly "Y" after trimming are
                        ' applied; "y" or blank disables the rule.
                        If (rr.Item("ENABLED").ToString.Trim = "Y") Then

                            ' The FILTER columns describe a condition on another field of the
                            ' screen. The VAL and BLANK columns describe the test this field must
                            ' then pass.
                            Dim FilterFld As String = rr.Item("FILTERFLD").ToString.Trim
                            Dim FilterVal As String = rr.Item("FILTERVAL").ToString.Trim
                            Dim FilterType As String = rr.Item("FILTERTYPE").ToString.Trim
                            Dim FilterOp As String = rr.Item("FILTEROP").ToString.Trim
                            Dim BlankTest As String = rr.Item("BLANKTEST").ToString.Trim
                            Dim ValTest As String = rr.Item("VALTEST").ToString.Trim
                            Dim ValTestOp As String = rr.Item("VALTESTOP").ToString.Trim
                            Dim ValTestVal As String = rr.Item("VALTESTVAL").ToString.Trim

                            ' Builds a view of the screen rows that are in the current mode's
                            ' record and whose field is FilterFld.
                            Dim FiltersByFldView As DataView
                            Select Case qTagOrTake
                                Case GlobalVars.TagOrTakeType.Tag
                                    FiltersByFldView = New DataView(dtInput, "intag=TRUE AND FIELD='" & FilterFld & "'", "FIELD", DataViewRowState.CurrentRows)
                                Case GlobalVars.TagOrTakeType.Take
                                    FiltersByFldView = New DataView(dtInput, "intake=TRUE AND FIELD='" & FilterFld & "'", "FIELD", DataViewRowState.CurrentRows)
                                Case Else
                                    FiltersByFldView = Nothing
                            End Select
                            ' The rule applies only when exactly one such row exists. With no
                            ' match or duplicates, neither its condition nor its tests nor its
                            ' default is used.
                            If (FiltersByFldView IsNot Nothing) AndAlso (FiltersByFldView.Count = 1) Then

                                ' Test the filtering value
                                Dim FilterValue As String = FiltersByFldView.Item(0).Item("value").ToString.Trim
                                Dim ChangeIsAllowed As Boolean = False
                                ' An empty result means the condition holds and the rule takes
                                ' effect; any message means the rule does not apply to this
                                ' record.
                                CurrentAdvancedErrorMsg = AdvancedValidation(FilterValue, FilterType, FilterVal, FilterOp)

                                If String.IsNullOrEmpty(CurrentAdvancedErrorMsg) Then

                                    ' Loaded before the per-field tests below read FldFllr for
                                    ' this row. When several rules match, each one is loaded in
                                    ' turn into the same instance.
                                    FldFllr.LoadAdvancedValidation(ValTest, BlankTest, ValTestOp, ValTestVal)
                                    Dim DefaultSrc As String = rr.Item("DEFAULTSRC").ToString.Trim
                                    Dim DefaultVal As String = rr.Item("DEFAULTVAL").ToString.Trim

                                    ' "PRIOR" does nothing here. "DEFAULT" may overwrite the
                                    ' value. Any other source leaves the value alone.
                                    Select Case DefaultSrc
                                        Case "PRIOR"
                                        Case "DEFAULT"
                                            ' Global Script for NOW in DefaultVal
                                            Dim TestTodayStr As String = ""
                                            ' For a date field whose default starts with NOW or
                                            ' TODAY, the target is NowX's result as a short date
                                            ' string. For anything else, the default text is
                                            ' trimmed and uppercased so it can be compared with
                                            ' the uppercased Value.
                                            If (DataType = "D") And (DefaultVal.StartsWith("NOW") Or DefaultVal.StartsWith("TODAY")) Then
                                                ' Always want to be today's date
                                                TestTodayStr = NowX(Value, DateTime.MinValue).ToShortDateString
                                            Else
                                                TestTodayStr = DefaultVal.Trim.ToUpper
                                            End If

                                            ' Nothing happens when the value already equals the
                                            ' target text.
                                            If TestTodayStr <> Value Then
                                                ' A blank value is filled without asking, because
                                                ' MsgAns stays Yes. A non-blank value needs the
                                                ' user's Yes, No or Cancel.
                                                MsgAns = MsgBoxResult.Yes
                                                If Not String.IsNullOrEmpty(Value) Then MsgAns = Main.bsMsgBox(Me, 563, "Advanced validation wants to force " & Caption & " from [" & Value & "] to [" & TestTodayStr & "]. Is this Ok?", MsgBoxStyle.YesNoCancel)
                                                ' Cancel replaces any earlier messages with the
                                                ' cancel text and leaves only the rules loop. The
                                                ' row loop goes on, later rows may append more
                                                ' lines, and the non-empty errmsg2 makes the save
                                                ' fail.
                                                If MsgAns = MsgBoxResult.Cancel Then
                                                    errmsg2 = "'Save' canceled by user."
                                                    Exit For
                                                End If
                                                ' Yes updates both the local copy and the table row,
                                                ' so the tests below and the saved record see the
                                                ' new value. No keeps the original.
                                                If MsgAns = MsgBoxResult.Yes Then
                                                    Value = TestTodayStr
                                                    dtInput.Rows(intx)("value") = TestTodayStr
                                                End If
                                            End If
                                    End Select
                                End If
                            End If
                        End If
                    Next
                    Main.gv.bsHrulesView.Table.CaseSensitive = OldCaseSens
                    dtInput.CaseSensitive = vvCaseSens

                End If

                ValTestInfo = ValTestInfo & intx & ">" & FieldName & FldFllr.HowToValueTest & ":" & Main.gv.GetEnumDescription(FldFllr.HowToValueTest) & " " & FldFllr.HowToBlankTest & ":" & Main.gv.GetEnumDescription(FldFllr.HowToBlankTest) & vbCrLf

                ' Skip testing items that aren't in asset/take but exist in screen.
                If TestedTagTake Then
                    'NoOp -- Item tested and to be skipped.

                Else
                    ' The order matters. A row outside the current mode's record is skipped first,
                    ' then a blank value is accepted or rejected by the blank flags. Only after
                    ' that are the value tests run, and they also see blank values when neither
                    ' blank flag is set.
                    If (qTagOrTake = GlobalVars.TagOrTakeType.Tag And (Not qIntag)) Then
                        'NoOp -- empty data

                    ElseIf (qTagOrTake = GlobalVars.TagOrTakeType.Take And (Not qIntake)) Then
                        'NoOp -- empty data

                    ElseIf String.IsNullOrEmpty(Value) And FldFllr.BlankAlwaysOk Then
                        'NoOp -- empty data

                    ElseIf String.IsNullOrEmpty(Value) And FldFllr.BlankNotOk Then
                        ' The field name is added to the error list so the first offending row can
                        ' be found at the end.
                        ErrorFields = ErrorFields & FieldName & ","
                        errmsg2 = errmsg2 & vbCrLf & Caption & " cannot be empty."

                    Else
                        ' The value test comes from FldFllr, so a rule loaded above can change it
                        ' for this row.
                        Select Case FldFllr.HowToValueTest
                            ' Any value at all is an error for this test, even a single character.
                            Case ValTestEnum.MustBeBlank
                                If Not String.IsNullOrEmpty(Value) Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " must be blank."
                                End If
                            Case ValTestEnum.MustPassValueTest
                                ' The returned message is appended directly after the caption, so
                                ' it must carry its own leading text. Here the column type is
                                ' passed where the rule condition passed FilterType.
                                CurrentErrorMsg = AdvancedValidation(Value, _
                                                                    DataType, FldFllr.ValTestVal, FldFllr.ValTestOp)
                                If Not String.IsNullOrEmpty(CurrentErrorMsg) Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & CurrentErrorMsg
                                End If

                            Case ValTestEnum.AnythingOk
                                ' Put empty case here just so it's clear
                            Case ValTestEnum.EntirelyFull
                                Select Case DataType
                                    Case "C"
                                        If TestMe < CInt(SizeField) Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " must be " & CStr(SizeField) & " long."
                                        End If
                                    Case "M"
                                        If TestMe = 0 Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " must be 1 or more long."
                                        End If
                                    Case "D"
                                        If Not ValidDate(Value) Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " [" & Value & "] is invalid."
                                        End If
                                    Case "N", "I"
                                        ' Val reads the leading number, so "12abc" gives 12 and
                                        ' passes. "abc" gives 0 and fails, and so does "0"; "-3"
                                        ' passes.
                                        If Val(Value) = 0 Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " must be larger than 0."
                                        End If
                                End Select

                            Case ValTestEnum.MustBeInPopup
                                ' If list, that's cool.
                                ' NEED TO LOOKUP LIST AND SEE IF IT'S IN IT.
                                Dim OurPopupList As LookupListItem = Nothing
                                ' The first lookup whose PopupName, lowercased, equals FieldName
                                ' is used.
                                For Each ListItm In Main.gv.bsLookupsFile
                                    If FieldName = ListItm.PopupName.ToLower Then
                                        OurPopupList = ListItm
                                        Exit For
                                    End If
                                Next
                                If OurPopupList Is Nothing Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " has no popup list."
                                Else
                                    ' GOT THE POPUP LIST.  IS OUR VALUE IN THE LIST?
                                    v2BindingList = New vBindingList(OurPopupList)
                                    ' An empty list is reported separately, so every value is
                                    ' rejected until the popup has data.
                                    If v2BindingList.Count <= 0 Then
                                        ErrorFields = ErrorFields & FieldName & ","
                                        errmsg2 = errmsg2 & vbCrLf & Caption & " has no popup data."
                                    Else
                                        ' Searches the list for the uppercased value; a negative
                                        ' result is treated as not in the popup.
                                        DBloc = v2BindingList.BinarySearch(0, Value, False)
                                        If DBloc < 0 Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " [" & Value & "] not in popup."
                                        End If
                                    End If
                                End If


                            Case ValTestEnum.OneOrMore
                                Select Case DataType
                                    Case "C", "M"
                                        If TestMe = 0 Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " must be 1 or more long."
                                        End If
                                    Case "D"
                                        If Not ValidDate(Value) Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " [" & Value & "] is invalid."
                                        End If

                                    Case "N", "I"
                                        If String.IsNullOrEmpty(Value) Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " must be 1 or more digits."
                                        ElseIf Not IsNumeric(Value) Then
                                            ErrorFields = ErrorFields & FieldName & ","
                                            errmsg2 = errmsg2 & vbCrLf & Caption & " must be a number."
                                        End If

                                End Select
                        End Select
                    End If
                End If


                ' Any location at all
                If FieldName = "l_prjreg" Then
                    ' haveroom is set when the screen has any of these location fields, even for
                    ' rows skipped by the tests above and even when blank.
                    haveroom = True
                End If
                If FieldName = "l_bldg" Then
                    haveroom = True
                End If
                If FieldName = "l_floor" Then
                    haveroom = True
                End If
                If FieldName = "l_rm_area" Then
                    haveroom = True
                End If
                If FieldName = "l_xlo05" Then
                    haveroom = True
                End If
                If FieldName = "l_xlo06" Then
                    haveroom = True
                End If
                If FieldName = "l_xlo07" Then
                    haveroom = True
                End If
                If FieldName = "l_xlo08" Then
                    haveroom = True
                End If
                If FieldName = "l_xlo09" Then
                    haveroom = True
                End If
                If FieldName = "l_rm_tag" Then
                    haveroom = True
                End If


                ' Len counts spaces, so a value of only spaces counts as entered here. The flags
                ' and rules below are not limited to the current mode's record or to rows that ran
                ' the tests above.
                If Len(Value) > 0 Then

                    ' Valid room location exists; indicate that by setting haveloc = true
                    ' If one of the location fields has an entry.
                    ' But how do we know if we're just testing which are there
                    ' and which are not if there are more than one location fields on the scrn?
                    If FieldName = "l_prjreg" Then
                        ' One filled location field is enough to meet the location requirement
                        ' checked after the loop.
                        havevalidloc = True
                    End If
                    If FieldName = "l_bldg" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_floor" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_rm_area" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_xlo05" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_xlo06" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_xlo07" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_xlo08" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_xlo09" Then
                        havevalidloc = True
                    End If
                    If FieldName = "l_rm_tag" Then
                        havevalidloc = True
                    End If

                    ' Have an asset tagged
                    If FieldName = "asset_no" Then
                        ' Read by the tag and take rules after the loop.
                        haveasset = True
                    End If

                    ' How many tagged/takin
                    If FieldName = "tr_qty" Then
                        ' A filled quantity meets the tag rule on its own and the take rule
                        ' together with a catalog or UPC.
                        haveqty = True
                    End If

                    ' Have a UPC code
                    If FieldName = "upc_code" Then
                        ' A UPC can stand in for a catalog number in both the tag and the take
                        ' rules.
                        haveupc = True
                    End If

                    ' Must we have a catalog entry?
                    If FieldName = "ca_no" Then
                        ' Catalog format: the first code-width characters must be A to Z and the
                        ' next number-width characters must be 0 to 9. Characters after those are
                        ' not checked. With widths 2 and 4, "ab1234" passes after uppercasing,
                        ' "AB123" fails for being short, "A51234" fails, and the message shows
                        ' XX9999.
                        haveca = True
                        ' Is it the right format?
                        Dim CodeWrong As Boolean = False
                        Dim IncorrectMsg As String = ""
                        Dim blworkcode As Integer
                        Dim blworknumb As Integer
                        blworkcode = Main.gv.CatCodeWidth
                        blworknumb = Main.gv.CatNumWidth

                        ' Each width is raised to its minimum, 2 letters and 4 digits, whatever
                        ' the settings hold.
                        If blworkcode < 2 Then blworkcode = 2
                        If blworknumb < 4 Then blworknumb = 4

                        For icode As Integer = 0 To blworkcode - 1
                            ' OrElse stops the index from running past a short value. The loop
                            ' always completes so that the pattern text has its full length even
                            ' after an error.
                            If icode >= Len(Value) OrElse ((Value(icode) < "A") Or (Value(icode) > "Z")) Then CodeWrong = True
                            IncorrectMsg = IncorrectMsg & "X"

                        Next
                        For inumb As Integer = blworkcode To blworkcode + blworknumb - 1
                            If inumb >= Len(Value) OrElse ((Value(inumb) < "0") Or (Value(inumb) > "9")) Then CodeWrong = True
                            IncorrectMsg = IncorrectMsg & "9"
                        Next
                        If CodeWrong Then
                            ErrorFields = ErrorFields & FieldName & ","
                            errmsg2 = errmsg2 & vbCrLf & "Catalogs must be in " & IncorrectMsg & " format"
                        End If
                    End If

                    ' * * *   L O C A T I O N   R U L E S    * * *
                    ' SITE VS VAULT VS PALLET vs PROJECT FIELD REQUIREMENTS
                    ' * * * * * * * * * * * * * * * * * * * * * * * * * * * 
                    If (Not String.IsNullOrEmpty(LTypeSiteOrVault)) Then
                        Select Case LTypeSiteOrVault
                            Case "SITE"
                                ' These fields MUST BE EMPTY:
                                If FieldName = "l_xlo05" Or FieldName = "l_xlo06" Or FieldName = "l_xlo07" Or _
                                FieldName = "l_xlo08" Or FieldName = "l_xlo09" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be empty for location type " & LTypeSiteOrVault
                                End If
                            Case "VAULT"
                                ' These fields MUST BE EMPTY:
                                If FieldName = "l_prjreg" Or FieldName = "l_floor" Or _
                            FieldName = "l_rm_area" Or FieldName = "l_xlo08" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be empty for location type " & LTypeSiteOrVault
                                End If
                            Case "PALLET"
                                ' These fields MUST BE EMPTY:
                                If FieldName = "l_prjreg" Or FieldName = "l_floor" Or _
                            FieldName = "l_rm_area" Or FieldName = "l_xlo05" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be empty for location type " & LTypeSiteOrVault
                                End If
                            Case Else
                                ' These fields MUST BE EMPTY:
                                If FieldName = "l_xlo05" Or FieldName = "l_xlo06" Or FieldName = "l_xlo07" Or _
                                FieldName = "l_xlo08" Or FieldName = "l_xlo09" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be blank"
                                End If
                        End Select
                    End If
                    ' Same limits for the o_ fields, driven by the o_xltyp value captured in the
                    ' first pass.
                    If (Not String.IsNullOrEmpty(OTypeSiteOrVault)) Then
                        Select Case OTypeSiteOrVault
                            Case "SITE"
                                ' These fields MUST BE EMPTY:
                                If FieldName = "o_xlo05" Or FieldName = "o_xlo06" Or FieldName = "o_xlo07" Or _
                                FieldName = "o_xlo08" Or FieldName = "o_xlo09" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be empty for location type " & OTypeSiteOrVault
                                End If
                            Case "VAULT"
                                ' These fields MUST BE EMPTY:
                                If FieldName = "o_prjreg" Or FieldName = "o_floor" Or _
                            FieldName = "o_rm_area" Or FieldName = "o_xlo08" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be empty for location type " & OTypeSiteOrVault
                                End If
                            Case "PALLET"
                                ' These fields MUST BE EMPTY:
                                If FieldName = "o_prjreg" Or FieldName = "o_floor" Or _
                            FieldName = "o_rm_area" Or FieldName = "o_xlo05" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be empty for location type " & OTypeSiteOrVault
                                End If
                            Case Else
                                ' These fields MUST BE EMPTY:
                                If FieldName = "o_xlo05" Or FieldName = "o_xlo06" Or FieldName = "o_xlo07" Or _
                                FieldName = "o_xlo08" Or FieldName = "o_xlo09" Then
                                    ErrorFields = ErrorFields & FieldName & ","
                                    errmsg2 = errmsg2 & vbCrLf & Caption & " MUST be blank"
                                End If
                        End Select
                    End If

                    Select Case FieldName
                        Case "status"
                            ' Checked only when a status view exists and has rows, so an empty or
                            ' missing view accepts any value. Find returns -1 when the value
                            ' matches no key of the view's sort.
                            If Main.gv.bsStatView IsNot Nothing Then
                                ' If there is a status view, then I can look up if
                                ' the text entered is (1) valid and (2) an alias word
                                If Main.gv.bsStatView.Count > 0 Then
                                    If Main.gv.bsStatView.Find(Value) < 0 Then
                                        ErrorFields = ErrorFields & FieldName & ","
                                        errmsg2 = errmsg2 & vbCrLf & Caption & " '" & Value & "' not in list."
                                    End If
                                End If
                            End If

                        Case "cond"
                            ' Same lookup as status, against the condition view.
                            If Main.gv.bsCondView IsNot Nothing Then
                                ' If there is a condition view, then I can look up if
                                ' the text entered is (1) valid and (2) an alias word
                                If Main.gv.bsCondView.Count > 0 Then
                                    If Main.gv.bsCondView.Find(Value) < 0 Then
                                        ErrorFields = ErrorFields & FieldName & ","
                                        errmsg2 = errmsg2 & vbCrLf & Caption & " '" & Value & "' not in list."
                                    End If
                                End If
                            End If

                        Case "ca_no"
                            ' frmInput3 is PC only

                        Case "rm_tag"
                        Case "ow_name"
                    End Select
                End If

                ' If the field width is too long, flag error
                maxlen = Main.gv.bsTransa.Columns(FieldName).MaxLength()
                ' MaxLength is -1 for a column with no limit, so only positive limits are tested.
                ' The test uses the full value, trailing spaces included, and runs for every row.
                If (maxlen > 0) AndAlso (Len(Value) > maxlen) Then
                    ErrorFields = ErrorFields & FieldName & ","
                    errmsg2 = errmsg2 & vbCrLf & Caption & " '" & Value & "' exceeds " & maxlen & " characters."
                End If

            Next ' For intx
            ' Runs after the row loop and before the cross-field rules, with the error list and
            ' messages gathered so far.
            ValidateSignatures(ErrorFields, errmsg2)

            ' The cross-field rules run only when TestAccess is "Y"; with "N" only the row-level
            ' results stand.
            If TestAccess = "Y" Then
                ' * * * *    R O U N D  2    * * * *
                ' This is requirements aside from the table (against data-design...sigh)
                '
                Select Case qTagOrTake

                    Case GlobalVars.TagOrTakeType.Tag
                        ' If a tag, there must be a catalog, else there must be an asset_no entered
                        ' =========================================================================
                        ' Must have either asset OR at least one of other required
                        ' Use the 'circle' with ERROR!
                        If Not (haveca Or haveupc) Then
                            ' The checks are ordered, so at most one tag message appears. With
                            ' ca_no filled but asset_no and tr_qty blank, the result is "Tags
                            ' require an Asset # or Qty."
                            ErrorFields = ErrorFields & "ca_no,upc_code,"
                            errmsg2 = errmsg2 & vbCrLf & "Tags require a Catalog or UPC."
                        ElseIf Not (haveasset Or haveqty) Then
                            ErrorFields = ErrorFields & "asset_no,tr_qty,"
                            errmsg2 = errmsg2 & vbCrLf & "Tags require an Asset # or Qty."
                        End If
                    Case GlobalVars.TagOrTakeType.Take
                        ' If take, need - a QTY and asset_no when registering one asset
                        '                 Qty and catalog when taking several separate items
                        ' So need asset by itself, or else both catalog, tag and an update qty used one way or another,,
                        If haveasset = True Then
                            ' Nothing to do
                        ElseIf (haveca Or haveupc) And haveqty = True Then
                            ' Nothing to do
                        Else
                            ' An asset number alone passes. Otherwise a quantity plus a catalog or
                            ' UPC is needed, so a catalog without a quantity fails and all four
                            ' fields are marked.
                            ErrorFields = ErrorFields & "asset_no,ca_no,tr_qty,upc_code,"
                            errmsg2 = errmsg2 & vbCrLf & "Takes require either (1) an Asset # or " & _
                           "(2) Qty with Catalog or UPC."
                        End If
                End Select

                ' Added 10/24/03 -- until SQL where req'd and show error msg
                ' Must have location
                If (haveroom And (Not havevalidloc)) Then
                    ' Applies only when the screen has a location field and none is filled. A
                    ' screen without location fields has no location requirement.
                    ErrorFields = ErrorFields & "l_prjreg,l_bldg,l_floor,l_rm_area,l_xlo05,l_xlo06,l_xlo07,l_xlo08,l_xlo09,l_rm_tag,"
                    errmsg2 = errmsg2 & vbCrLf & "Location or Room Tag must be entered."
                End If
            End If

        End If

        ' Indicates whether there are errors or not
        If Len(errmsg2) > 0 Then

            ' FindTopRowGivenFields gets the mode and the error list. A negative result is raised
            ' to 0 so that any error still returns a non-negative row, keeping -1 for success.
            topcolindex = FindTopRowGivenFields(qTagOrTake, ErrorFields)
            If topcolindex < 0 Then topcolindex = 0
            ' All messages are shown together in one box before returning.
            Main.bsMsgBox(Me, 722, errmsg2, MsgBoxStyle.Exclamation)
        End If

        ' Returns -1 when errmsg2 is empty, otherwise the row to focus.
        Return topcolindex
    End Function

End Class
End Namespace
