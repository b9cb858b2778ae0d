Option Strict On
Option Explicit On

Imports System.Globalization

Namespace TeltaLio
Partial Module Main

#Region " Signatures "
    ''' <summary>
    ''' Caption tag of a field that asks for a signature (sigflag other than "N") and holds none yet.
    ''' </summary>
    Private Const SigCaptionNeeded As String = " [Sign]"
    ''' <summary>
    ''' Caption tag of a field that asks for a signature and already holds one.
    ''' </summary>
    Private Const SigCaptionSigned As String = " [Signed]"

    ''' <summary>
    ''' Returns gridcaption with the signature tag that fits the field: none when sigflag is empty or
    ''' "N", " [Signed]" when signatures holds at least one stroke, " [Sign]" otherwise. A tag
    ''' already on the caption is taken off first, so the call can be repeated after every capture:
    ''' "Received By [Sign]" with a signature becomes "Received By [Signed]".
    ''' </summary>
    ''' <param name="sigflag">The field's signature rule: N, O (optional), A (always a new one) or
    ''' F (first launch, or values changed).</param>
    ''' <param name="gridcaption">The caption as the grid shows it, with or without a tag.</param>
    ''' <param name="signatures">The field's strokes as SignatureClass.Signature writes them
    ''' (box first, then strokes), or empty.</param>
    Public Function SetSignatureCaption(ByVal sigflag As String, ByVal gridcaption As String, ByVal signatures As String) As String
        Dim Caption As String = RemoveSignatureCaptionTag(gridcaption)
        Dim Flag As String = UCase(Trim(sigflag))
        If Flag.Length = 0 OrElse Flag = "N" Then Return Caption
        If HasSignatureStrokes(signatures) Then
            Return Caption & SigCaptionSigned
        End If
        Return Caption & SigCaptionNeeded
    End Function

    ''' <summary>
    ''' Takes any signature tag that SetSignatureCaption put at the end of a caption off again.
    ''' Nothing gives an empty string.
    ''' </summary>
    Private Function RemoveSignatureCaptionTag(ByVal gridcaption As String) As String
        Dim Caption As String = CStr(IIf(gridcaption Is Nothing, "", gridcaption))
        Dim Found As Boolean = True
        While Found
            Found = False
            For Each Tag As String In New String() {SigCaptionSigned, SigCaptionNeeded}
                If Caption.EndsWith(Tag) Then
                    Caption = Caption.Substring(0, Caption.Length - Tag.Length)
                    Found = True
                End If
            Next
        End While
        Return Caption
    End Function

    ''' <summary>
    ''' True when a signature string holds at least one stroke. The first "/"-ended part of the
    ''' string is always the signature box, so "0000:0000,0240:0160/" (a box and no stroke) is
    ''' False, while "0000:0000,0240:0160/0005:0007,0009:0012/" is True.
    ''' </summary>
    Private Function HasSignatureStrokes(ByVal Strokes As String) As Boolean
        If String.IsNullOrEmpty(Strokes) Then Return False
        Dim Parts() As String = Split(Strokes.Trim, "/")
        Dim Count As Integer = 0
        For Each Part As String In Parts
            ' Only parts with two or more points count, as SignatureClass loads them.
            If Part.IndexOf(",") > 0 Then Count += 1
        Next
        Return Count > 1
    End Function

    ''' <summary>
    ''' Captures a signature for one row of an input grid with frmSignature and keeps it in that
    ''' row's "signature" column (strokes only, as SignatureClass writes them, or "" for none); the
    ''' save of the record later wraps every row's signature into the "signatures" column of
    ''' bstransa. The pad shows the row's caption and value. ValueChanged tells on entry whether the
    ''' row's value was just changed: then the old signature, taken for the old value, is dropped
    ''' and the pad starts empty; otherwise the pad starts with the signature the row holds, so Ok
    ''' keeps it and Clear lets the user sign again. On return ValueChanged is True only when the
    ''' stored signature is different from before. The row's caption gets its signature tag from
    ''' SetSignatureCaption. A row whose sigflag is "N", a row that can't be found, or a call while
    ''' a pad is already up does nothing and returns False.
    ''' </summary>
    ''' <param name="CallingForm">The form to return to; the owner of the pad.</param>
    ''' <param name="CallingGrid">The input grid (frmInput3.grdInput or a bsBaseDataGridClass).</param>
    ''' <param name="RowIndex">The grid row, mapped to its DataRow through the grid's view.</param>
    ''' <param name="ValueChanged">In: the value was changed. Out: the signature was changed.</param>
    Public Sub GetSignature(ByVal CallingForm As Form, ByVal CallingGrid As DataGridExposed, _
                            ByVal RowIndex As Integer, ByRef ValueChanged As Boolean)
        Dim DropOldSignature As Boolean = ValueChanged
        ValueChanged = False
        If CallingGrid Is Nothing OrElse RowIndex < 0 Then Exit Sub
        ' One pad at a time: the pad's own events can bring the caller back here.
        If gv.fSignatureActive Then Exit Sub

        Dim dr As DataRow = Nothing
        Try
            dr = grdDataRow(CallingGrid, RowIndex)
        Catch ex As Exception
            dr = Nothing
        End Try
        If dr Is Nothing Then Exit Sub
        If Not dr.Table.Columns.Contains("signature") Then Exit Sub

        Dim SigFlag As String = ""
        If dr.Table.Columns.Contains("sigflag") Then SigFlag = UCase(Trim(dr.Item("sigflag").ToString))
        If SigFlag = "N" Then Exit Sub

        Dim OldSignature As String = dr.Item("signature").ToString
        Dim NewSignature As String = OldSignature
        Dim Caption As String = ""
        If dr.Table.Columns.Contains("caption") Then Caption = dr.Item("caption").ToString
        Dim Value As String = ""
        If dr.Table.Columns.Contains("value") Then Value = dr.Item("value").ToString

        ' A signature given for an older value never stays with a new one.
        If DropOldSignature Then NewSignature = ""

        gv.fSignatureActive = True
        Try
            Using frm As New frmSignature
                frm.lbTitle.Text = RemoveSignatureCaptionTag(Caption).Trim
                frm.lbValue.Text = Value.TrimEnd
                If HasSignatureStrokes(NewSignature) Then frm.Signature = NewSignature
                Dim Answer As DialogResult
                If CallingForm IsNot Nothing AndAlso CallingForm.Visible Then
                    Answer = frm.ShowDialog(CallingForm)
                Else
                    Answer = frm.ShowDialog()
                End If
                ' Only Ok takes what is on the pad; a pad closed any other way (power off, close
                ' box) leaves the signature as it was before the pad, less a dropped old one.
                If Answer = DialogResult.OK Then
                    If frm.StrokeCount > 0 Then
                        NewSignature = frm.Signature
                    Else
                        NewSignature = ""
                    End If
                End If
            End Using
        Catch ex As Exception
            bsMsgBox(CallingForm, 756, "Problem capturing the signature. " & ControlChars.NewLine & ex.Message, MsgBoxStyle.Critical)
        Finally
            gv.fSignatureActive = False
        End Try

        If Not HasSignatureStrokes(NewSignature) Then NewSignature = ""
        If NewSignature <> OldSignature Then
            dr.Item("signature") = NewSignature
            ValueChanged = True
        End If
        If dr.Table.Columns.Contains("caption") Then
            Dim NewCaption As String = SetSignatureCaption(SigFlag, Caption, NewSignature)
            If NewCaption <> Caption Then dr.Item("caption") = NewCaption
        End If
        ' Focus is left to the callers, which move on to the next cell themselves.
        CallingGrid.Invalidate()
    End Sub
