Imports System.Runtime.InteropServices
Imports TeltaLio.DraraDor.Popups
Imports TeltaLio.DraraDor.SymbolDevice

Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
#End Region

#Region " Variables "

    ''' <summary>
    ''' Returns False if any field fails its signature rule. Each failing field name is appended
    ''' with a trailing comma to ProblemFields, and a line is added to msg. Both are appended to,
    ''' not reset. Rows are first classified, then three flags are worked out: first tag or take,
    ''' signatures changed, values changed. Finally every row is checked against its sigflag.
    ''' </summary>
    Private Function ValidateSignatures(ByRef ProblemFields As String, ByRef msg As String) As Boolean
        Dim Valid As Boolean
        Dim SignaturesChanged As Boolean
        Dim ValuesChanged As Boolean
        Dim FirstTagOrTake As Boolean
        Dim ChangedFields As String
        Dim i As Integer
        Dim TransIndex As Integer
        Dim drTrans As DataRow
        Dim dr As DataRow
        Dim FieldName As String
        Dim Caption As String
        Dim SigMk As String
        Dim SigFlag As String
        Dim Signature As String
        Dim NewValue As String
        Dim OldValue As String
        Dim OldSignature As String
        Dim RowValid As Boolean
        Dim MarkedRows As New ArrayList
        Dim SigRows As New ArrayList

        Valid = True
        ChangedFields = ""
        ' Collects rows whose values must not change unless re-signed (sigmk "Y"). Also collects
        ' rows that carry a signature rule (sigflag "F", "A" or "O").
        For i = 0 To dtInput.Rows.Count - 1
            SigMk = CStr(dtInput.Rows(i).Item("sigmk"))
            SigFlag = CStr(dtInput.Rows(i).Item("sigflag"))
            If Not String.IsNullOrEmpty(SigMk) AndAlso SigMk = "Y" Then
                MarkedRows.Add(i)
            End If
            If Not String.IsNullOrEmpty(SigFlag) And (SigFlag = "F" Or SigFlag = "A" Or SigFlag = "O") Then
                SigRows.Add(i)
            End If
        Next

        SignaturesChanged = True
        ValuesChanged = False
        FirstTagOrTake = False
        TransIndex = -1
        drTrans = Nothing
        ' With no stored transactions there is nothing to compare with. The entry counts as a
        ' first tag or take, values count as changed, and drTrans stays Nothing, so "A" and "F"
        ' rows only need a non-empty signature.
        If gv.bsTransa.Rows.Count = 0 Then
            FirstTagOrTake = True
            SignaturesChanged = False
            ValuesChanged = True
        ElseIf IsFirstTagOrTakeAfterLaunch Then
            FirstTagOrTake = True
            SignaturesChanged = False
            ValuesChanged = True
            ' A negative RowBeingEdited selects the last stored row. For example, with 5 rows,
            ' TransIndex is 5 and row index 4 is read.
            TransIndex = CInt(IIf(RowBeingEdited < 0, gv.bsTransa.Rows.Count, RowBeingEdited))
            drTrans = gv.bsTransa.Rows(TransIndex - 1)
        Else
            TransIndex = CInt(IIf(RowBeingEdited < 0, gv.bsTransa.Rows.Count, RowBeingEdited))
            drTrans = gv.bsTransa.Rows(TransIndex - 1)
            ' SignaturesChanged starts True. The loop stops at the first signature row whose
            ' trimmed, uppercased strokes equal the stored strokes for that field. It then turns
            ' False, unless that row is optional with an empty signature. Later signature rows are
            ' not examined.
            SignaturesChanged = True
            For Each RowIndex As Integer In SigRows
                dr = dtInput.Rows(RowIndex)
                FieldName = dr.Item("field").ToString()
                SigFlag = dr.Item("sigflag").ToString()
                NewValue = UCase(RTrim(LTrim(dr.Item("signature").ToString())))
                OldValue = SignatureClass.FindSignatureStrokesInXml(drTrans.Item("signatures").ToString(), FieldName)
                If NewValue = OldValue Then
                    If Not (SigFlag = "O" AndAlso String.IsNullOrEmpty(NewValue)) Then SignaturesChanged = False
                    Exit For
                End If
                dr = Nothing
            Next

            ValuesChanged = False
            ' Compares each marked field's trimmed, uppercased value with the stored column of the
            ' same name. Captions of differing fields are joined, for example "Qty, Lot", for the
            ' message below.
            For Each RowIndex As Integer In MarkedRows
                dr = dtInput.Rows(RowIndex)
                FieldName = dr.Item("field").ToString()
                NewValue = UCase(RTrim(LTrim(dr.Item("value").ToString())))
                OldValue = UCase(RTrim(LTrim(drTrans.Item(FieldName).ToString())))
                If NewValue <> OldValue Then
                    ValuesChanged = True
                    Caption = dr.Item("caption").ToString().Trim()
                    If String.IsNullOrEmpty(ChangedFields) Then
                        ChangedFields = Caption
                    Else
                        ChangedFields = ChangedFields & ", " & Caption
                    End If
                End If
                dr = Nothing
            Next
        End If

        For i = 0 To dtInput.Rows.Count - 1
            dr = dtInput.Rows(i)
            FieldName = dr.Item("field").ToString()
            SigFlag = dr.Item("sigflag").ToString()
            Signature = dr.Item("signature").ToString()
            Caption = dr.Item("caption").ToString()
            ' Fields with no signature rule, or rule "N", must have an empty signature.
            If String.IsNullOrEmpty(SigFlag) OrElse SigFlag = "N" Then
                If Not String.IsNullOrEmpty(Signature) Then
                    ProblemFields = ProblemFields & FieldName & ","
                    msg = msg & vbCrLf & Caption & " has a signture when it should not."
                    Valid = False
                End If
            ElseIf SigFlag = "A" Then
                RowValid = True
                If String.IsNullOrEmpty(Signature) Then
                    RowValid = False
                ElseIf drTrans IsNot Nothing Then
                    OldSignature = SignatureClass.FindSignatureStrokesInXml(drTrans.Item("signatures").ToString(), FieldName)
                    If OldSignature = Signature Then RowValid = False
                End If
                If Not RowValid Then
                    Valid = False
                    ProblemFields = ProblemFields & FieldName & ","
                    msg = msg & vbCrLf & Caption & " does not have a required new signature."
                End If
            ElseIf SigFlag = "O" Then
                ' An optional signature needs no check
            ElseIf SigFlag = "F" Then
                If FirstTagOrTake Then
                    RowValid = True
                    If String.IsNullOrEmpty(Signature) Then
                        RowValid = False
                    ElseIf drTrans IsNot Nothing Then
                        OldSignature = SignatureClass.FindSignatureStrokesInXml(drTrans.Item("signatures").ToString(), FieldName)
                        If OldSignature = Signature Then RowValid = False
                    End If
                    If Not RowValid Then
                        Valid = False
                        ProblemFields = ProblemFields & FieldName & ","
                        msg = msg & vbCrLf & Caption & " requires a new signature on the first launched TAG or TAKE."
                    End If
                ElseIf ValuesChanged Then
                    If Not SignaturesChanged Then
                        ProblemFields = ProblemFields & FieldName & ","
                        msg = msg & vbCrLf & Caption & " requires a new signature since values changed in:" & ChangedFields
                        Valid = False
                    End If
                End If
            End If
            dr = Nothing
        Next
        Return Valid
    End Function

    ''' <summary>
    ''' For a negative row, returns DefaultTagTakeValue. Otherwise it reads tr_tagtak at that index
    ''' of gv.bsTransaView, trimmed and uppercased, so " take " gives Take and any other text gives
    ''' Unknown.
    ''' </summary>
    Private Function WhatIsTagTake(ByVal RowNumber As Integer) As GlobalVars.TagOrTakeType
        Dim TagTake As GlobalVars.TagOrTakeType
        If RowNumber < 0 Then
            TagTake = DefaultTagTakeValue
        Else
            Dim TagTakeText As String = UCase(RTrim(LTrim(gv.bsTransaView(RowNumber).Item("tr_tagtak").ToString())))
            If TagTakeText = "TAG" Then
                TagTake = GlobalVars.TagOrTakeType.Tag
            ElseIf TagTakeText = "TAKE" Then
                TagTake = GlobalVars.TagOrTakeType.Take
            Else
                TagTake = GlobalVars.TagOrTakeType.Unknown
            End If
        End If
        Return TagTake
    End Function

    ''' <summary>
    ''' Shows a Yes/No/Cancel question through bsMsgBox and returns the answer unchanged.
    ''' </summary>
    Private Function Ync(ByVal id As Integer, ByVal MsgText As String) As MsgBoxResult
        Dim Result As MsgBoxResult = bsMsgBox(Me, id, MsgText, MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel)
        Return Result
    End Function

    ''' <summary>
    ''' The value is written only when a single day was chosen. The popup is always hidden and focus
    ''' returned to the input grid.
    ''' </summary>
    Private Sub DatePopup_CloseUp(ByVal sender As Object, ByVal fe As DraraDor.Popups.CloseUpEventArgs) Handles DatePopup.CloseUp
        If fe.SingleDaySelected Then
            Dim dr As DataRow = grdInputDataRow(grdEditRow)
            dr.Item("value") = DatePopup.Value.ToShortDateString()
            dr = Nothing
        End If
        DatePopup.Hide()
        grdInput.Focus()
    End Sub

    Private Sub DatePopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DatePopup.KeyDown
        Dim dr As DataRow
        Select Case e.KeyCode
            Case Keys.Enter
                ' Writes the date only when it differs from the text shown in grid column 1. It
                ' then moves on, and a Cancel answer from the move becomes the form's Cancel
                ' result.
                If DatePopup.Value.ToShortDateString <> (grdInput.Item(grdEditRow, 1)).ToString Then
                    dr = grdInputDataRow(grdEditRow)
                    dr.Item("value") = DatePopup.Value.ToShortDateString
                    dr = Nothing
                End If
                If MoveToNextCell(1) = MsgBoxResult.Cancel Then _
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                e.Handled = True
        End Select
    End Sub


    Private Sub frmInput_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Deactivate stops reading, so each later activation reattaches this form's handler and
        ' restarts the reader. The first activation is skipped because Load has already started
        ' it.
        If Not StartingUp AndAlso Scanner.Enabled Then
            Scanner.StopRead()
            Scanner.MyEventHandler = ReaderFormEventHandler
            Scanner.StartRead()
        End If
        StartingUp = False
        If gv.fSplash.Visible Then gv.fSplash.Visible = False
        debug1()
    End Sub


    Private Sub frmInput_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' These run before the confirmation question, so they take effect even when the user then
        ' keeps the form open.
        EventModify(m_evtQuit, 3)
        If RequestPowerNotificationHandle <> 0 Then
            StopPowerNotifications(RequestPowerNotificationHandle)
        End If

        If Me.ExitMethod = GlobalVars.ExitSource.CloseBox AndAlso Not gv.ForceShutdown Then
            Select Case bsMsgBox(Me, 724, "Cancel input?", MsgBoxStyle.YesNo)
                ' Any answer other than Yes keeps the form open and skips the teardown below.
                Case Is <> MsgBoxResult.Yes
                    e.Cancel = True
                    Exit Sub
            End Select
        End If

        PPcVsCe_Stuff.UnHookOneControl(Me.grdInput)
        Scanner.TermReader()
        If Not ReaderFormEventHandler Is Nothing Then ReaderFormEventHandler = Nothing
        ' An open pick list is committed through MoveToNextCell before it is hidden.
        If grdLookup.Visible Then
            If MoveToNextCell(1) = MsgBoxResult.Cancel Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If

            grdLookup.Visible = False
        End If
        If Not grdLookup Is Nothing AndAlso grdLookup.Visible Then grdLookup.Visible = False
        If Not TextBox1 Is Nothing AndAlso TextBox1.Visible Then TextBox1.Visible = False
        If Not Me.DatePopup Is Nothing AndAlso Me.DatePopup.Visible Then Me.DatePopup.Close()
        RestoreBtnSave()
    End Sub


    Private Sub frmInput_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        ' Stops scanning while the form is not active. Activated restarts it.
        Scanner.StopRead()
    End Sub

    ''' <summary>
    ''' Arrow and Enter keys pressed while another control has focus are sent to the input grid.
    ''' Enter is forwarded to grdInput_KeyDown so the hold timing starts.
    ''' </summary>
    Private Sub frmInput_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Down
                If Not grdInput.Focused Then grdInput.Focus()
                If MoveToNextCell(1) = MsgBoxResult.Cancel Then _
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Case Keys.Enter
                If Not grdInput.Focused Then grdInput.Focus()
                grdInput_KeyDown(sender, e)
            Case Keys.Up
                If Not grdInput.Focused Then grdInput.Focus()
                If MoveToNextCell(-1) = MsgBoxResult.Cancel Then _
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End Select
    End Sub


    Private Sub frmInput_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' init the signal handles
        m_evtQuit = CreateEvent(0, True, False, Nothing)
        ' The message queue is created and registered below before this thread is started.
        m_th = New System.Threading.Thread(AddressOf WaitThreadProc)

        Dim Options As MSGQUEUEOPTIONS
        Options.Initialize()
        m_hQueue = CreateMsgQueue("PowerEventWaitQueue", Options)
        RequestPowerNotificationHandle = RequestPowerNotifications(m_hQueue, PowerEventType.PBT_TRANSITION)

        m_th.Start()

        ' Sizes the form with PanelBounds, which is given the soft input panel.
        Me.Bounds = PanelBounds(Me, InpPanelInput)

        If dsInput Is Nothing Then dsInput = New DataSet
        If dtInput Is Nothing Then dtInput = New DataTable("input")

        ' On the first failure the form switches to simulated scanning and warns once. Later forms
        ' then skip hardware setup.
        If Not gv.SimulatingScanner Then
            If Scanner.InitReader() Then
                Scanner.DeviceID = gv.DeviceID
                ReaderFormEventHandler = New EventHandler(AddressOf MyReader_ReadNotify)
                Scanner.MyEventHandler = ReaderFormEventHandler
                Scanner.StartRead()
                gv.SimulatingScanner = False
            Else
                gv.SimulatingScanner = True
                bsMsgBox(Me, 726, "Bar Code Reader hardware not detected.", MsgBoxStyle.Critical)
            End If
        End If
        grdInput.Focus()
    End Sub

