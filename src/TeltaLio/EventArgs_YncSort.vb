Namespace TeltaLio
''' <summary>
''' Carries a menu choice to OnSelection handlers, with its text form filled in by the constructor.
''' </summary>
Public Class EventArgs_YncSort
    Inherits EventArgs
    Implements IDisposable
    Public Grid As DataGridExposed
    Public Cell As DataGridCell
    Public Selection As YncSortEnum = YncSortEnum.Unknown
    Public SelectionText As String = "Unknown"
    Public Sub New(pGrid As DataGridExposed, pCell As DataGridCell, pSelection As YncSortEnum)
        Cell = pCell
        Grid = pGrid
        Selection = pSelection
        ' Values other than the four menu choices, such as Unknown, keep the text Unknown.
        Select Case pSelection
            Case YncSortEnum.Cancel
                SelectionText = "Cancel"
            Case YncSortEnum.No
                SelectionText = "No"
            Case YncSortEnum.Sort
                SelectionText = "Sort"
            Case YncSortEnum.Yes
                SelectionText = "Yes"
            Case Else
                SelectionText = "Unknown"
        End Select
    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.Cell = Nothing
                Me.Grid = Nothing
                Me.Selection = YncSortEnum.Unknown
                Me.SelectionText = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
