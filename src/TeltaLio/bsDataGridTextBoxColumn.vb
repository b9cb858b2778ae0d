Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing
Namespace TeltaLio
''' <summary>
''' Text column that repaints its cell background from the row's selection and the grid's current
''' cell, and for Boolean values from the value itself. It needs the owning grid to know any of
''' these.
''' </summary>
Public Class bsDataGridTextBoxColumn
    Inherits DataGridTextBoxColumn

    Private _dg As DataGrid = Nothing
    ''' <summary>
    ''' -1 means not yet found; ColumnNumber caches the first index it finds.
    ''' </summary>
    Private _columnOrdinal As Integer = -1
    Public Sub New(ByVal Owner As DataGrid)
        MyBase.new()
        _dg = Owner
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _dg = Nothing
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' Searches each table style's column list for this instance and keeps the first index found.
    ''' If the column is in none, the result stays -1 and the search repeats on the next call.
    ''' </summary>
    Public ReadOnly Property ColumnNumber() As Integer
        Get
            Dim dgts As DataGridTableStyle
            If _columnOrdinal = -1 And Me._dg IsNot Nothing Then
                For Each dgts In _dg.TableStyles
                    _columnOrdinal = dgts.GridColumnStyles.IndexOf(Me)
                    If _columnOrdinal <> -1 Then Exit For
                Next
            End If
            Return _columnOrdinal
        End Get
    End Property
    ''' <summary>
    ''' Host difference: the device grid has no in-place editor (the forms edit through their own
    ''' boxes); the desktop one would take the focus and the keys from the grid.
    ''' </summary>
    Protected Overrides Sub Edit(source As System.Windows.Forms.CurrencyManager, rowNum As Integer, bounds As Rectangle, [readOnly] As Boolean, displayText As String, cellIsVisible As Boolean)
    End Sub
    Protected Overrides Sub Paint(g As Graphics, bounds As Rectangle, source As System.Windows.Forms.CurrencyManager, rowNum As Integer, backBrush As System.Drawing.Brush, foreBrush As System.Drawing.Brush, alignToRight As Boolean)
        '9/3: So, we want to draw some cells this color, and others that color.  We'll have to modify the background brush
        '"bounds", possibly it is best to draw before calling MyBase, and maybe passing along a modified bounds construct - hmm.
        Dim passedBrush As System.Drawing.Brush = backBrush
        Try
            Dim drv As Object
            Dim IsSelectedRow As Boolean
            Dim IsCurrentCell As Boolean
            Dim IsFlag As Boolean
            Try
                ' The cell value is fetched according to what the list holds: a DataRowView or
                ' DataRow by MappingName, or a vBindingList through its CellValue. Anything else
                ' leaves the default brush.
                If TypeOf (source.List(rowNum)) Is DataRowView Then
                    drv = CType(source.List(rowNum), DataRowView).Row.Item(MyBase.MappingName)
                ElseIf TypeOf (source.List(rowNum)) Is DataRow Then
                    drv = CType(source.List(rowNum), DataRow).Item(MyBase.MappingName)
                ElseIf TypeOf (source.List) Is vBindingList Then
                    drv = DirectCast(source.List, vBindingList).CellValue(rowNum, Me.MappingName)
                Else
                    drv = Nothing
                End If
                ' A DBNull value is neither Nothing nor Boolean, so it takes the non-Boolean
                ' branch and gets selection colours only.
                If drv IsNot Nothing AndAlso _dg IsNot Nothing Then
                    IsSelectedRow = _dg.IsSelected(rowNum)
                    IsCurrentCell = _dg.CurrentCell.ColumnNumber = Me.ColumnNumber And _dg.CurrentCell.RowNumber = rowNum
                    ' Non-Boolean cells keep the passed brush unless their row is selected or they
                    ' are the current cell.
                    If TypeOf drv IsNot Boolean Then
                        If IsSelectedRow And IsCurrentCell Then
                            ' brush parm selected item
                            backBrush = New SolidBrush(System.Drawing.SystemColors.HotTrack)
                        ElseIf IsSelectedRow Then
                            backBrush = New SolidBrush(System.Drawing.SystemColors.Highlight)
                        ElseIf IsCurrentCell Then
                            backBrush = New SolidBrush(System.Drawing.Color.PowderBlue)
                        End If
                    Else
                        IsFlag = CType(drv, Boolean)
                        ' Select Case True takes the first true case, so the combined conditions
                        ' must stay above the single ones. Example: flag True, row selected, not
                        ' current skips the first two cases and gets DarkOliveGreen. Every Boolean
                        ' cell ends with a new brush, LightSalmon when false, unselected and not
                        ' current.
                        Select Case True
                            Case (IsFlag And IsSelectedRow And IsCurrentCell)
                                backBrush = New SolidBrush(Color.Green)
                            Case (IsSelectedRow And IsCurrentCell)
                                backBrush = New SolidBrush(Color.DarkRed)
                            Case (IsFlag And IsSelectedRow)
                                backBrush = New SolidBrush(Color.DarkOliveGreen)
                            Case (IsSelectedRow)
                                backBrush = New SolidBrush(Color.RosyBrown)
                            Case (IsFlag And IsCurrentCell)
                                backBrush = New SolidBrush(Color.LightGreen)
                            Case (IsCurrentCell)
                                backBrush = New SolidBrush(Color.LightSalmon)
                            Case (IsFlag)
                                backBrush = New SolidBrush(Color.LightGreen)
                            Case Else
                                backBrush = New SolidBrush(Color.LightSalmon)
                        End Select
                    End If
                End If
            Catch ex As Exception
            End Try
        Finally
            ' The inner Try swallows lookup errors, and Finally always paints through the base
            ' with whichever brush was chosen, so a failed lookup still draws the cell with the
            ' default brush.
            MyBase.Paint(g, bounds, source, rowNum, backBrush, foreBrush, alignToRight)
            If backBrush IsNot passedBrush Then backBrush.Dispose()
        End Try
    End Sub
End Class
End Namespace
