Namespace TeltaLio
    ''' <summary>
    ''' Plain data carrier with public fields: the grid cell and the move Direction, which defaults
    ''' to None.
    ''' </summary>
    Public Class grdOnSaveEventArgs

        Inherits EventArgs

        Public DataGridCell As DataGridCell

        Public Direction As Direction

        Public Sub New(ByVal tDataGridCell As DataGridCell, ByVal tDirection As Direction)
            DataGridCell = tDataGridCell
            Direction = tDirection
        End Sub

    End Class
    ''' <summary>
    ''' Carries which popup to show, together with the cell and Direction. PopupDesired defaults to
    ''' TextBox (0).
    ''' </summary>
    Public Class grdOnPopupEventArgs

        Inherits EventArgs

        Public PopupDesired As PopupStyle

        Public DataGridCell As DataGridCell

        Public Direction As Direction

    End Class
End Namespace