#End Region

#Region " Tag/Take default "
    ''' <summary>
    ''' The session type, "TAG" or "TAKE", that the reader-field column iCol (tr_tagtak) gives as its
    ''' default: the Tag default row first and then the Take default row, except that a column shown
    ''' only on the Take screen is read the other way round. A default that is neither word, or a
    ''' table not loaded, gives "TAG". For the usual layout (Tag default "TAG", Take default "TAKE")
    ''' the result is "TAG".
    ''' </summary>
    ''' <param name="iCol">Column index in gv.bsReaderFields.</param>
    Public Function DefaultTagTakeVal(ByVal iCol As Integer) As String
        Dim Result As String = "TAG"
        If gv.bsReaderFields Is Nothing Then Return Result
        If iCol < 0 OrElse iCol >= gv.bsReaderFields.Columns.Count Then Return Result
        If gv.bsReaderFields.Rows.Count <= GlobalVars.TagTakeRowType.TakeDefaults Then Return Result

        Dim InTag As Boolean = ReaderFieldFlagSet(GlobalVars.TagTakeRowType.TagFlags, iCol)
        Dim InTake As Boolean = ReaderFieldFlagSet(GlobalVars.TagTakeRowType.TakeFlags, iCol)
        Dim Rows() As GlobalVars.TagTakeRowType
        If InTake AndAlso Not InTag Then
            Rows = New GlobalVars.TagTakeRowType() {GlobalVars.TagTakeRowType.TakeDefaults, GlobalVars.TagTakeRowType.TagDefaults}
        Else
            Rows = New GlobalVars.TagTakeRowType() {GlobalVars.TagTakeRowType.TagDefaults, GlobalVars.TagTakeRowType.TakeDefaults}
        End If
        For Each RowType As GlobalVars.TagTakeRowType In Rows
            Dim Def As String = UCase(Trim(gv.bsReaderFields.Rows(RowType)(iCol).ToString))
            If Def = "TAG" OrElse Def = "TAKE" Then Return Def
        Next
        Return Result
    End Function

    ''' <summary>
    ''' True when the flag row of a reader-field column puts the field on that screen: any value but
    ''' blank or "0".
    ''' </summary>
    Private Function ReaderFieldFlagSet(ByVal FlagRow As GlobalVars.TagTakeRowType, ByVal iCol As Integer) As Boolean
        Dim Flag As String = Trim(gv.bsReaderFields.Rows(FlagRow)(iCol).ToString)
        Return Flag.Length > 0 AndAlso Flag <> "0"
    End Function
