Imports System.Drawing.Point
Imports Microsoft.WindowsCE.Forms
Imports TeltaLio
Imports TeltaLio.GlobalVars.TaskNum

Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form
    Public WithEvents InpPanelInput As Microsoft.WindowsCE.Forms.InputPanel

    ''' <summary>
    ''' Only a return value of -1 from ValidateData counts as success; any other value makes this
    ''' handler show no message at all.
    ''' </summary>
    Private Sub mnuInputToolsValidation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInputToolsValidation.Click
        Dim rc As Integer = ValidateData()
        If rc = -1 Then
            bsMsgBox(Me, 82, "All field values are valid", MsgBoxStyle.Information)
        End If
    End Sub

    ''' <summary>
    ''' The day picker is created in the constructor after InitializeComponent, so it exists for the
    ''' whole life of the form.
    ''' </summary>
    Private WithEvents DatePopup As TeltaLio.DraraDor.Popups.DayPickerPopup
#Region "cruft"
    ''' <summary>
    ''' StartingUp reads and writes mStartingUp, which the constructor sets to True; nothing in this
    ''' property sets it back to False.
    ''' </summary>
    Property StartingUp() As Boolean
        Get
            StartingUp = mStartingUp
        End Get
        Set(ByVal Value As Boolean)
            mStartingUp = Value
        End Set
    End Property

    ''' <summary>
    ''' Every state field gets its starting value before InitializeComponent runs, so the form's
    ''' state is already set when the controls are built.
    ''' </summary>
    Sub New()
        IsFirstTagOrTakeAfterLaunch = True
        PowerHistory = New System.Collections.ArrayList()
        RequestPowerNotificationHandle = 0
        ExitMethod = GlobalVars.ExitSource.CloseBox
        dsInput = New System.Data.DataSet()
        ' The table is named "input" to match the MappingName that AddDataTableStyle gives the
        ' grid's table style; with a different name the caption and value column styles would not
        ' be used.
        dtInput = New System.Data.DataTable("input")
        ReaderFormEventHandler = Nothing
        DefaultTagTakeValue = GlobalVars.TagOrTakeType.Tag
        PleaseShowPopup = False
        RowBeingEdited = -1
        grdLookupIgnoreMouse = False
        grdLookupIniExpr = ""
        YncValue = MsgBoxResult.Retry
        grdLookupRestoreInpPanelOnExit = False
        AssetNoToReplace = Nothing
        OnNewRow = False
        grdLookupLastCol = 0
        EnterKeyDnTime = 0
        EnterKeyUpTime = 0
        MouseDnTime = 0
        MouseUptime = 0
        LastMouseDn = New System.Drawing.Point()
        TicksForPopup = 700
        MouseHookIsValid = PPcVsCe_Stuff.MouseHookIsValid()
        mStartingUp = True
        InitializeComponent()
        DatePopup = New TeltaLio.DraraDor.Popups.DayPickerPopup()

        ' This must come after InitializeComponent, because grdInput is passed as it is and a
        ' WithEvents field holds Nothing until it is assigned.
        PPcVsCe_Stuff.HookOneControl(grdInput)

    End Sub
    ''' <summary>
    ''' Sorts grdLookup by the column under the last hit test, and a negative column index does
    ''' nothing; if that column is not the current one, the current cell moves there first and the
    ''' search buffer is emptied, because its text was typed for the old column.
    ''' </summary>
    Private Sub SortColumn()

        grdLookup.ContextMenu = Nothing
        Windows.Forms.Cursor.Current = Cursors.Default
        If (grdLookupLastHitTest.Column >= 0) Then
            If grdLookupLastHitTest.Column <> grdLookup.CurrentCell.ColumnNumber Then
                grdLookup.CurrentCell = New DataGridCell(grdLookup.CurrentRowIndex, grdLookupLastHitTest.Column)
                txtGrdLookupSearchBuffer.Text = ""
                RefreshSearchbufVisibility()
            End If

            ' now I want to use whatever sort rules are appropriate and then scroll 
            ' so the current row is still visible

            Dim pd As System.ComponentModel.PropertyDescriptor
            Dim mv As String
            Dim cc As Integer
            Dim cr As Integer
            Dim sd As System.ComponentModel.ListSortDirection
            Dim rn As String

            If TypeOf grdLookup.DataSource Is vBindingList Then 'This is not used for PPC

                ' Clicking the column that is already sorted ascending sorts it descending, and
                ' clicking it again sorts it ascending; any other column, or no sort yet, starts
                ' ascending.
                pd = grdLookup.TableStyles.Item(0).GridColumnStyles(grdLookupLastHitTest.Column).PropertyDescriptor
                sd = System.ComponentModel.ListSortDirection.Ascending
                If v2BindingList.SortProperty IsNot Nothing Then
                    If v2BindingList.SortProperty Is pd Then
                        If v2BindingList.SortDirection = System.ComponentModel.ListSortDirection.Ascending Then
                            sd = System.ComponentModel.ListSortDirection.Descending
                        Else
                            sd = System.ComponentModel.ListSortDirection.Ascending
                        End If
                    End If
                End If

                cr = grdLookup.CurrentCell.RowNumber
                cc = grdLookup.CurrentCell.ColumnNumber
                mv = grdLookup(cr, cc).ToString
                ' The record number is read before the sort so that the same record can be found
                ' again after the rows are reordered.
                Dim oldrecnum As Integer = v2BindingList.CurrentRecordOf(grdLookup.CurrentRowIndex)
                v2BindingList.ApplySort(pd, sd)
                ' DoEvents lets messages raised by ApplySort be handled before the new row
                ' position is read and set.
                System.Windows.Forms.Application.DoEvents()
                If oldrecnum > -1 Then
                    cr = v2BindingList.CurrentRowOf(oldrecnum)
                Else ' oldrecnum = -1
                    cr = 0
                End If
                grdLookup.CurrentRowIndex = cr


                txtGrdLookupSearchBuffer.Text = ""
                RefreshSearchbufVisibility()
            Else
                ' The hit-test column index is used directly as an index into the table's columns,
                ' so this assumes the grid shows the table's columns in the same order.
                rn = CType(grdLookup.DataSource, DataView).Table.Columns.Item(grdLookupLastHitTest.Column).ColumnName

                grdLookupResort(Nothing, Nothing, rn)
            End If
        End If
    End Sub 'SortColumn

    Private Sub debug1()
    End Sub

    ''' <summary>
    ''' The two-column layout is built only when it is missing or does not match; otherwise only the
    ''' widths change, so calling this again just resizes the columns.
    ''' </summary>
    Private Sub AddDataTableStyle()

        Dim gc0 As bsDataGridTextBoxColumn
        Dim gc1 As bsDataGridTextBoxColumn
        Dim w As Integer

        ' Each column gets half the available width minus one grid line. For example, an available
        ' width of 241 with a line width of 1 gives CInt(120.5) = 120, which is banker's rounding,
        ' and then 119.
        w = CInt(grdInput.AvailableColumnAreaWidth / 2) - grdInput.DefaultGridLineWidth ' this is in pixels
        ' The style is rebuilt if there is no style, if the column count is not 2, or if the first
        ' column is not mapped to "caption".
        If grdInput.TableStyles.Count = 0 OrElse grdInput.TableStyles.Item(0).GridColumnStyles.Count <> 2 OrElse grdInput.TableStyles.Item(0).GridColumnStyles.Item(0).MappingName <> "caption" Then
            Dim ts As New DataGridTableStyle
            gc0 = New bsDataGridTextBoxColumn(grdInput)
            gc1 = New bsDataGridTextBoxColumn(grdInput)
            gc0.MappingName = "caption"
            gc0.HeaderText = "Caption"
            gc0.Width = w
            gc1.MappingName = "value"
            gc1.HeaderText = "Value"
            gc1.Width = w
            ts.MappingName = "input"
            ts.GridColumnStyles.Add(gc0)
            ts.GridColumnStyles.Add(gc1)
            ' Clearing first leaves exactly one style at index 0, which is what the check above
            ' and the Else branch read.
            grdInput.TableStyles.Clear()
            grdInput.TableStyles.Add(ts)
        Else
            grdInput.TableStyles(0).GridColumnStyles(0).Width = w
            grdInput.TableStyles(0).GridColumnStyles(1).Width = w
        End If
    End Sub

#End Region



End Class
End Namespace
