Option Strict On
Namespace TeltaLio
Partial Public Class CellHit
    Public HitInfo As System.Windows.Forms.DataGrid.HitTestInfo = Nothing
    ''' <summary>
    ''' Both hold Environment.TickCount readings in milliseconds, and zero means that press or
    ''' release is not yet recorded, which CalcRequests, WaitingForUp and WaitingForDn all rely on.
    ''' </summary>
    Public DnTime As Integer = 0, UpTime As Integer = 0
    Public Point As System.Drawing.Point
    Protected m_EnoughTimeForPopup As Boolean = False
    Protected m_EnoughTimeForDoubleClick As Boolean = False
    Protected m_DoubleClickTime As Integer = System.Windows.Forms.SystemInformation.DoubleClickTime
    ''' <summary>
    ''' Minimum press length in milliseconds before EnoughTimeForPopup turns true.
    ''' </summary>
    Protected m_PopupClickTime As Integer = 700 '300 = 0.3 seconds to popup, 700 = .7 seconds to popup.
    Public Sub New()

    End Sub

    Public Sub New(ByVal dg As DataGridExposed, ByVal e As System.Windows.Forms.MouseEventArgs)
        MouseDn(dg, e)
    End Sub
    ''' <summary>
    ''' Measures the press as UpTime minus DnTime against both thresholds, e.g. DnTime 1000 and
    ''' UpTime 1800 give 800 ms, which meets the 700 ms popup limit. A flag already true stays true
    ''' here until Reset or a missing time clears it.
    ''' </summary>
    Public Sub CalcRequests()
        If DnTime = 0 OrElse UpTime = 0 Then
            m_EnoughTimeForDoubleClick = False
            m_EnoughTimeForPopup = False
            Return
        End If

        If m_DoubleClickTime <= UpTime - DnTime Then m_EnoughTimeForDoubleClick = True
        If m_PopupClickTime <= UpTime - DnTime Then m_EnoughTimeForPopup = True
    End Sub

    Public ReadOnly Property EnoughTimeForPopup() As Boolean
        Get
            Return m_EnoughTimeForPopup
        End Get
    End Property

    Public ReadOnly Property EnoughTimeForDoubleClick() As Boolean
        Get
            Return m_EnoughTimeForDoubleClick
        End Get
    End Property

    ''' <summary>
    ''' Starts a new press from a stylus or mouse down: stamps DnTime, clears UpTime and both
    ''' flags, and records the point and what the grid has under it.
    ''' </summary>
    Public Sub MouseDn(ByVal dg As DataGridExposed, ByVal e As System.Windows.Forms.MouseEventArgs)
        DnTime = System.Environment.TickCount
        UpTime = 0
        Point = New System.Drawing.Point(e.X, e.Y)
        HitInfo = dg.HitTest(e.X, e.Y)
        CalcRequests()
    End Sub

    ''' <summary>
    ''' Starts a key press on the given cell, taking the cell's centre as the point. Auto-repeated
    ''' key downs arrive while WaitingForUp is true and keep the first DnTime, so holding the key
    ''' lengthens the press.
    ''' </summary>
    Public Sub KeyDn(ByVal dg As DataGridExposed, ByVal Cell As System.Windows.Forms.DataGridCell)
        If WaitingForUp Then Return
        DnTime = System.Environment.TickCount
        UpTime = 0
        Dim r As System.Drawing.Rectangle = dg.GetCellBounds(Cell.RowNumber, Cell.ColumnNumber)
        Point = New System.Drawing.Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
        MoveHitToCell(dg, Point)
    End Sub

    ''' <summary>
    ''' Ends a key press: stamps UpTime and aims the hit at the cell, which recalculates the flags
    ''' from the press length.
    ''' </summary>
    Public Sub KeyUp(ByVal dg As DataGridExposed, ByVal Cell As System.Windows.Forms.DataGridCell)
        UpTime = System.Environment.TickCount
        MoveHitToCell(dg, Cell)
    End Sub

    Public Sub MouseUp()
        ' Stamping the release and recalculating at once makes the flags reflect this press before
        ' a caller reads them.
        UpTime = System.Environment.TickCount
        CalcRequests()
    End Sub

    Public Sub MoveHitToCell(ByVal dg As DataGridExposed, ByVal Cell As System.Windows.Forms.DataGridCell)
        ' Aims at the cell's centre using integer division, e.g. X 10 and Width 41 give a point X
        ' of 30.
        Dim r As System.Drawing.Rectangle = dg.GetCellBounds(Cell.RowNumber, Cell.ColumnNumber)
        Dim NewPoint As System.Drawing.Point = New System.Drawing.Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
        MoveHitToCell(dg, NewPoint)
    End Sub
    Public Sub MoveHitToCell(ByVal dg As DataGridExposed, ByVal Bounds As System.Drawing.Rectangle)
        Dim NewPoint As System.Drawing.Point = New System.Drawing.Point(Bounds.X + Bounds.Width \ 2, Bounds.Y + Bounds.Height \ 2)
        MoveHitToCell(dg, NewPoint)
    End Sub
    Public Sub MoveHitToCell(ByVal dg As DataGridExposed, ByVal X As Integer, ByVal Y As Integer)
        Dim NewPoint As System.Drawing.Point = New System.Drawing.Point(X, Y)
        MoveHitToCell(dg, NewPoint)
    End Sub
    Public Sub MoveHitToCell(ByVal dg As DataGridExposed, ByVal NewPoint As System.Drawing.Point)
        ' Replaces HitInfo but keeps the recorded times, so the recalculated flags still use the
        ' original press length.
        HitInfo = dg.HitTest(NewPoint.X, NewPoint.Y)
        CalcRequests()
    End Sub
    ''' <summary>
    ''' Returns to the idle state in which WaitingForDn is true.
    ''' </summary>
    Public Sub Reset()
        HitInfo = Nothing
        DnTime = 0
        UpTime = 0
        Point = New System.Drawing.Point()
        m_EnoughTimeForDoubleClick = False
        m_EnoughTimeForPopup = False
    End Sub

    Public ReadOnly Property WaitingForUp() As Boolean
        Get
            ' True between a recorded press and its release.
            Return DnTime <> 0 And 0 = UpTime
        End Get
    End Property
    Public ReadOnly Property WaitingForDn() As Boolean
        Get
            Return UpTime = 0 And DnTime = 0
        End Get
    End Property
End Class
End Namespace