#End Region

#Region " Input Grid Events "

    Private Sub frmInput_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' Errors while rebuilding the table style are logged and shown rather than thrown out
            ' of the resize.
            AddDataTableStyle()
        Catch ex As Exception
            LogErr(ex)
            bsMsgBox(Me, 728, ex.ToString, MsgBoxStyle.Critical)
        End Try
    End Sub
    ' If the user clicks on a different row, we need to assign the current row value to the text box

    Public Sub AssignGrdInputCellFromTextBox()
        ' Compared with grid column 1, the value as shown.
        Dim HasChanged As Boolean = Not TextBox1.Text = grdInput.Item(grdEditRow, 1).ToString
        ' If the user kept the text the same we dont need to overwrite what we originally
        ' obtained from the database with the same value (esp trailing spaces)
        If HasChanged Then
            ' Trailing spaces are dropped before saving. Related fields are then refilled from the
            ' lookup for this row.
            grdInputDataRow(grdEditRow).Item("value") = TextBox1.Text.TrimEnd()
            FillInRelatedFieldsFromLookup(grdEditRow, -1, True)
        End If
        ' Signature capture runs for every flag except "N", including an empty flag. HasChanged is
        ' passed so an unchanged value can be handled differently.
        If grdInputDataRow(grdEditRow).Item("sigflag").ToString <> "N" Then GetSignature(Me, grdInput, grdEditRow, HasChanged)
    End Sub


    Private Sub grdInput_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdInput.CurrentCellChanged
        Try
            ' Runs only when the row really changes. An open text edit is committed first, while
            ' grdEditRow still names the row being left.
            If grdInput.CurrentRowIndex <> grdEditRow Then
                If TextBox1.Visible Then AssignGrdInputCellFromTextBox()
                UnselectRows()
                OnNewRow = True
                Select Case MoveToCell(grdInput.CurrentRowIndex)
                    Case MsgBoxResult.Yes

                    Case MsgBoxResult.No

                    ' Yes and No need nothing more. Cancel ends the form with a Cancel result.
                    Case MsgBoxResult.Cancel
                        Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End Select
                grdInput.Select(grdInput.CurrentRowIndex)
                If PleaseShowPopup Then ShowFieldPopup(Nothing, False)
            End If
        Catch ex As Exception
            LogErr(ex)
            bsMsgBox(Me, 730, ex.Message)
        End Try
    End Sub

    Private Sub grdInput_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdInput.Click
        Select Case MoveToCell(grdInput.CurrentRowIndex)
            Case MsgBoxResult.Yes
                ' The popup opens only for cells outside column 0.
                If grdInput.CurrentCell.ColumnNumber <> 0 Then ShowFieldPopup(Nothing, False)
            Case MsgBoxResult.No

            Case MsgBoxResult.Cancel
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End Select
    End Sub

    Private Sub grdInput_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdInput.GotFocus
        Dim s As String = ""
        If grdInput.Visible AndAlso grdInput.CurrentRowIndex >= 0 Then
            ' When the current row is at or past the last fully visible row, the current cell is
            ' reset to column 1 of that row. For example, with 8 visible rows, row 7 is reset.
            If grdInput.CurrentRowIndex >= grdInput.VisibleRowCount - 1 Then grdInput.CurrentCell = New DataGridCell(grdInput.CurrentRowIndex, 1)
            grdInput.Select(grdInput.CurrentRowIndex)
        End If
        debug1()
    End Sub

    Private Sub grdInput_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdInput.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' Only the first KeyDown of a press is timed, because auto-repeat sends more
                ' KeyDowns without KeyUps. A down at 1000 followed by repeats keeps 1000. The time
                ' restarts once the previous press has been released.
                If EnterKeyDnTime = 0 Then
                    EnterKeyDnTime = Environment.TickCount
                    EnterKeyUpTime = 0
                ElseIf EnterKeyUpTime <> 0 AndAlso EnterKeyUpTime <= EnterKeyDnTime Then
                    EnterKeyDnTime = Environment.TickCount
                    EnterKeyUpTime = 0
                End If
                '# Even though TextBox1 has a Preview Event for ENTER, if a textbox pops up
                '# after the grid has focus. That text box never got that enter key and may
                '# never receive the Enter Up Event --so we handle it here because its safer
                '# we cannot trust the focus - the mouse can put it anywhere
                e.Handled = True

            Case Keys.Down
                If Not OnNewRow Then
                    OnNewRow = True
                    ' The grid cannot move below its last row, so Down there goes through
                    ' MoveToNextCell and the key is consumed.
                    If grdInput.CurrentRowIndex = CType(grdInput.DataSource, DataView).Count - 1 Then

                        Select Case MoveToNextCell(1)
                            Case MsgBoxResult.Yes

                            Case MsgBoxResult.No

                            Case MsgBoxResult.Cancel
                                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                        End Select
                        e.Handled = True
                    End If
                End If

            Case Keys.Up
            Case Keys.A To Keys.Z, Keys.D0 To Keys.D9, Keys.NumPad0 To Keys.NumPad9
                If Not TextBox1.Visible Then
                    Select Case MoveToCell(grdInput.CurrentRowIndex)
                        Case MsgBoxResult.Yes
                            ' For letters and top-row digits the key code equals the character
                            ' code, so Chr gives "A" or "7" to seed the popup.
                            ShowFieldPopup(Chr(e.KeyCode), False)
                        Case MsgBoxResult.No

                        Case MsgBoxResult.Cancel
                            Me.DialogResult = Windows.Forms.DialogResult.Cancel
                    End Select
                    e.Handled = True
                End If

            Case Keys.F5, Keys.Back
                If grdInput.CurrentCell.ColumnNumber <> 0 Then ShowFieldPopup(Nothing, False)

            Case Keys.Escape
                ' Escape on the input grid is handled like choosing Cancel from the menu.
                mnuInputCancel_Click(sender, e)
        End Select
        ' Cleared on every key so the next Down key is handled again.
        OnNewRow = False
    End Sub

    Private Sub grdInput_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdInput.KeyUp
        Dim UpDnWait As Integer
        Select Case e.KeyCode
            Case Keys.Enter
                EnterKeyUpTime = Environment.TickCount
                Select Case MoveToCell(grdInput.CurrentRowIndex)
                    Case MsgBoxResult.Yes
                        ' A zero down time means no timed press, so no popup opens. The hold time
                        ' picks the popup mode: with TicksForPopup 500, a hold of 700 passes False
                        ' and a hold of 300 passes True.
                        If EnterKeyDnTime Then
                            UpDnWait = EnterKeyUpTime - EnterKeyDnTime
                            If UpDnWait > Me.TicksForPopup Then
                                ShowFieldPopup(Nothing, False)
                            Else
                                ShowFieldPopup(Nothing, True)
                            End If
                        End If
                        ' The times are cleared only when MoveToCell answers Yes.
                        EnterKeyDnTime = 0
                        EnterKeyUpTime = 0
                        e.Handled = True

                    Case MsgBoxResult.No

                    Case MsgBoxResult.Cancel
                        Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End Select
                e.Handled = True
        End Select
    End Sub


    Private Sub grdInput_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdInput.MouseDown
        grdInputLastHitTest = Nothing
        ' Keeps where the last tap on the input grid landed.
        grdInputLastHitTest = grdInput.HitTest(e.X, e.Y)
    End Sub

    Private Sub grdInput_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdInput.Resize
        ' Column widths are set only once a table style exists and both the grid and the form are
        ' shown.
        If grdInput.TableStyles.Count > 0 And grdInput.Visible And Me.Visible Then
            SetInputColWidths()
        End If
    End Sub

