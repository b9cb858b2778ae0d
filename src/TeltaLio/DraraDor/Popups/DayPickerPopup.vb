Namespace TeltaLio.DraraDor.Popups
''' <summary>
''' Owner-drawn month calendar that pops up over a form: a caption with the month and year between
''' two arrow buttons, a weekday header, a 7 x 6 grid of days and a "Today:" label at the bottom.
''' It is created hidden. A tap on a day or on the Today label picks that date, hides the popup
''' and raises CloseUp with SingleDaySelected True; every other close raises CloseUp with False.
''' </summary>
Public Class DayPickerPopup
    Inherits Control

    Public Event CloseUp As DateTimePicker.CloseUpEventHandler
    Public Event ValueChanged As EventHandler

    ''' <summary>
    ''' Layout in pixels, already multiplied by the screen's DPI scale when the control is created.
    ''' </summary>
    Private Sizes As New SizeValues
    Private m_value As DateTime = DateTime.Today
    ''' <summary>
    ''' First day of the month on show; the arrow buttons move it without changing Value.
    ''' </summary>
    Private m_month As DateTime = FirstOfMonth(DateTime.Today)
    ''' <summary>
    ''' The control whose client coordinates the rectangles given to ShowCalendar are in: the
    ''' parent the caller added the popup to (a grid), or the form when the popup had no parent.
    ''' </summary>
    Private m_boundsOwner As Control
    Private m_font As Font
    Private m_boldFont As Font

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable, True)
        InitSizes()
        m_font = New Font(Sizes.FontName, Sizes.FontSize, FontStyle.Regular)
        m_boldFont = New Font(Sizes.FontName, Sizes.FontSize, FontStyle.Bold)
        MyBase.BackColor = SystemColors.Window
        MyBase.ForeColor = SystemColors.WindowText
        Size = New Size(Sizes.ControlWidth, Sizes.BottomLabelsPos.Y + Sizes.BottomLabelHeight + CInt(2 * Sizes.VerScale))
        ' Hidden until Display or ShowCalendar, so callers may add it to a Controls collection early.
        Visible = False
    End Sub 'New

    ''' <summary>
    ''' Setting a different date shows its month, repaints and raises ValueChanged; setting the same
    ''' value raises nothing.
    ''' </summary>
    Public Property Value() As DateTime
        Get
            Return m_value
        End Get
        Set(ByVal v As DateTime)
            If v = m_value Then Return
            m_value = v
            m_month = FirstOfMonth(v)
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides the popup at (x, y) in its parent's coordinates with the given colours. When
    ''' shown it opens on the month of Value, comes to the front and takes the focus so that key
    ''' presses reach it. No event is raised.
    ''' </summary>
    Public Sub Display(ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal backColor As Color, ByVal foreColor As Color)
        If visible Then
            Me.BackColor = backColor
            Me.ForeColor = foreColor
            Location = New Point(x, y)
            m_month = FirstOfMonth(m_value)
            Me.Visible = True
            BringToFront()
            Invalidate()
            Focus()
        Else
            Me.Visible = False
        End If
    End Sub 'Display

    ''' <summary>
    ''' Shows the calendar just below cellBounds, or above it when it does not fit below, kept inside
    ''' the form's client area. cellBounds is in the client coordinates of the popup's parent (the
    ''' grid that added it) or, when it has no parent, of the form. The popup moves itself onto the
    ''' form so the grid does not clip it; later calls still read cellBounds in the grid's
    ''' coordinates, so callers may call again to follow a scrolled cell.
    ''' </summary>
    Public Sub ShowCalendar(ByVal frm As Form, ByVal cellBounds As Rectangle)
        If frm Is Nothing Then Return
        If m_boundsOwner Is Nothing OrElse m_boundsOwner.IsDisposed Then
            m_boundsOwner = If(Parent Is Nothing, CType(frm, Control), Parent)
        End If
        Dim r As Rectangle = cellBounds
        If m_boundsOwner IsNot frm Then
            r.Location = frm.PointToClient(m_boundsOwner.PointToScreen(cellBounds.Location))
        End If
        If Parent IsNot frm Then
            If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
            frm.Controls.Add(Me)
        End If

        Dim area As Rectangle = frm.ClientRectangle
        Dim x As Integer = r.Left
        Dim y As Integer = r.Bottom + 1
        If y + Height > area.Bottom Then
            ' Flip above the cell; if that does not fit either, pin to the form's bottom.
            y = r.Top - Height - 1
            If y < area.Top Then y = area.Bottom - Height
        End If
        If x + Width > area.Right Then x = area.Right - Width
        x = Math.Max(x, area.Left)
        y = Math.Max(y, area.Top)
        Display(True, x, y, BackColor, ForeColor)
    End Sub 'ShowCalendar

    ''' <summary>
    ''' Hides the popup without picking a day. CloseUp is raised with SingleDaySelected False, and
    ''' only if the popup was showing, so handlers save nothing and a second Close raises nothing.
    ''' </summary>
    Public Sub Close()
        If Not Visible Then Return
        Visible = False
        RaiseEvent CloseUp(Me, New CloseUpEventArgs(False))
    End Sub 'Close

    ''' <exclude/>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Enter, Keys.Escape
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    ''' <summary>
    ''' KeyDown subscribers run first (the grids handle Enter themselves). Unhandled keys: arrows
    ''' move Value by one day or one week, Escape closes with CloseUp(False), and Enter picks Value
    ''' as if its day had been tapped.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Handled Then Return
        Select Case e.KeyCode
            Case Keys.Left : MoveValue(-1) : e.Handled = True
            Case Keys.Right : MoveValue(1) : e.Handled = True
            Case Keys.Up : MoveValue(-7) : e.Handled = True
            Case Keys.Down : MoveValue(7) : e.Handled = True
            Case Keys.Escape : Close() : e.Handled = True
            Case Keys.Enter : PickDay(m_value) : e.Handled = True
        End Select
    End Sub 'OnKeyDown

    ''' <summary>
    ''' A tap on an arrow button changes the month shown, a tap on a day (including the grey days of
    ''' the neighbouring months) or on the Today label picks that date.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If CanFocus AndAlso Not Focused Then Focus()
        If ArrowRect(False).Contains(e.X, e.Y) Then
            If m_month.Year > 1 OrElse m_month.Month > 1 Then m_month = m_month.AddMonths(-1)
            Invalidate()
        ElseIf ArrowRect(True).Contains(e.X, e.Y) Then
            If m_month.Year < 9999 OrElse m_month.Month < 12 Then m_month = m_month.AddMonths(1)
            Invalidate()
        ElseIf TodayRect.Contains(e.X, e.Y) Then
            PickDay(DateTime.Today)
        ElseIf e.Y >= Sizes.DaysGrid.Y AndAlso e.X >= Sizes.DaysGrid.X Then
            Dim col As Integer = (e.X - Sizes.DaysGrid.X) \ Sizes.DaysCell.Width
            Dim row As Integer = (e.Y - Sizes.DaysGrid.Y) \ Sizes.DaysCell.Height
            If col < Sizes.NumCols AndAlso row < Sizes.NumRows Then
                PickDay(GridStart().AddDays(row * Sizes.NumCols + col))
            End If
        End If
    End Sub 'OnMouseDown

    ''' <exclude/>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(BackColor)
        Dim center As New StringFormat()
        center.Alignment = StringAlignment.Center
        center.LineAlignment = StringAlignment.Center
        Using fore As New SolidBrush(ForeColor), gray As New SolidBrush(SystemColors.GrayText), _
              capBrush As New SolidBrush(SystemColors.ActiveCaption), _
              capText As New SolidBrush(SystemColors.ActiveCaptionText), _
              selBrush As New SolidBrush(SystemColors.Highlight), _
              selText As New SolidBrush(SystemColors.HighlightText), _
              back As New SolidBrush(BackColor), frame As New Pen(SystemColors.WindowFrame), _
              todayPen As New Pen(Color.Red)
            ' Caption: month and year between the two arrow buttons.
            g.FillRectangle(capBrush, 0, 0, Width, Sizes.CaptionHeight)
            g.DrawString(m_month.ToString("MMMM yyyy"), m_boldFont, capText, _
                         New RectangleF(0, 0, Width, Sizes.CaptionHeight), center)
            For Each right As Boolean In New Boolean() {False, True}
                Dim rc As Rectangle = ArrowRect(right)
                g.FillRectangle(back, rc)
                g.DrawRectangle(frame, rc)
                Dim ax As Integer = rc.X + Sizes.ArrowPointsOffset.Width
                Dim ay As Integer = rc.Y + Sizes.ArrowPointsOffset.Height
                Dim aw As Integer = Sizes.ArrowPointsSize.Width
                Dim ah As Integer = Sizes.ArrowPointsSize.Height
                If right Then
                    g.FillPolygon(fore, New Point() {New Point(ax, ay), New Point(ax + aw, ay + ah \ 2), New Point(ax, ay + ah)})
                Else
                    g.FillPolygon(fore, New Point() {New Point(ax + aw, ay), New Point(ax, ay + ah \ 2), New Point(ax + aw, ay + ah)})
                End If
            Next

            ' Weekday header, starting on the culture's first day of the week.
            Dim dtf As Globalization.DateTimeFormatInfo = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
            Dim cw As Integer = Sizes.DaysCell.Width
            Dim ch As Integer = Sizes.DaysCell.Height
            Dim hy As Integer = Sizes.DaysGrid.Y - ch - CInt(2 * Sizes.VerScale)
            For c As Integer = 0 To Sizes.NumCols - 1
                Dim dn As String = dtf.AbbreviatedDayNames((CInt(dtf.FirstDayOfWeek) + c) Mod 7)
                If dn.Length > 2 Then dn = dn.Substring(0, 2)
                g.DrawString(dn, m_font, fore, New RectangleF(Sizes.DaysGrid.X + c * cw, hy, cw, ch), center)
            Next
            g.DrawLine(frame, Sizes.DaysGrid.X, Sizes.DaysGrid.Y - 1, Sizes.DaysGrid.X + Sizes.NumCols * cw, Sizes.DaysGrid.Y - 1)

            ' Day grid: days outside the month are grey, Value is highlighted, today is framed red.
            Dim d As DateTime = GridStart()
            For r As Integer = 0 To Sizes.NumRows - 1
                For c As Integer = 0 To Sizes.NumCols - 1
                    Dim rc As New Rectangle(Sizes.DaysGrid.X + c * cw, Sizes.DaysGrid.Y + r * ch, cw, ch)
                    Dim brush As SolidBrush = If(d.Month = m_month.Month, fore, gray)
                    Dim fnt As Font = m_font
                    If d = m_value.Date Then
                        g.FillRectangle(selBrush, rc)
                        brush = selText
                        fnt = m_boldFont
                    End If
                    If d = DateTime.Today Then g.DrawRectangle(todayPen, rc.X, rc.Y, rc.Width - 1, rc.Height - 1)
                    g.DrawString(d.Day.ToString(), fnt, brush, New RectangleF(rc.X, rc.Y, rc.Width, rc.Height), center)
                    If d < DateTime.MaxValue.Date Then d = d.AddDays(1)
                Next
            Next

            ' Bottom label and border.
            Dim tr As Rectangle = TodayRect
            g.DrawRectangle(todayPen, tr.X, tr.Y + 2, CInt(8 * Sizes.HorScale), tr.Height - 5)
            g.DrawString("Today: " & DateTime.Today.ToShortDateString(), m_boldFont, fore, _
                         tr.X + CInt(12 * Sizes.HorScale), tr.Y + (tr.Height - m_boldFont.GetHeight(g)) / 2)
            g.DrawRectangle(frame, 0, 0, Width - 1, Height - 1)
        End Using
        center.Dispose()
    End Sub 'OnPaint

    ''' <exclude/>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' OnPaint clears and draws the whole control.
    End Sub 'OnPaintBackground

    ''' <exclude/>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If m_font IsNot Nothing Then m_font.Dispose() : m_font = Nothing
            If m_boldFont IsNot Nothing Then m_boldFont.Dispose() : m_boldFont = Nothing
            m_boundsOwner = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub 'Dispose

    ''' <summary>
    ''' Fills Sizes for a 96-DPI screen and multiplies by the real DPI, so a 192-DPI handheld gets
    ''' a calendar twice as large.
    ''' </summary>
    Private Sub InitSizes()
        Dim hs As Single = 1.0F, vs As Single = 1.0F
        Try
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                hs = g.DpiX / 96.0F : vs = g.DpiY / 96.0F
            End Using
        Catch ex As Exception
        End Try
        With Sizes
            .HorScale = CDec(hs) : .VerScale = CDec(vs)
            .FontName = "Tahoma" : .FontSize = 8
            .NumCols = 7 : .NumRows = 6
            .CaptionHeight = CInt(24 * vs)
            .DaysCell = New Size(CInt(22 * hs), CInt(16 * vs))
            .DaysGrid = New Point(CInt(4 * hs), .CaptionHeight + CInt(4 * vs) + .DaysCell.Height)
            .ControlWidth = 2 * .DaysGrid.X + .NumCols * .DaysCell.Width
            .ArrowButtonOffset = New Size(CInt(4 * hs), CInt(4 * vs))
            .ArrowButtonSize = New Size(CInt(20 * hs), CInt(16 * vs))
            .ArrowPointsOffset = New Size(CInt(7 * hs), CInt(3 * vs))
            .ArrowPointsSize = New Size(CInt(5 * hs), CInt(10 * vs))
            .BottomLabelsPos = New Point(.DaysGrid.X, .DaysGrid.Y + .NumRows * .DaysCell.Height + CInt(2 * vs))
            .BottomLabelHeight = CInt(16 * vs)
        End With
    End Sub 'InitSizes

    Private Function ArrowRect(ByVal right As Boolean) As Rectangle
        Dim x As Integer = Sizes.ArrowButtonOffset.Width
        If right Then x = Sizes.ControlWidth - x - Sizes.ArrowButtonSize.Width
        Return New Rectangle(New Point(x, Sizes.ArrowButtonOffset.Height), Sizes.ArrowButtonSize)
    End Function

    Private Function TodayRect() As Rectangle
        Return New Rectangle(Sizes.BottomLabelsPos.X, Sizes.BottomLabelsPos.Y, _
                             Sizes.NumCols * Sizes.DaysCell.Width, Sizes.BottomLabelHeight)
    End Function

    ''' <summary>
    ''' Date in the top-left cell: the last first-day-of-week on or before the 1st of the month.
    ''' </summary>
    Private Function GridStart() As DateTime
        Dim offset As Integer = (CInt(m_month.DayOfWeek) - CInt(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek) + 7) Mod 7
        If m_month.Year = 1 AndAlso m_month.Month = 1 Then Return m_month
        Return m_month.AddDays(-offset)
    End Function

    Private Shared Function FirstOfMonth(ByVal d As DateTime) As DateTime
        Return New DateTime(d.Year, d.Month, 1)
    End Function

    Private Sub MoveValue(ByVal days As Integer)
        Try
            Value = m_value.Date.AddDays(days)
        Catch ex As ArgumentOutOfRangeException
        End Try
    End Sub

    ''' <summary>
    ''' Sets Value (raising ValueChanged if it changed), hides the popup and raises CloseUp(True).
    ''' </summary>
    Private Sub PickDay(ByVal d As DateTime)
        Value = d.Date
        Visible = False
        RaiseEvent CloseUp(Me, New CloseUpEventArgs(True))
    End Sub
End Class
End Namespace
