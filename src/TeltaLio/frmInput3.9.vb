Option Strict Off
Option Explicit On

Imports TeltaLio.Main
Imports TeltaLio.GlobalVars
Imports TeltaLio.DraraDor.Popups

Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form


    '---------------------------------------------------------------------------------------
    ' Procedure : v2BindingList
    ' Purpose   : New way (as of 2/2010) of doing dataset into and data back out of drarador 
    '             file.  Has its own class module. (Smaller, lighter, faster since it works)
    '             on as little of the data as possible.
    '---------------------------------------------------------------------------------------

    'ExitSource=btnClose means user clicked him out of input

    'Row of input grid being edited

    'Last location of Mouse-to-Action button-down

    'Flag to ignore popup for input-grid only, when set by RightClick event

    'Lookup-column expression for current field

    'Flag to restore inp panel to enabled on exit (user canceled form)

    'Asset no to replace

    'Holds the environ.tickcount when mousedown occurs


    ''' <summary>
    ''' Finishes a stylus gesture on the lookup grid, using the hit test stored earlier. A
    ''' column-resize drag saves every column's width; a header tap sorts; on a cell, a long press
    ''' opens the popup menu and a short tap picks that row's value.
    ''' </summary>
    Private Sub grdLookup_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdLookup.MouseUp
        Dim ColName As String
        Dim ColCnt As Integer
        Dim CellRect As Rectangle
        Dim SigNeeded As Boolean

        ' Stop the long-press timer so Timer1_Tick cannot open the menu after the stylus has
        ' already been lifted.
        Timer1.Enabled = False
        grdLookup.ContextMenu = Nothing
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        MouseUptime = System.Environment.TickCount

        If grdLookupLastHitTest Is Nothing Then Exit Sub

        Select Case grdLookupLastHitTest.Type
            Case System.Windows.Forms.DataGrid.HitTestType.ColumnResize
                With grdLookup.TableStyles(0).GridColumnStyles
                    For ColCnt = 0 To .Count - 1
                        If TypeOf grdLookup.DataSource Is vBindingList Then
                            ' With a vBindingList source, the preference key comes from the file
                            ' helper's column list at the same index instead of from the column's
                            ' mapping name. Keys are upper-cased, so "Desc" and "DESC" share one
                            ' entry.
                            ColName = v2BindingList.FileHelper.Columns(ColCnt).FldName.ToUpper()
                        Else
                            ColName = .Item(ColCnt).MappingName.ToUpper
                        End If
                        ' Every column is written each time, updated in place or added, so the
                        ' dictionary holds one width per column name.
                        If gv.Preferences.ColumnWidthPreference.ContainsKey(ColName) Then
                            gv.Preferences.ColumnWidthPreference(ColName) = .Item(ColCnt).Width
                        Else
                            gv.Preferences.ColumnWidthPreference.Add(ColName, .Item(ColCnt).Width)
                        End If
                    Next
                End With
            Case System.Windows.Forms.DataGrid.HitTestType.ColumnHeader
                SortColumn()
            Case System.Windows.Forms.DataGrid.HitTestType.Cell

                ' A press held at least the double-click time opens the menu instead of picking.
                ' For example, with a 500 ms double-click time, down at 1000 and up at 1700 gives
                ' 700, which is 500 or more, so the menu shows.
                If System.Windows.Forms.SystemInformation.DoubleClickTime <= (MouseUptime - MouseDnTime) Then
                    CellRect = grdLookup.GetCellBounds(grdLookup.CurrentCell.RowNumber, grdLookup.CurrentCell.ColumnNumber)
                    ' Raise the flag while the menu opens, so mnuPopup_Popup keeps the stored hit
                    ' test instead of re-testing the mouse position.
                    grdLookupIgnoreMouse = True
                    mnuPopup.Show(grdLookup, CellRect.Location)
                    grdLookupIgnoreMouse = False
                Else
                    ' A negative column means the tap was not on a real column, so nothing is
                    ' picked.
                    If grdLookupLastHitTest.Column < 0 Then
                        Exit Sub
                    End If
                    txtGrdLookupSearchBuffer.Text = ""
                    txtGrdLookupSearchBuffer.Visible = False

                    ' Only a changed value asks for a signature. A stored "ABC  " and a picked
                    ' "ABC" compare equal after TrimEnd, so SigNeeded is False.
                    SigNeeded = (grdInputDataRow(grdEditRow).Item("value").ToString.TrimEnd <> grdLookup.Item(grdLookup.CurrentRowIndex, 0).ToString.TrimEnd)

                    grdInputDataRow(grdEditRow).Item("value") = grdLookup.Item(grdLookup.CurrentRowIndex, 0).ToString.TrimEnd

                    MoveToCell(grdEditRow)
                    FillInRelatedFieldsFromLookup(grdEditRow, grdLookup.CurrentRowIndex, True)
                    ' Any sigflag other than "N", including an empty one, sends the user to
                    ' GetSignature after the value is stored.
                    If grdInputDataRow(grdEditRow).Item("sigflag").ToString <> "N" Then
                        GetSignature(Me, grdInput, grdEditRow, SigNeeded)
                    End If
                    ' A Cancel result from advancing closes the whole form as cancelled.
                    If MoveToNextCell(1) = MsgBoxResult.Cancel Then
                        DialogResult = System.Windows.Forms.DialogResult.Cancel
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Runs when the soft input panel is raised or lowered. It first returns if another overlay or
    ''' the lookup grid owns the screen. It then resizes the form and scrolls the edit row into
    ''' view. Raising the panel moves the edit box onto the value cell; lowering it commits the text
    ''' and hides the box.
    ''' </summary>
    Public Sub InpPanelInput_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpPanelInput.EnabledChanged
        Dim OneCell As Rectangle
        Dim BoundsKnown As Boolean
        Dim PopupBound As Rectangle
        Dim WhatIsIt As String
        Try
            'Test for reasons to get out ASAP
            If gv.fAboutActive Then Exit Sub
            If gv.fSignatureActive Then Exit Sub
            If gv.InputBoxActive Then Exit Sub

            'Special tratment for Lookup grid
            If gv.grdLookupActive Then
                ' While the lookup grid is up, only the form size follows the panel; the edit box
                ' is left alone.
                Me.Bounds = PanelBounds(Me, InpPanelInput)
                Exit Sub
            End If

            'Here only for Input grid (regular 'entry-box' stuff)
            If Not gv.fInputActive Then Exit Sub

            Try
                ' Whether the edit box was already showing is taken before any resizing, because
                ' the steps below use it to choose between moving the existing box and opening a
                ' new one.
                BoundsKnown = TextBox1.Visible
            Catch ex As Exception
                LogErr(ex)
                bsMsgBox(Me, 734, ex.ToString, MsgBoxStyle.Critical)
                Exit Sub  'Probably means we want to leave this form anyhow
            End Try

            Me.Bounds = PanelBounds(Me, InpPanelInput)

            If grdInput.Visible And grdEditRow > -1 Then
                If MakeGridRowVisible(grdInput, grdEditRow) Then
                    grdInput.Select(grdEditRow)
                End If
                grdInput.Refresh()
            End If

            If BoundsKnown Then
                If InpPanelInput.Enabled Then
                    If grdEditRow > -1 Then
                        ' Column 1 is the value column, so the box is laid exactly over the cell
                        ' being edited.
                        OneCell = grdInput.GetCellBounds(grdEditRow, 1)
                        PopupBound = New Rectangle(OneCell.X, OneCell.Y, OneCell.Width, OneCell.Height)
                        If OneCell.Width <= 0 Or OneCell.Height <= 0 Then
                            TextBox1.Bounds = TextBox1.Bounds
                        Else
                            TextBox1.Bounds = CalcPopupEditBounds(PopupBound)
                        End If
                    Else
                        WhatIsIt = "bad edit row"
                    End If
                    If Not TextBox1.Visible Then
                        TextBox1.Visible = True
                    End If
                    TextBox1.Focus()
                Else
                    'Same value as stored?
                    If grdInputDataRow(grdEditRow).Item("value").ToString() <> TextBox1.Text Then
                        grdInputDataRow(grdEditRow).Item("value") = TextBox1.Text.TrimEnd
                        TextBox1.Visible = False
                        ' The -1 passed here, and on every typed-value path in this form, stands
                        ' in place of a lookup row index.
                        FillInRelatedFieldsFromLookup(grdEditRow, -1, True)
                    Else
                        TextBox1.Visible = False
                    End If
                    If grdInput.Visible And grdInput.CurrentRowIndex >= 0 Then
                        grdInput.Select(grdInput.CurrentRowIndex)
                    End If
                End If
            ElseIf Not grdLookupRestoreInpPanelOnExit Then
                'Don't bring up edit popop if gv.fSignatureActive, above, or if popup visible or if hidden
                If (Not TextBox1.Visible) AndAlso InpPanelInput.Enabled _
                                AndAlso ((grdInput.Visible) Or (grdLookup.Visible)) _
                                AndAlso grdEditRow > -1 Then
                    MakeGridRowVisible(grdInput, grdEditRow)

                    PopupBound = grdInput.GetCellBounds(grdEditRow, 1)
                    OneCell = CalcPopupEditBounds(PopupBound)

                    ShowPopupTextBox(OneCell, Nothing)

                End If
            End If

        Catch ex As Exception
            LogErr(ex)
        End Try
    End Sub

    ''' <summary>
    ''' While the lookup grid is showing, Cancel leaves the list by advancing to the next cell
    ''' rather than leaving the form. Otherwise it asks for confirmation, unless a forced shutdown
    ''' skips the question, then hides the popups, stops the scanner and closes the form as
    ''' cancelled.
    ''' </summary>
    Private Sub mnuInputCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputCancel.Click
        If DatePopup IsNot Nothing AndAlso DatePopup.Visible Then
            DatePopup.Close()
        End If

        If grdLookup.Visible Then
            ' If advancing itself returns Cancel, the form closes with ExitMethod marking the
            ' Cancel button as the cause.
            If MoveToNextCell(1) = MsgBoxResult.Cancel Then
                ExitMethod = ExitSource.CancelButton
                DialogResult = System.Windows.Forms.DialogResult.Cancel
            End If
            RestoreBtnSave()
        Else
            'Abort input if told to ...
            If gv.ForceShutdown OrElse _
                    bsMsgBox(Me, 736, "Cancel input?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                If grdLookup.Visible Then grdLookup.Visible = False
                If TextBox1.Visible Then TextBox1.Visible = False
                If DatePopup IsNot Nothing AndAlso DatePopup.Visible Then
                    DatePopup.Close()
                End If
                'FIX 2009.01.10 Must stop the scanner when leaving the form
                DraraDor.SymbolDevice.Scanner.StopRead()
                ExitMethod = ExitSource.CancelButton
                DialogResult = System.Windows.Forms.DialogResult.Cancel
                RestoreBtnSave()
            End If
            'Otherwise - do nothing - leave both popups and cancel button alone
        End If

    End Sub

    ''' <summary>
    ''' Each font item passes its point size and the clicked menu item to SetGridFont.
    ''' </summary>
    Private Sub mnuInputFont6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputFont6.Click
        SetGridFont(6, sender)
    End Sub

    Private Sub mnuInputFont8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputFont8.Click
        SetGridFont(8, sender)
    End Sub

    Private Sub mnuInputFont10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputFont10.Click
        SetGridFont(10, sender)
    End Sub

    Private Sub mnuInputFont12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputFont12.Click
        SetGridFont(12, sender)
    End Sub

    Private Sub mnuInputFont14_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputFont14.Click
        SetGridFont(14, sender)
    End Sub

    ''' <summary>
    ''' Edit from the input-grid menu moves editing to the tapped row, then opens the base popup for
    ''' it.
    ''' </summary>
    Private Sub mnuInputPopupEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputPopupEdit.Click
        Dim OneCell As Rectangle
        Dim LU As MsgBoxResult
        If grdInputLastHitTest.Type = System.Windows.Forms.DataGrid.HitTestType.Cell Then
            LU = MoveToCell(grdInputLastHitTest.Row)
            grdInput.Refresh()
            OneCell = CalcPopupEditBounds(grdInput.GetCellBounds(grdInputLastHitTest.Row, 1))
            ShowBasePopup(Nothing, False)
        End If
    End Sub

    ''' <summary>
    ''' Clears the tapped row's value and its signature together, so a value is never left with a
    ''' signature captured for an older value.
    ''' </summary>
    Private Sub mnuInputPopupClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputPopupClear.Click
        Dim LU As MsgBoxResult
        Dim dr As DataRow
        Dim row_no As Integer
        Dim bOkToClear As Boolean
        If grdInputLastHitTest.Type = System.Windows.Forms.DataGrid.HitTestType.Cell Then
            row_no = grdInputLastHitTest.Row
            bOkToClear = True
            LU = MoveToCell(row_no)
            grdInput.Refresh()
            dr = grdInputDataRow(row_no)
            ' When a signature exists, the user must confirm with OK; Cancel leaves both the value
            ' and the signature untouched.
            If Not String.IsNullOrEmpty(dr.Item("signature").ToString) Then
                'Use is asking for something dumb - gets what they deserve
                bOkToClear = bsMsgBox(Me, 738, "This prompt also has a Signature. " +
                        "Clearing this value will also clear the signature. " +
                        "Really clear both the value AND the signature?", MsgBoxStyle.OkCancel _
                        Or MsgBoxStyle.Critical) = MsgBoxResult.Ok
            End If
            If bOkToClear Then
                grdInputDataRow(grdInputLastHitTest.Row).Item("value") = ""
                dr.Item("signature") = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds which input-grid cell the stylus is on as the menu opens and moves editing to that
    ''' row. The Signature item is enabled unless that row's sigflag is "N"; a hit outside a cell
    ''' leaves its state as it was.
    ''' </summary>
    Private Sub mnuInputPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputPopup.Popup
        Dim LU As MsgBoxResult
        Dim mypt As System.Drawing.Point

        mypt = grdInput.PointToClient(Control.MousePosition)
        grdInputLastHitTest = Nothing
        grdInputLastHitTest = grdInput.HitTest(mypt.X, mypt.Y)
        If grdInputLastHitTest.Type = System.Windows.Forms.DataGrid.HitTestType.Cell Then
            LU = MoveToCell(grdInputLastHitTest.Row)
            grdInput.Refresh()
            If grdInputDataRow(grdEditRow).Item("sigflag").ToString <> "N" Then
                mnuInputPopupSignature.Enabled = True
            Else
                mnuInputPopupSignature.Enabled = False
            End If
        End If

    End Sub

    Private Sub mnuInputPopupLookup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputPopupLookup.Click
        ShowFieldPopup(Nothing, False)
    End Sub

    ''' <summary>
    ''' Signature from the menu always passes False for the flag that lookup picks set to whether
    ''' the value changed.
    ''' </summary>
    Private Sub mnuInputPopupSignature_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputPopupSignature.Click
        Dim OKToSay As Boolean
        If grdInputDataRow(grdEditRow).Item("sigflag").ToString <> "N" Then
            OKToSay = False
            GetSignature(Me, grdInput, grdEditRow, OKToSay)
        End If
    End Sub

    ''' <summary>
    ''' Commits whatever is being edited. First the edit box text, then, if the lookup list is open,
    ''' its current row's column-0 value. Otherwise SetTableRow(-1, False) is called, and a Cancel
    ''' result closes the form. The save button is restored in every case.
    ''' </summary>
    Private Sub InputSave(ByVal DoNotMoveToNext As Boolean)
        Dim LU As MsgBoxResult
        If DatePopup IsNot Nothing AndAlso DatePopup.Visible Then
            'Caught the case that the "date selector" popup is up, but it is off-key on the screen.
            'If you type a date EXACTLY in the rea and then click "Save" WITHOUT CLICKING ON A DAY, you have an issue.
            DatePopup.Close()
        End If

        ' -1 means no edit row, so there is no row to write the box text into.
        If TextBox1.Visible AndAlso grdEditRow >= 0 Then
            If grdInputDataRow(grdEditRow).Item("value").ToString() <> TextBox1.Text Then
                grdInputDataRow(grdEditRow).Item("value") = TextBox1.Text.TrimEnd
                FillInRelatedFieldsFromLookup(grdEditRow, -1, True)
            End If
        End If

        If grdLookup.Visible Then
            grdInputDataRow(grdEditRow).Item("value") = grdLookup.Item(grdLookup.CurrentRowIndex, 0).ToString.TrimEnd
            ' With DoNotMoveToNext set, the lookup value is stored but related fields are not
            ' filled and the cursor stays put. The only caller shown passes False.
            If Not DoNotMoveToNext Then
                FillInRelatedFieldsFromLookup(grdEditRow, grdLookup.CurrentRowIndex, True)
                If MoveToNextCell(1) = MsgBoxResult.Cancel Then
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                End If
            End If
        Else
            LU = SetTableRow(-1, False)
            If LU = MsgBoxResult.Cancel Then
                DialogResult = System.Windows.Forms.DialogResult.Cancel
            End If
        End If
        RestoreBtnSave()
    End Sub

    Private Sub mnuInputSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputSave.Click
        InputSave(False)
    End Sub

    ''' <summary>
    ''' Records an old label to be replaced by the asset being entered. The prompt is prefilled with
    ''' any label already chosen, else the current asset_no value. An empty answer cancels the
    ''' replacement; anything else is stored in AssetNoToReplace and shown to the user.
    ''' </summary>
    Private Sub mnuInputToolsLabelReplacement_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputToolsLabelReplacement.Click
        Dim NewLabl, LookFor As String
        Dim i As Integer
        Dim OLabel As String
        Dim LU As MsgBoxResult
        Dim bStoreEnabledState As Boolean

        If AssetNoToReplace Is Nothing Then
            LookFor = GetInputFldValue("asset_no")
            If LookFor Is Nothing Then LookFor = ""
        Else
            LookFor = AssetNoToReplace
        End If

        ' Whatever the input box does to the soft input panel, the panel is put back to this state
        ' at the end.
        bStoreEnabledState = InpPanelInput.Enabled

        NewLabl = ""

        NewLabl = bsInputBox("Replace Label? (If replacing a label, enter the OLD LABEL here. Guess if needed.)", _
                    Nothing, _
                    LookFor, "&Clear")

        If NewLabl Is Nothing OrElse NewLabl.Length = 0 Then
            LU = MsgBoxResult.No
            ' The "cleared" message appears only when a non-empty label had been chosen before.
            If AssetNoToReplace IsNot Nothing AndAlso AssetNoToReplace.Length <> 0 Then
                bsMsgBox(Me, 740, "Old label cleared. Label will NOT be replaced.")
            End If
            AssetNoToReplace = Nothing
        Else
            'Store the replacement label
            AssetNoToReplace = NewLabl
            'store in asset_no and related fields

            Dim FieldName As String
            ' Field names are compared in lower case, and only the first asset_no row is used.
            For i = 0 To grdInputRowCount() - 1
                FieldName = grdInputDataRow(i).Item("field").ToString.ToLower
                If FieldName = "asset_no" Then
                    OLabel = grdInputDataRow(i).Item("value").ToString()
                    ' The entered label is put in asset_no just long enough to fill related fields
                    ' from it. The row's own value is then restored, so asset_no keeps what was
                    ' scanned.
                    grdInputDataRow(i).Item("value") = NewLabl
                    FillInRelatedFieldsFromLookup(i, -1, True)
                    grdInputDataRow(i).Item("value") = OLabel
                    Exit For
                End If
            Next i
            bsMsgBox(Me, 742, "Label [" & AssetNoToReplace & "] will be replaced.")
        End If

        SetLabelReplacementMark()

        If bStoreEnabledState <> InpPanelInput.Enabled Then
            InpPanelInput.Enabled = bStoreEnabledState
        End If

    End Sub

    ''' <summary>
    ''' Shows key fields of the transaction row just before the one being edited. Each field is read
    ''' in its own Try, so a missing column only turns that field into "Unknown" (or "Unk" for the
    ''' tag).
    ''' </summary>
    Private Sub mnuInputToolsPrevAssetSummary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputToolsPrevAssetSummary.Click
        If gv.bsTransa.Rows.Count = 0 Then
            bsMsgBox(Me, 744, "There is no previous asset.", MsgBoxStyle.Information)
        Else
            Dim PrevAs As String
            Dim PrevCa As String
            Dim PrevTa As String
            Dim PrevQty As String
            Dim PrevI As Integer
            Dim PrevUPC As String
            Dim PrevWorkOrder As String
            Dim tData As String
            Dim dr As DataRow
            ' With 5 rows, a new scan shows row 4 and editing row 3 shows row 2. Editing row 0
            ' gives -1 and reports that there is no previous asset.
            If RowBeingEdited = -1 Then 'New Scan
                PrevI = gv.bsTransa.Rows.Count - 1
            Else
                PrevI = RowBeingEdited - 1
            End If
            If PrevI < 0 Then
                bsMsgBox(Me, 744, "There is no previous asset.", MsgBoxStyle.Information)
                Exit Sub
            End If
            dr = gv.bsTransa.Rows(PrevI)
            Try
                PrevTa = UCase$(RTrim$(LTrim$(dr.Item("tr_tagtak").ToString)))
            Catch ex As Exception
                PrevTa = "Unk"
            End Try
            Try
                PrevAs = UCase$(RTrim$(LTrim$(dr.Item("asset_no").ToString)))
            Catch ex As Exception
                PrevAs = "Unknown"
            End Try
            Try
                PrevCa = UCase$(RTrim$(LTrim$(dr.Item("ca_no").ToString)))
            Catch ex As Exception
                PrevCa = "Unknown"
            End Try
            Try
                PrevQty = UCase$(RTrim$(LTrim$(dr.Item("tr_qty").ToString)))
            Catch ex As Exception
                PrevQty = "Unknown"
            End Try
            Try
                PrevUPC = UCase$(RTrim$(LTrim$(dr.Item("upc_code").ToString)))
            Catch ex As Exception
                PrevUPC = "Unknown"
            End Try
            Try
                PrevWorkOrder = UCase$(RTrim$(LTrim$(dr.Item("l_movenum").ToString)))
            Catch ex As Exception
                PrevWorkOrder = "Unknown"
            End Try

            ' Quantity, UPC and work order lines are left out when they fell back to "Unknown".
            ' Real values are upper-cased, so only the fallback can match that mixed-case text.
            tData = "Previous Asset:" + PrevTa +
                   vbCrLf + "Asset #:" + PrevAs +
                   CStr(IIf(PrevQty = "Unknown", "", vbCrLf + "Quantity:" + PrevQty)) +
                vbCrLf + "Catalog:" + PrevCa +
                CStr(IIf(PrevUPC = "Unknown", "", vbCrLf + "UPC:" + PrevUPC)) +
                CStr(IIf(PrevWorkOrder = "Unknown", "", vbCrLf + "Work Order:" + PrevWorkOrder))

            bsMsgBox(Me, 746, tData, MsgBoxStyle.Information)
        End If
    End Sub


    ''' <summary>
    ''' Both reset commands reload the current row through LoadRow. The third argument is True for
    ''' blanks and False for administrator defaults, matching the two prompts.
    ''' </summary>
    Private Sub mnuInputToolsResetBlanks_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputToolsResetBlanks.Click
        If bsMsgBox(Me, 748, "Reset all values to BLANKS for this Asset? (No matter the prior value or the Default value set by your Bar|Scan administrator, all fields will be made blank.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            LoadRow(RowBeingEdited, True, True)
        End If
    End Sub

    Private Sub mnuInputToolsResetDefaults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInputToolsResetDefaults.Click
        If bsMsgBox(Me, 750, "Reset all values to their Defaults for this Asset? (This resets all values to the initial values specified by your Bar|Scan administrator.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            LoadRow(RowBeingEdited, True, False)
        End If
    End Sub

    'Drop-down list mechanism for input grid
    Private Sub mnuPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopup.Popup
        Dim mypt As System.Drawing.Point

        ' While the flag is set, the caller has already stored the hit test, so the mouse is not
        ' re-tested; the menu is opened at a cell location, not at the stylus.
        If Not grdLookupIgnoreMouse Then
            ' Find the point, in the current cell
            mypt = grdLookup.PointToClient(Control.MousePosition)
            grdLookupLastHitTest = Nothing
            grdLookupLastHitTest = grdLookup.HitTest(mypt.X, mypt.Y)
        End If
        Select Case grdLookupLastHitTest.Type
            Case System.Windows.Forms.DataGrid.HitTestType.Cell
                ' Making the tapped cell current lets Yes and the info item act on the cell under
                ' the stylus.
                grdLookup.CurrentCell = New System.Windows.Forms.DataGridCell(grdLookupLastHitTest.Row, grdLookupLastHitTest.Column)
            Case System.Windows.Forms.DataGrid.HitTestType.ColumnHeader
        End Select

    End Sub

    ''' <summary>
    ''' Closes the lookup list without taking a value. The search buffer is emptied first so
    ''' RefreshSearchbufVisibility sees it empty before the input grid gets focus back.
    ''' </summary>
    Private Sub mnuPopupCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupCancel.Click
        txtGrdLookupSearchBuffer.Text = Nothing
        grdLookup.Visible = False
        RefreshSearchbufVisibility()
        grdInput.Visible = True
        grdInput.Focus()
        RestoreBtnSave()
        grdLookup.ContextMenu = Nothing
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Shows, for the current lookup cell, the grid's displayed text next to the vBindingList's own
    ''' cell values and its record, row and index mapping. With any other data source it shows
    ''' nothing.
    ''' </summary>
    Private Sub mnuPopupInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim vRow As Integer, vCol As Integer, CurCellx As String, Cell0x As String
        Dim v2Cell0 As String, v2CurCell As String
        Dim v2RecNo As Integer, v2RowNo As Integer, v2Index As String

        vRow = grdLookup.CurrentCell.RowNumber : vCol = grdLookup.CurrentCell.ColumnNumber
        CurCellx = grdLookup.Item(vRow, vCol).ToString
        Cell0x = grdLookup.Item(vRow, 0).ToString

        If TypeOf grdLookup.DataSource Is vBindingList Then
            With CType(grdLookup.DataSource, vBindingList)
                v2CurCell = .CellValue(vRow, vCol)
                v2Cell0 = .CellValue(vRow, 0)
                v2RecNo = .CurrentRecordOf(vRow)
                v2RowNo = .CurrentRowOf(v2RecNo)
                v2Index = .FileHelper.IdxItem(v2RecNo)

                'Display an "Information msgbox
                MsgBox("GrdLookup: Row,Col=" & vRow & ", " & vCol _
                        & vbCrLf & "Cell0=[" & Cell0x & "]" _
                        & vbCrLf & "CurCell=[" & CurCellx & "]" _
                        & vbCrLf & "Table" _
                        & vbCrLf & "vCell0=[" & v2Cell0 & "]" _
                        & vbCrLf & "vCurCell=[" & v2CurCell & "]" _
                        & vbCrLf & "vRecno=" & v2RecNo _
                        & vbCrLf & "vRowno=" & v2RowNo _
                        & vbCrLf & "vIdxRec=" & v2Index)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Declining the menu only drops the context menu and resets the cursor; the list stays open.
    ''' </summary>
    Private Sub mnuPopupNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupNo.Click
        grdLookup.ContextMenu = Nothing
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub mnuPopupSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupSort.Click
        SortColumn()
    End Sub

    ''' <summary>
    ''' Accepts the current lookup row as the field's value, fills related fields, closes the list,
    ''' asks for a signature when sigflag allows, and advances.
    ''' </summary>
    Private Sub mnuPopupYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupYes.Click
        Dim OKToSay As Boolean
        Dim vRow As Integer

        OKToSay = False

        'Don't show popup for this column
        grdLookup.ContextMenu = Nothing
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' A vBindingList source supplies the value from column 0. Any other source is read through
        ' the lookup DataView at the current row, from the column named by grdLookupIniExpr.
        If TypeOf (grdLookup.DataSource) Is vBindingList Then
            OKToSay = grdInputDataRow(grdEditRow).Item("value").ToString.TrimEnd <> grdLookup.Item(grdLookup.CurrentRowIndex, 0).ToString.TrimEnd
            grdInputDataRow(grdEditRow).Item("value") = grdLookup.Item(grdLookup.CurrentRowIndex, 0).ToString.TrimEnd
        Else
            vRow = grdLookup.CurrentCell.RowNumber
            With grdLookupDataView()
                OKToSay = grdInputDataRow(grdEditRow).Item("value").ToString.TrimEnd <> .Item(vRow).Item(grdLookupIniExpr).ToString.TrimEnd
                grdInputDataRow(grdEditRow).Item("value") = .Item(vRow).Item(grdLookupIniExpr)
            End With
        End If
        FillInRelatedFieldsFromLookup(grdEditRow, grdLookup.CurrentRowIndex, True)
        grdLookup.Visible = False
        RestoreBtnSave()
        RefreshSearchbufVisibility()
        If grdInputDataRow(grdEditRow).Item("sigflag").ToString <> "N" Then GetSignature(Me, grdInput, grdEditRow, OKToSay)

        If MoveToNextCell(1) = MsgBoxResult.Cancel Then
            DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Up commits the edit box text and moves to the previous field; Down and Enter commit and move
    ''' to the next. Marking the key handled stops the text box from acting on it itself.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
                 Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                AssignGrdInputCellFromTextBox()

                ' Move cursor to previous line.
                If MoveToNextCell(-1) = MsgBoxResult.Cancel Then
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                End If
                e.Handled = True

            Case Keys.Down, Keys.Enter
                AssignGrdInputCellFromTextBox()

                ' Move cursor to next line and select all.
                If MoveToNextCell(1) = MsgBoxResult.Cancel Then
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                End If
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' On release of Down or Enter the text is committed again and the cursor advances, with the
    ''' default key action suppressed.
    ''' </summary>
    Private Sub TextBox1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
                    Handles TextBox1.KeyUp
        Select Case e.KeyCode
            Case Keys.Down, Keys.Enter
                ' Rather than let the CF GUI take its default action, we will prevent default
                '   and put the current data into the table and perform some additional actions.
                AssignGrdInputCellFromTextBox()

                If MoveToNextCell(1) = MsgBoxResult.Cancel Then
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                End If
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Inserts a typed lowercase letter as uppercase, replacing any selection. With "ABC" and the
    ''' caret at 2, typing "x" gives "ABXC" with the caret at 3. Marking the key handled keeps the
    ''' lowercase letter from also going in; other characters pass through unchanged.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Purpose change all lowercase alpha characters to uppercase alpha
        If Char.IsLetter(e.KeyChar) AndAlso Char.IsLower(e.KeyChar) Then
            Dim x As Integer = TextBox1.SelectionStart
            TextBox1.Text = TextBox1.Text.Remove(x, TextBox1.SelectionLength).Insert(x, Char.ToUpper(e.KeyChar).ToString)
            TextBox1.SelectionStart = x + 1
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' This compares with the grid's displayed cell in column 1 rather than the data row, then
    ''' advances whether or not anything changed.
    ''' </summary>
    Private Sub TextBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBox1.MouseDown
        'Calling this event should save the current value (unless it is same as what is
        'in the grid already) CLICK MEANS NEXT ROW, NOT VALUE PICK
        If TextBox1.Text <> grdInput.Item(grdEditRow, 1).ToString() Then
            grdInputDataRow(grdEditRow).Item("value") = TextBox1.Text.TrimEnd
            FillInRelatedFieldsFromLookup(grdEditRow, -1, True)
        End If
        If MoveToNextCell(1) = MsgBoxResult.Cancel Then
            DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Disables itself first so each run of the timer opens the lookup menu only once. It opens the
    ''' menu at the current cell with the ignore flag raised, so the stored hit test is kept.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        System.Windows.Forms.Cursor.Current = Nothing
        Dim t As Rectangle
        t = grdLookup.GetCellBounds(grdLookup.CurrentCell.RowNumber, grdLookup.CurrentCell.ColumnNumber)
        grdLookupIgnoreMouse = True
        mnuPopup.Show(grdLookup, t.Location)
        grdLookupIgnoreMouse = False
    End Sub

    Private Sub txtGrdLookupSearchBuffer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGrdLookupSearchBuffer.TextChanged
        ' Purpose: maybe change the visibility of this text box
        RefreshSearchbufVisibility()
    End Sub

    Private Sub vsb_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim StayBusy As String
        StayBusy = ""
    End Sub

End Class
End Namespace