#End Region

#Region " Lookup Grid Events "
    Private Sub grdLookup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdLookup.Click
    End Sub

    Private Sub grdLookup_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdLookup.DoubleClick
    End Sub

    Private Sub grdLookup_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdLookup.CurrentCellChanged
        Try
            ' Only clear out if the user moved to a different column
            If grdLookup.CurrentCell.ColumnNumber <> grdLookupLastCol Then
                grdLookupLastCol = grdLookup.CurrentCell.ColumnNumber
                txtGrdLookupSearchBuffer.Text = ""
                RefreshSearchbufVisibility()
            End If
        Catch ex As Exception
            LogErr(ex)
            bsMsgBox(Me, 732, ex.Message)
        End Try
    End Sub

    Private Sub grdLookup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdLookup.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                mnuInputCancel_Click(sender, e)

            Case Keys.Enter
                If EnterKeyDnTime = 0 Then
                    EnterKeyDnTime = Environment.TickCount
                    EnterKeyUpTime = 0
                ElseIf EnterKeyUpTime <> 0 AndAlso EnterKeyUpTime <= EnterKeyDnTime Then
                    EnterKeyDnTime = Environment.TickCount
                    EnterKeyUpTime = 0
                End If

                e.Handled = True
        End Select
    End Sub

    Private Sub grdLookup_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles grdLookup.KeyPress
        Dim Backspace As Boolean = False
        Dim DoSearch As Boolean = True
        ' Backspace removes the last typed character. When the buffer becomes empty it is cleared
        ' and the search still runs once. For example, "AB" searches "A", and "A" then searches
        ' the cleared text.
        If e.KeyChar = ChrW(8) Then
            If txtGrdLookupSearchBuffer.Text Is Nothing = False Then
                If txtGrdLookupSearchBuffer.Text.Length > 0 Then
                    txtGrdLookupSearchBuffer.Text = txtGrdLookupSearchBuffer.Text.Substring(0, txtGrdLookupSearchBuffer.Text.Length - 1)
                End If
                If txtGrdLookupSearchBuffer.Text.Length = 0 Then
                    txtGrdLookupSearchBuffer.Text = Nothing
                    Backspace = True
                End If
            End If
        ElseIf e.KeyChar = ControlChars.Cr Then
            DoSearch = False
        ElseIf Char.IsControl(e.KeyChar) Then
        Else
            txtGrdLookupSearchBuffer.Text += e.KeyChar.ToString.ToUpper
        End If
        If DoSearch And (Backspace = True Or txtGrdLookupSearchBuffer.Text Is Nothing = False) Then
            grdLookupMyFind(txtGrdLookupSearchBuffer.Text)
        End If
    End Sub

    Private Sub grdLookup_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdLookup.KeyUp
        Dim UpDnWait As Integer
        Select Case e.KeyCode
            Case Keys.Up, Keys.Down
                txtGrdLookupSearchBuffer.Text = ""
                txtGrdLookupSearchBuffer.Visible = False
                Return

            Case Keys.Enter
                EnterKeyUpTime = Environment.TickCount
                Dim R As Rectangle
                ' Hit-tests the centre of the current cell so the menu handlers see the same
                ' hit-test information a tap would give.
                R = grdLookup.GetCellBounds(grdLookup.CurrentCell.RowNumber, grdLookup.CurrentCell.ColumnNumber)
                grdLookupLastHitTest = Nothing
                grdLookupLastHitTest = grdLookup.HitTest(R.X + (R.Width \ 2), R.Y + (R.Height \ 2))

                If EnterKeyDnTime Then
                    UpDnWait = EnterKeyUpTime - EnterKeyDnTime
                    ' A long press shows the context menu at the cell. grdLookupIgnoreMouse is
                    ' True only for the duration of the Show call.
                    If UpDnWait > Me.TicksForPopup Then
                        grdLookupIgnoreMouse = True
                        Me.mnuPopup.Show(Me.grdLookup, R.Location)
                        grdLookupIgnoreMouse = False
                    Else
                        txtGrdLookupSearchBuffer.Text = ""
                        txtGrdLookupSearchBuffer.Visible = False
                        ' With the Cancel button, pressing enter on the currently select value does not make it modified
                        ' Here is where we implement the same for hotkey ENTER
                        Dim HasChanged As Boolean = Not ((grdInputDataRow(grdEditRow).Item("value")).ToString.TrimEnd = (grdLookup.Item(grdLookup.CurrentRowIndex, 0)).ToString.TrimEnd)
                        InputSave(True)
                        ' Moves with a step of 0 after saving, then refills related fields and
                        ' takes a signature if the field has one before advancing.
                        MoveToNextCell(0) ' we already validate here it does not need to be revalidated
                        FillInRelatedFieldsFromLookup(grdEditRow, -1, True)
                        If grdInputDataRow(grdEditRow).Item("sigflag").ToString <> "N" Then _
                            GetSignature(Me, grdInput, grdEditRow, HasChanged)
                        If MoveToNextCell(1) = MsgBoxResult.Cancel Then _
                            Me.DialogResult = Windows.Forms.DialogResult.Cancel
                    End If
                End If
                EnterKeyDnTime = 0
                EnterKeyUpTime = 0
                e.Handled = True
        End Select
    End Sub

    Private Sub grdLookup_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdLookup.MouseDown
        grdLookupLastHitTest = Nothing
        grdLookupLastHitTest = grdLookup.HitTest(e.X, e.Y)
        MouseDnTime = Environment.TickCount
        MouseUptime = 0
        ' Taps on column headers or resize handles do nothing. A cell tap either uses the hook
        ' path with the context menu, or starts Timer1 with a wait cursor.
        If grdLookupLastHitTest IsNot Nothing Then
            Select Case grdLookupLastHitTest.Type
                Case DataGrid.HitTestType.ColumnResize, DataGrid.HitTestType.ColumnHeader

                Case DataGrid.HitTestType.Cell
                    If MouseHookIsValid Then
                        grdLookup.ContextMenu = mnuPopup
                        PPcVsCe_Stuff.ControlMouseDown(sender, e)
                    Else
                        Cursor.Current = Cursors.WaitCursor
                        Timer1.Interval = SystemInformation.DoubleClickTime
                        Timer1.Enabled = True
                    End If
            End Select
        End If
    End Sub

#End Region


End Class
End Namespace
