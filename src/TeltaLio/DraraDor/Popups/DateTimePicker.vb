Namespace TeltaLio.DraraDor.Popups
''' <summary>
''' Tells CloseUp handlers whether the popup closed because one day was picked; the closes raised by
''' DateTimePicker itself always pass False.
''' </summary>
Public Class CloseUpEventArgs
    Inherits EventArgs
    Public SingleDaySelected As Boolean
    Public Sub New(ByVal tSingleDaySelected As Boolean)
        MyBase.New()
        SingleDaySelected = tSingleDaySelected
    End Sub
End Class

''' <summary>
''' Owner-drawn drop-down field that paints its date text, arrow and border into a cached bitmap,
''' keeps no date of its own, and re-raises the popup's CloseUp and ValueChanged events with itself
''' as sender.
''' </summary>
Public Class DateTimePicker
    Inherits Control
    Public Delegate Sub CloseUpEventHandler(ByVal sender As Object, _
                       ByVal fe As CloseUpEventArgs)
    Public Class ConstValues
        Public Shared DropArrowSize As Size
    End Class

    ''' <summary>
    ''' Supplies the drop-arrow dimensions used when the arrow vertices are computed.
    ''' </summary>
    Private Sizes As New SizeValues
    ''' <summary>
    ''' The off-screen bitmap and the Graphics drawn into it are replaced together whenever the
    ''' control's size changes; OnPaint draws only into them and then copies the result to the
    ''' screen once.
    ''' </summary>
    Private m_bmp As Bitmap
    Private m_graphics As Graphics
    Private m_brushFore As SolidBrush
    Private m_brushDisabled As SolidBrush
    Private m_brushFrame As SolidBrush
    Private m_penFrame As Pen
    ''' <summary>
    ''' The three vertices of the arrow triangle are recomputed only when a new bitmap is created.
    ''' </summary>
    Private m_arrowPoints(2) As Point
    ''' <summary>
    ''' The popup owns the date value; it is created with the control but parented to the top-level
    ''' form only on the first ShowCalendar.
    ''' </summary>
    Private m_dayPicker As DayPickerPopup = New DayPickerPopup
    Private m_format As DateTimePickerFormat = DateTimePickerFormat.Long


    ' Event declarations
    Public Event ValueChanged As EventHandler
    Public Event CloseUp As CloseUpEventHandler
    Public Event DropDown As EventHandler

    Public Shared ReadOnly Property MaxDateTime() As DateTime
        Get
            Return DateTime.MaxValue
        End Get
    End Property

    Public Shared ReadOnly Property MinDateTime() As DateTime
        Get
            Return DateTime.MinValue
        End Get
    End Property

    Public Property Format() As DateTimePickerFormat
        Get
            Return m_format
        End Get
        Set(ByVal Value As DateTimePickerFormat)
            m_format = Value
            ' Repaints so the text is redrawn in the new format.
            Invalidate()
        End Set
    End Property


    Public Property Value() As DateTime
        Get
            Return m_dayPicker.Value
        End Get
        Set(ByVal Value As DateTime)
            ' This setter neither repaints nor raises ValueChanged; both happen in
            ' OnDayPickerValueChanged.
            m_dayPicker.Value = Value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            ' Text is always rebuilt from Value, and OnPaint uses it both to measure and to draw.
            If (m_format = DateTimePickerFormat.Short) Then
                Return Value.ToShortDateString
            End If
            Return Value.ToLongDateString
        End Get
        Set(ByVal Value As String)

            Dim myString As String
            Dim parseok As Boolean = False
            ' An eight-character string is read as yyyymmdd: characters 0-3, 4-5 and 6-7 are
            ' joined with hyphens before parsing.
            If ((Not Value Is Nothing) AndAlso (Value.Length = 8)) Then
                ' try format yyyymmdd
                myString = Value.Substring(0, 4) & "-" & Value.Substring(4, 2) & "-" & Value.Substring(6, 2)
                ' A failed parse is swallowed so that the general parse below still gets a chance.
                Try
                    Me.Value = DateTime.Parse(myString)
                    parseok = True

                Catch ex As Exception
                End Try

            End If
            ' The fallback parses the whole string with current-culture rules; Nothing raises
            ' ArgumentNullException and unparsable text raises FormatException to the caller.
            If (Not parseok) Then
                Me.Value = DateTime.Parse(Value)
            End If
        End Set
    End Property


    Public Sub New()
        MyBase.New()
        Sizes.DropArrowSize = New Size(8, 4)

        ' Attach to events of the display picker

        AddHandler m_dayPicker.CloseUp, New DateTimePicker.CloseUpEventHandler(AddressOf Me.OnDayPickerCloseUp)

        AddHandler m_dayPicker.ValueChanged, New EventHandler(AddressOf Me.OnDayPickerValueChanged)

    End Sub 'New

    ''' <exclude/>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        ' Make sure memory bitmap is cleared to correct type so that drawing
        ' operations are faster
        CreateMemoryBitmap()

        ' Make sure all GDI+ objects are setup
        CreateGdiObjects()

        ' Clear the complete background
        m_graphics.Clear(BackColor)

        ' Get size of text in order to centre it
        Dim sz As Size = m_graphics.MeasureString(Text, Font).ToSize()

        ' Draw the existing text
        If (Enabled = True) Then
            ' Text starts 4 pixels from the left and is centred vertically: a height of 24 with a
            ' text height of 14 puts it at y = 5.
            m_graphics.DrawString(Text, Font, m_brushFore, 4, _
                                  (Height - sz.Height) / 2)
        Else
            m_graphics.DrawString(Text, Font, m_brushDisabled, 4, _
                                  (Height - sz.Height) / 2)
        End If

        ' Draw the drop arrow
        m_graphics.FillPolygon(m_brushFrame, m_arrowPoints)

        ' Draw the border
        m_graphics.DrawRectangle(m_penFrame, 0, 0, Width - 1, Height - 1)

        ' Copy memory bitmap to screen
        e.Graphics.DrawImage(m_bmp, 0, 0)

    End Sub 'OnPaint

    ''' <exclude/>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' Stop the base class drawing the background as OnPaint
        ' has complete responsibility for drawing all of the background
    End Sub 'OnPaintBackground

    ''' <summary>
    ''' Toggles the popup, placing it just below the control in the top-level form's coordinates,
    ''' then raises DropDown if it is now shown or CloseUp if it is now hidden.
    ''' </summary>
    Public Sub ShowCalendar()
        Dim screenPos As Point
        Dim parentScreenPos As Point


        If (m_dayPicker.Parent Is Nothing) Then
            ' Because the popup's parent is the top-level control, its location must be given in
            ' that control's coordinates, which the offset below works out.
            TopLevelControl.Controls.Add(m_dayPicker)
        End If

        Dim childPt As New Point(Left, Me.Bottom + 1)
        screenPos = Parent.PointToScreen(Parent.Location)
        parentScreenPos = Me.TopLevelControl.PointToScreen(Parent.Location)
        ' The difference between the two screen points shifts childPt from the parent's
        ' coordinates into the top-level's.
        childPt.Offset(screenPos.X - parentScreenPos.X, screenPos.Y - parentScreenPos.Y)

        ' Flipping puts the popup's bottom 1 pixel above the control: with top 200 and height 20,
        ' childPt.Y is 221, and a popup 150 high in a form 300 high overflows (371 > 300), so Y
        ' becomes 221 - 172 = 49 and the popup spans 49 to 199.
        If ((childPt.Y + m_dayPicker.Size.Height) > Me.TopLevelControl.ClientRectangle.Height) Then
            ' if doesn't fit below, flip it to the top
            childPt.Y -= (Height + m_dayPicker.Size.Height + 2)
            ' if that doesn't work, just fit it in the screen
            If (childPt.Y < 0) Then
                ' If the popup doesn't fit above either, its bottom is pinned to the form's
                ' bottom, where it may cover the control.
                childPt.Y = Me.TopLevelControl.ClientRectangle.Height - m_dayPicker.Size.Height
            End If
        End If

        If ((childPt.X + m_dayPicker.Size.Width) > Me.TopLevelControl.ClientRectangle.Width) Then
            ' Only the right edge is clamped; a popup wider than the form gets a negative X.
            childPt.X = Me.TopLevelControl.ClientRectangle.Width - m_dayPicker.Size.Width
        End If
        ' The first argument is the opposite of the current visibility, so each call flips the
        ' popup between shown and hidden.
        m_dayPicker.Display(Not (m_dayPicker.Visible), childPt.X, childPt.Y, BackColor, ForeColor)
        If (m_dayPicker.Visible) Then
            RaiseEvent DropDown(Me, EventArgs.Empty)
        Else
            ' False, because this close comes from toggling, not from choosing a day.
            Dim c As New CloseUpEventArgs(False)
            RaiseEvent CloseUp(Me, c)
        End If
    End Sub
    ' Windows message handlers

    ''' <exclude/>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Every mouse press toggles the popup, so a second press closes it.
        ShowCalendar()
    End Sub 'OnMouseDown


    ' Method called during OnPaint and ensures the memory bitmap is the correct size
    ' and correctly cleared to the default background color 
    Private Sub CreateMemoryBitmap()

        ' Has the control changed size?
        If ((m_bmp Is Nothing) OrElse (m_bmp.Width <> Width) OrElse _
            (m_bmp.Height <> Height)) Then

            ' Must create a new memory bitmap object
            If (Not m_graphics Is Nothing) Then m_graphics.Dispose()
            If (Not m_bmp Is Nothing) Then m_bmp.Dispose()
            m_bmp = New Bitmap(Width, Height)

            ' Create graphics object from the bitmap
            m_graphics = Graphics.FromImage(m_bmp)

            ' Cache computed points used to draw the drop arrow
            m_arrowPoints(0).X = Width - Sizes.DropArrowSize.Width - 4
            ' With width 100, height 24 and an 8×4 arrow: the first vertex is (88, CInt(10.5)) =
            ' (88, 10), the second is (96, 10), and the third is (92, 14), giving a
            ' downward-pointing triangle.
            m_arrowPoints(0).Y = CInt((Height - Sizes.DropArrowSize.Height + 1) / 2.0)

            m_arrowPoints(1).X = m_arrowPoints(0).X + Sizes.DropArrowSize.Width
            m_arrowPoints(1).Y = m_arrowPoints(0).Y

            m_arrowPoints(2).X = m_arrowPoints(0).X + CInt(Sizes.DropArrowSize.Width / 2.0)
            m_arrowPoints(2).Y = m_arrowPoints(0).Y + Sizes.DropArrowSize.Height
        End If
    End Sub 'CreateMemoryBitmap

    ' Create all the GDI+ objects required for drawing
    Private Sub CreateGdiObjects()
        ' Create border drawing objects
        If (m_brushFrame Is Nothing) Then
            ' The frame and disabled colours are captured at the first paint and never refreshed
            ' afterwards.
            m_brushFrame = New SolidBrush(SystemColors.WindowFrame)
        End If

        If (m_penFrame Is Nothing) Then
            m_penFrame = New Pen(SystemColors.WindowFrame)
        End If

        ' The text brush is rebuilt only when ForeColor differs from the cached brush's colour.
        If ((m_brushFore Is Nothing) OrElse _
            (Not m_brushFore.Color.Equals(ForeColor))) Then
            If (Not m_brushFore Is Nothing) Then m_brushFore.Dispose()
            m_brushFore = New SolidBrush(ForeColor)
        End If

        If (m_brushDisabled Is Nothing) Then
            m_brushDisabled = New SolidBrush(SystemColors.GrayText)
        End If
    End Sub 'CreateGdiObjects

    Private Sub OnDayPickerCloseUp(ByVal sender As Object, ByVal e As CloseUpEventArgs)
        ' Passes the popup's arguments through unchanged, so its SingleDaySelected value reaches
        ' subscribers.
        RaiseEvent CloseUp(Me, e)
    End Sub 'OnDayPickerCloseUp

    Private Sub OnDayPickerValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Repaints so the displayed text follows the popup's new date.
        Invalidate()
        RaiseEvent ValueChanged(Me, e)
    End Sub 'OnDayPickerValueChanged

    ''' <exclude/>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If (Not m_graphics Is Nothing) Then m_graphics.Dispose()
            If (Not m_bmp Is Nothing) Then m_bmp.Dispose()
            If (Not m_brushFore Is Nothing) Then m_brushFore.Dispose()
            If (Not m_brushDisabled Is Nothing) Then m_brushDisabled.Dispose()
            If (Not m_brushFrame Is Nothing) Then m_brushFrame.Dispose()
            If (Not m_penFrame Is Nothing) Then m_penFrame.Dispose()
            m_graphics = Nothing
            m_bmp = Nothing
            m_brushFore = Nothing
            m_brushDisabled = Nothing
            m_brushFrame = Nothing
            m_penFrame = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub 'Dispose

    Public Sub TurnOff()
        ' CloseUp fires only if the popup was showing, so calling TurnOff again raises nothing.
        If (m_dayPicker.Visible) Then
            Dim e As New CloseUpEventArgs(False)
            RaiseEvent CloseUp(Me, e)
        End If
        m_dayPicker.Visible = False
        Me.Visible = False

    End Sub 'TurnOff


End Class
End Namespace