#End Region

#Region " Advanced validation "
    ''' <summary>
    ''' Tests TestValue against CompareTo with the operator Op, reading both as DataType, and
    ''' returns "" when the test holds or else a message to put after the field's caption (it starts
    ''' with a space), e.g. " [5] must be greater than 10.". It serves the HRULES condition
    ''' (FILTERTYPE, FILTERVAL, FILTEROP on the filter field's value) and the HRULES value test
    ''' (VALTESTVAL, VALTESTOP on the field's own value, read as its field type).
    ''' Types: "N" and "I" numbers, "D" dates (yyyy-MM-dd or the device's format; the compare value
    ''' may be NOW or TODAY with a day offset such as TODAY-30), "L" logical (Y/YES/T/TRUE/1 against
    ''' N/NO/F/FALSE/0/blank), anything else text, compared without regard to case and outer spaces.
    ''' Operators, without regard to case: "=" (blank means "="), "&lt;&gt;" or "!=", "&lt;", "&lt;=",
    ''' "&gt;", "&gt;=", "IN" and "NOT IN" (a comma-separated list), "BETWEEN" (low,high, both
    ''' included), "LIKE" and "NOT LIKE" (* or % any text, ? or _ one character, # one digit),
    ''' "CONTAINS" or "$", "BEGINS". An unknown operator, or a value that can't be read as its type
    ''' for an ordering test, gives a message too.
    ''' </summary>
    ''' <param name="TestValue">The value being tested.</param>
    ''' <param name="DataType">The field type: C, M, N, I, D, L...</param>
    ''' <param name="CompareTo">The value, list or range to test against.</param>
    ''' <param name="Op">The operator.</param>
    Public Function AdvancedValidation(ByVal TestValue As String, ByVal DataType As String, _
                                       ByVal CompareTo As String, ByVal Op As String) As String
        Dim Value As String = Trim(CStr(IIf(TestValue Is Nothing, "", TestValue)))
        Dim Target As String = Trim(CStr(IIf(CompareTo Is Nothing, "", CompareTo)))
        Dim FldType As String = UCase(Trim(CStr(IIf(DataType Is Nothing, "", DataType))))
        Dim Oper As String = UCase(Trim(CStr(IIf(Op Is Nothing, "", Op))))
        ' Spaces inside a word operator are not significant: "NOT  IN" and "NOTIN" are "NOT IN".
        Oper = Oper.Replace(" ", "")
        If Oper.Length = 0 Then Oper = "="

        Dim Shown As String = " [" & Value & "]"
        Select Case Oper
            Case "=", "==", "EQ"
                If CompareValues(Value, Target, FldType, False) = 0 Then Return ""
                If Target.Length = 0 Then Return Shown & " must be blank."
                Return Shown & " must be " & Target & "."
            Case "<>", "!=", "#", "NE"
                If CompareValues(Value, Target, FldType, False) <> 0 Then Return ""
                If Target.Length = 0 Then Return " cannot be blank."
                Return Shown & " cannot be " & Target & "."
            Case "<", "LT", "<=", "=<", "LE", ">", "GT", ">=", "=>", "GE"
                Dim Bad As String = UnreadableMessage(Value, Target, FldType)
                If Bad.Length > 0 Then Return Bad
                Dim Cmp As Integer = CompareValues(Value, Target, FldType, True)
                Select Case Oper
                    Case "<", "LT"
                        If Cmp < 0 Then Return ""
                        Return Shown & " must be less than " & Target & "."
                    Case "<=", "=<", "LE"
                        If Cmp <= 0 Then Return ""
                        Return Shown & " must be " & Target & " or less."
                    Case ">", "GT"
                        If Cmp > 0 Then Return ""
                        Return Shown & " must be greater than " & Target & "."
                    Case Else
                        If Cmp >= 0 Then Return ""
                        Return Shown & " must be " & Target & " or more."
                End Select
            Case "IN", "NOTIN", "!IN"
                Dim Found As Boolean = False
                For Each Item As String In Split(Target, ",")
                    If CompareValues(Value, Item.Trim, FldType, False) = 0 Then
                        Found = True
                        Exit For
                    End If
                Next
                If Oper = "IN" Then
                    If Found Then Return ""
                    Return Shown & " must be one of " & Target & "."
                End If
                If Not Found Then Return ""
                Return Shown & " cannot be one of " & Target & "."
            Case "BETWEEN"
                Dim Ends() As String = Split(Target, ",")
                If Ends.Length <> 2 Then Return " has an invalid range [" & Target & "]."
                Dim Low As String = Ends(0).Trim
                Dim High As String = Ends(1).Trim
                Dim Bad As String = UnreadableMessage(Value, Low, FldType)
                If Bad.Length = 0 Then Bad = UnreadableMessage(Value, High, FldType)
                If Bad.Length > 0 Then Return Bad
                If CompareValues(Value, Low, FldType, True) >= 0 AndAlso CompareValues(Value, High, FldType, True) <= 0 Then Return ""
                Return Shown & " must be from " & Low & " to " & High & "."
            Case "LIKE", "NOTLIKE", "!LIKE"
                Dim Pattern As String = UCase(Target).Replace("%", "*").Replace("_", "?")
                Dim Matches As Boolean
                Try
                    Matches = UCase(Value) Like Pattern
                Catch ex As ArgumentException
                    Return " has an invalid pattern [" & Target & "]."
                End Try
                If Oper = "LIKE" Then
                    If Matches Then Return ""
                    Return Shown & " must match " & Target & "."
                End If
                If Not Matches Then Return ""
                Return Shown & " cannot match " & Target & "."
            Case "CONTAINS", "$"
                If UCase(Value).Contains(UCase(Target)) Then Return ""
                Return Shown & " must contain " & Target & "."
            Case "BEGINS", "STARTSWITH"
                If UCase(Value).StartsWith(UCase(Target)) Then Return ""
                Return Shown & " must begin with " & Target & "."
            Case Else
                Return " has an unknown test [" & Trim(Op) & "]."
        End Select
    End Function

    ''' <summary>
    ''' For an ordering test: a message when Value or Target can't be read as FldType, else "".
    ''' Text types read anything.
    ''' </summary>
    Private Function UnreadableMessage(ByVal Value As String, ByVal Target As String, ByVal FldType As String) As String
        Select Case FldType
            Case "N", "I"
                If Not ReadNumber(Value).HasValue Then Return " [" & Value & "] must be a number."
                If Not ReadNumber(Target).HasValue Then Return " has an invalid test value [" & Target & "]."
            Case "D", "T"
                If Not ReadDate(Value, False).HasValue Then Return " [" & Value & "] is invalid."
                If Not ReadDate(Target, True).HasValue Then Return " has an invalid test value [" & Target & "]."
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Compares Value with Target as FldType and returns less than 0, 0 or more than 0. Numbers and
    ''' dates that can't both be read fall back to text; with Ordering False a blank side then
    ''' differs from any value, so "=" against a blank target means blank.
    ''' </summary>
    Private Function CompareValues(ByVal Value As String, ByVal Target As String, ByVal FldType As String, ByVal Ordering As Boolean) As Integer
        Select Case FldType
            Case "N", "I"
                Dim a As Double? = ReadNumber(Value)
                Dim b As Double? = ReadNumber(Target)
                If a.HasValue AndAlso b.HasValue Then Return a.Value.CompareTo(b.Value)
            Case "D", "T"
                Dim a As Date? = ReadDate(Value, False)
                Dim b As Date? = ReadDate(Target, True)
                If a.HasValue AndAlso b.HasValue Then Return a.Value.Date.CompareTo(b.Value.Date)
            Case "L"
                Dim a As Boolean? = ReadLogical(Value)
                Dim b As Boolean? = ReadLogical(Target)
                If a.HasValue AndAlso b.HasValue Then Return a.Value.CompareTo(b.Value)
        End Select
        Return String.Compare(UCase(Value.Trim), UCase(Target.Trim), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' A number in the device's format or the invariant one ("1234.5"); blank or text gives
    ''' Nothing.
    ''' </summary>
    Private Function ReadNumber(ByVal Text As String) As Double?
        Dim d As Double
        If String.IsNullOrEmpty(Text) OrElse Text.Trim.Length = 0 Then Return Nothing
        If Double.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return d
        If Double.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' A date as ValidDate and GetDate read it. With AllowKeyword, NOW or TODAY (with an optional
    ''' day offset, as NowX reads it) is today's date. Blank or unreadable gives Nothing.
    ''' </summary>
    Private Function ReadDate(ByVal Text As String, ByVal AllowKeyword As Boolean) As Date?
        Dim t As String = UCase(Trim(CStr(IIf(Text Is Nothing, "", Text))))
        If t.Length = 0 Then Return Nothing
        If AllowKeyword AndAlso (t.StartsWith("NOW") OrElse t.StartsWith("TODAY")) Then
            Return NowX(t, Date.Today).Date
        End If
        If Not ValidDate(t) Then Return Nothing
        Return GetDate(t)
    End Function

    ''' <summary>
    ''' Y, YES, T, TRUE and 1 are True; N, NO, F, FALSE, 0 and blank are False; anything else is
    ''' Nothing.
    ''' </summary>
    Private Function ReadLogical(ByVal Text As String) As Boolean?
        Select Case UCase(Trim(CStr(IIf(Text Is Nothing, "", Text))))
            Case "Y", "YES", "T", "TRUE", "1"
                Return True
            Case "N", "NO", "F", "FALSE", "0", ""
                Return False
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

End Module
End Namespace
