Imports System.Drawing
Imports System.Text
Imports System.Collections
Imports System.Xml

Namespace TeltaLio
''' <summary>
''' Records a pen signature as strokes of points in one fixed coordinate box, writes it to and reads
''' it from a compact text string, and redraws it scaled into any target rectangle.
''' </summary>
Public Class SignatureClass
    Implements IDisposable

    '--- Methods and Subroutines ------------------------------------------
    '   Properties that Contain the Signature
    'Signature
    'PointString
    '
    '   Properties Storing the Subject Drawing Area
    'SignatureBoxBoundary
    'GetCurrentBoxBoundary
    '   Properties Holding Active Drawing Specifications
    'PenWidth
    'PenColor
    '
    '--- Signature Tracking (Internal Use Only) ---------------------------
    'Fragment To Compute
    'WholeSignature
    '--- Painting the Signature -------------------------------------------

    '--- Fields -----------------------------------------------------------
    Private Builder As New StringBuilder
    '--- Properties that Contain the Signature
    Public Fragment As New ArrayList 'x, y pair
    ''' <summary>
    ''' Each element is an ArrayList of Points for one stroke, and the Signature getter and the draw
    ''' methods walk them in order.
    ''' </summary>
    Public WholeSignature As New ArrayList 'ArrayList of ArrayLists of x,y pairs

    '--- Properties Storing the Subject Drawing Area
    Public SignatureBoxBoundary As Rectangle
    ''' <summary>
    ''' Cached area of the control as it is now, filled lazily by CurrentBoxBoundary and refreshed
    ''' by Resize; FragmentAdd compares it with SignatureBoxBoundary to decide whether incoming
    ''' points need scaling.
    ''' </summary>
    Public m_CurrentBoxBoundary As Rectangle

    '--- Internal Use Only ------------------------------------------------
    'Used to store the Rectangle of the most recently added stroke.
    Public StrokeBoundary As New Rectangle

    '--- Properties Holding Active Drawing Specifications
    Private _PenWidth As Integer = 2
    Private _PenColor As Color = Color.Black

    '--- Signature Output Configuration -----------------------------------
    Private Const PointSeparator As String = "," 'Separates Points in a List
    ''' <summary>
    ''' Joins X to Y inside a pair; with the four-digit format, the point (5, 120) is written
    ''' "0005:0120".
    ''' </summary>
    Private Const CoordinateSeparator As String = ":"
    ''' <summary>
    ''' Ends every stroke, including the box at the front, so a saved string always ends with this
    ''' separator and splitting it leaves an empty last part.
    ''' </summary>
    Private Const StrokeSeparator As String = "/"
    'X and Y coordinates will be Formatted ("{0:0000}:{1:0000}")
    Private Const CoordinateFormat As String = "{0,3:0000}:{1,3:0000}"

    '--- Signature Display Defaults ---------------------------------------
    Private _CtrlRef As Control = Nothing

    Public ReadOnly Property StrokeCount() As Integer
        Get
            Return Me.WholeSignature.Count
        End Get
    End Property

    Public ReadOnly Property CurrentBoxBoundary() As Rectangle
        Get
            ' A control of zero size gives an empty rectangle again, so the cache is recomputed on
            ' every read until the control has a size.
            If Me.m_CurrentBoxBoundary.IsEmpty Then
                Me.m_CurrentBoxBoundary = GetCurrentBoxBoundary()
            End If
            Return Me.m_CurrentBoxBoundary
        End Get
    End Property

    '--- Constructor(s) ---------------------------------------------------
    Public Sub New(ByVal obj As frmSignature)
        MyBase.New()
        ' Clear runs first so the box and both stroke lists start empty before the control is
        ' attached.
        Me.Clear() 'initialize
        Me._CtrlRef = obj
    End Sub
    Public Sub New(ByVal obj As Control, ByVal InitializingSignature As String)
        MyBase.New()
        Me.Clear()
        Me._CtrlRef = obj
        ' Set last so that a loaded string replaces the state Clear just set; the setter never
        ' consults the control, which is used only later for sizing and drawing.
        Me.Signature = InitializingSignature
    End Sub

    Public Sub Resize()
        ''Call this when the Control is resized.
        Me.m_CurrentBoxBoundary = GetCurrentBoxBoundary() ' Reset
    End Sub
    ''' <summary>
    ''' While no stroke is stored in WholeSignature, every point re-reads the box from the control
    ''' and sets both the signature box and the current box to it, so no scaling happens. Once
    ''' strokes exist and Resize has changed the current box, points are mapped back into the
    ''' original box: with a 240x160 box and the control now 480x320, (100, 60) is stored as (50,
    ''' 30).
    ''' </summary>
    Public Sub FragmentAdd(ByVal CurPt As Point)
        '''<summary>Adds a point to the current fragment we are building.
        '''A fragment is series of points that are drawn as a line, one segment of the
        '''toal signature.</summary>

        If Me.WholeSignature.Count = 0 Then
            '--- Initialize SignatureBoxBoundary -----
            Me.SignatureBoxBoundary = GetCurrentBoxBoundary()
            Me.Resize()
        End If
        If Not Me.SignatureBoxBoundary.Equals(Me.CurrentBoxBoundary) Then
            'Scale
            CurPt = Me.ScaledPoint2(CurPt, Me.m_CurrentBoxBoundary, Me.SignatureBoxBoundary)
        End If
        Me.Fragment.Add(CurPt)
        ' StrokeBoundary is grown by the stored, already scaled point, not the raw screen point.
        Me.ReviseStrokeBoundary(CurPt) ' Update

    End Sub
    Public Sub FragmentClear()
        'This is called when the pen is picked up between strokes
        'or when the pen goes down to start a new stroke.
        Me.Fragment.Clear()
        Me.StrokeBoundary = Nothing
    End Sub

    ''' <summary>
    ''' Without a control, the result falls back to the saved signature box. With frmSignature it is
    ''' the band between lbPleaseSignBelow and pnOkClear, so a label bottom of 40 and a panel top of
    ''' 240 give (0, 40, form width, 200). Any other control gives its full size at the origin.
    ''' </summary>
    Public Function GetCurrentBoxBoundary() As Rectangle
        Dim Y As New Rectangle             'Begin by Assuming that the current Control Size is empty

        If Me._CtrlRef Is Nothing Then
            ' A Rectangle equals Nothing only when all four values are zero, so an unset box
            ' leaves the result empty.
            If Me.SignatureBoxBoundary <> Nothing Then
                Y = New Rectangle(Me.SignatureBoxBoundary.X, Me.SignatureBoxBoundary.Y, _
                    Me.SignatureBoxBoundary.Width, Me.SignatureBoxBoundary.Height)
            End If
        ElseIf TypeOf Me._CtrlRef Is frmSignature Then
            ' frmSignature is tested before the general Control case because the constructor
            ' stores it as a Control, so the Control test would match it too.
            Dim Frm As frmSignature = CType(Me._CtrlRef, frmSignature)
            Y = New Rectangle(0, Frm.lbPleaseSignBelow.Bottom, CInt(Frm.Width), _
                CInt(Frm.pnOkClear.Top - Frm.lbPleaseSignBelow.Bottom))
            Frm = Nothing
        ElseIf TypeOf Me._CtrlRef Is Control Then
            Dim T As Control = Me._CtrlRef
            Y = New Rectangle(0, 0, CInt(T.Width), CInt(T.Height))
            T = Nothing
        Else
            If Me.SignatureBoxBoundary <> Nothing Then
                Y = New Rectangle(Me.SignatureBoxBoundary.X, Me.SignatureBoxBoundary.Y, _
                    Me.SignatureBoxBoundary.Width, Me.SignatureBoxBoundary.Height)
            End If
        End If
        Return Y
    End Function

    ''' <summary>
    ''' Stores the Width of the Line the Track is Drawing.
    ''' </summary>
    Public Property PenWidth() As Integer
        Get
            Return Me._PenWidth
        End Get
        Set(ByVal Value As Integer)
            Me._PenWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the Color of the Line the Track is Drawing.
    ''' </summary>
    Public Property PenColor() As Color
        Get
            Return Me._PenColor
        End Get
        Set(ByVal Value As Color)
            Me._PenColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Readable and writeable prupoerty that allows you to view 
    ''' the signature (as a dalimited string) or to load a signature
    ''' from a previously generated string.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Signature() As String
        Get
            'The Signature string will be comma-separated values of Points that marks either
            '   the corners of the signature area or points that make each stroke.
            '   Corners use this ordering: UL:LR
            '   Strokes use Lists of 4-character coordinates, separated by commas.
            '   Each coordinate is:
            '               ToString(99) + ":" + ToString(99)
            'The Signature Area must be written first. If a stroke is present, we
            '   store the points of the Stroke after it.
            'This First Place holds points to define the signature area
            Me.Builder.Length = 0
            ' The box is written first as its upper-left and lower-right corners, so a box of (0,
            ' 0, 240, 160) writes "0000:0000,0240:0160/".
            Me.Builder.Append(String.Format(CoordinateFormat, Me.SignatureBoxBoundary.Left, Me.SignatureBoxBoundary.Top))
            Me.Builder.Append(PointSeparator & String.Format(CoordinateFormat, Me.SignatureBoxBoundary.Right, Me.SignatureBoxBoundary.Bottom))
            Me.Builder.Append(StrokeSeparator)

            Dim CurrentStroke As ArrayList
            For iStroke As Integer = 0 To Me.WholeSignature.Count - 1
                CurrentStroke = CType(Me.WholeSignature(iStroke), ArrayList)
                ' A stroke with a single point is left out because it has no segment to draw; a
                ' stroke of (5, 7) and (9, 12) appends "0005:0007,0009:0012/".
                If CurrentStroke.Count > 1 Then
                    Dim CurPt As Point
                    Dim sCoordinates As String
                    For PointNums As Integer = 0 To CurrentStroke.Count - 1
                        CurPt = CType(CurrentStroke(PointNums), Point)
                        sCoordinates = String.Format(CoordinateFormat, CurPt.X, CurPt.Y)
                        If PointNums > 0 Then sCoordinates = PointSeparator & sCoordinates
                        Me.Builder.Append(sCoordinates)
                    Next
                    Me.Builder.Append(StrokeSeparator)
                End If
            Next iStroke
            Return Me.Builder.ToString
        End Get
        Set(ByVal Value As String)
            'BEWARE:  TAKE TIME TO PRACTICE WITH THIS, TOO COMPLEX TO ALWAYS BE PERFECT NEED TO BE CAREFUL
            'NOTES:
            '   The receiving Signature is capable
            '       of holding more than one Stroke path.
            '
            '   0000:0000,0000:0000/0000:1111,2222:3333/5555:4444,3333:2222/
            '       You can get the entire signature area from the first
            '       stroke (the ul and lr corners)
            '
            '   Each Stroke is a path, and the number of strokes
            '       are delimited by StrokeSeparator = "/"
            '
            '   Use the PointSeparatior = ","
            '       and the CoordinateSeparator = ":"
            '
            '   0000:0000,0000:0000,0000:0000/
            '       The first stroke is the Signature Area (ul,lr)
            '       The remaining are (X,Y) coordinates.
            '       The SignatureArea should be scaled to
            '       the size of the control receiving it.

            Me.WholeSignature.Clear()
            ' Old strokes are dropped before parsing, so a null or empty string leaves no strokes,
            ' while the signature box keeps its previous value.
            Me.Fragment.Clear()
            Me.StrokeBoundary = Nothing

            If Not String.IsNullOrEmpty(Value) Then
                Dim Strokes() As String = Split(Value, StrokeSeparator)
                Dim CoordsIndex As Integer = 0
                Dim SignWidth As Double = 1
                Dim SignHeight As Double = 1
                Dim SignOffset As Integer = 0
                ' A string with no "/" splits into one part and loads nothing, so at least one
                ' separator is needed.
                If Strokes.Length > 1 Then
                    For Stroke As Integer = 0 To Strokes.Length - 1
                        If Not String.IsNullOrEmpty(Strokes(Stroke)) Then
                            ' A part with no comma, or with its comma in first place, is skipped,
                            ' so a one-point stroke is never loaded; this matches the getter,
                            ' which never writes one.
                            If Strokes(Stroke).IndexOf(PointSeparator) > 0 Then 'we have strokes
                                Dim Coords() As String = Split(Strokes(Stroke), PointSeparator)
                                Dim CurrentStroke As New ArrayList
                                ' The first part is always taken as the box. Its first pair sets
                                ' the upper-left corner and its second sets width and height as
                                ' differences, so "0000:0000,0240:0160" gives (0, 0, 240, 160);
                                ' any further pairs in it are ignored.
                                If Stroke = 0 Then
                                    For iCoord As Integer = 0 To Coords.Length - 1
                                        Dim CoordPair() As String = Split(Coords(iCoord), CoordinateSeparator)
                                        ' Val reads the leading number and gives 0 for text it
                                        ' cannot read, so "0120" becomes 120; a pair with no colon
                                        ' has no second element and throws.
                                        Dim CurPt As New Point(CInt(Val(CoordPair(0))), CInt(Val(CoordPair(1))))
                                        Select Case iCoord
                                            Case 0
                                                Me.SignatureBoxBoundary.X = CurPt.X
                                                Me.SignatureBoxBoundary.Y = CurPt.Y
                                            Case 1
                                                Me.SignatureBoxBoundary.Width = CurPt.X - Me.SignatureBoxBoundary.X
                                                Me.SignatureBoxBoundary.Height = CurPt.Y - Me.SignatureBoxBoundary.Y
                                        End Select
                                    Next iCoord
                                Else
                                    For iCoord As Integer = 0 To Coords.Length - 1
                                        Dim CoordPair() As String = Split(Coords(iCoord), CoordinateSeparator)
                                        Dim CurPt As New Point(CInt(Val(CoordPair(0))), CInt(Val(CoordPair(1))))
                                        CurrentStroke.Add(CurPt)
                                        Me.ReviseStrokeBoundary(CurPt)
                                    Next iCoord
                                    ' Strokes are stored as read, without scaling; the draw
                                    ' methods scale them from the box later.
                                    Me.WholeSignature.Add(CurrentStroke)
                                End If
                            End If
                        End If
                    Next Stroke
                End If
            End If
        End Set
    End Property

    Public Sub ReviseStrokeBoundary(ByVal CurPt As Point)
        ' IsEmpty is true only when X, Y, width and height are all zero, so a box started at (0,
        ' 0) still counts as empty and the next point restarts it.
        If Me.StrokeBoundary.IsEmpty Then
            Me.StrokeBoundary.X = CurPt.X
            Me.StrokeBoundary.Y = CurPt.Y
            Me.StrokeBoundary.Height = 0
            Me.StrokeBoundary.Width = 0
        Else
            ' The right and bottom edges are taken before X or Y can move, so moving the left or
            ' top edge adds the distance moved to the width or height and keeps the far edge
            ' fixed.
            Dim LowY As Integer = Me.StrokeBoundary.Y + Me.StrokeBoundary.Height
            Dim RightX As Integer = Me.StrokeBoundary.X + Me.StrokeBoundary.Width
            Dim BoolVar As Boolean = True

            If BoolVar = (CurPt.X < Me.StrokeBoundary.X) Then
                Me.StrokeBoundary.Width = Me.StrokeBoundary.Width + (Me.StrokeBoundary.X - CurPt.X)
                Me.StrokeBoundary.X = CurPt.X
            ElseIf BoolVar = (CurPt.X > RightX) Then
                Me.StrokeBoundary.Width = Me.StrokeBoundary.Width + (CurPt.X - RightX)
            End If

            BoolVar = True
            If BoolVar = (CurPt.Y < Me.StrokeBoundary.Y) Then
                Me.StrokeBoundary.Height = Me.StrokeBoundary.Height + (Me.StrokeBoundary.Y - CurPt.Y)
                Me.StrokeBoundary.Y = CurPt.Y
            ElseIf BoolVar = (CurPt.Y > LowY) Then
                Me.StrokeBoundary.Height = Me.StrokeBoundary.Height + (CurPt.Y - LowY)
            End If
        End If

    End Sub
    ''' <summary>
    ''' The box is reset too, so the next FragmentAdd captures the control's current size as the new
    ''' signature box.
    ''' </summary>
    Public Sub Clear()
        Me.WholeSignature.Clear()
        Me.Fragment.Clear()
        Me.StrokeBoundary = Nothing
        Me.SignatureBoxBoundary = Nothing
    End Sub

    Public Sub PaintSignature(ByVal g As Graphics, ByVal TargetDrawingBounds As Rectangle)
        'Passing Nothing as TargetDrawingBounds is acceptalble.
        Dim p As New Pen(Me.PenColor, Me.PenWidth)
        Dim vCtrlBoundary As Rectangle
        ' A target of Nothing or an empty target means the control's own area from
        ' GetCurrentBoxBoundary.
        If TargetDrawingBounds = Nothing OrElse TargetDrawingBounds.IsEmpty Then
            TargetDrawingBounds = Me.GetCurrentBoxBoundary()
        End If
        ' The frame is narrowed by the pen width so its right and bottom lines stay inside the
        ' target; with width 2, a 240-wide area gets a 238-wide frame.
        vCtrlBoundary = New Rectangle(TargetDrawingBounds.X, TargetDrawingBounds.Y, _
            TargetDrawingBounds.Width - Me.PenWidth, TargetDrawingBounds.Height - Me.PenWidth)
        g.DrawRectangle(p, vCtrlBoundary)

        ' Passing the caller's Graphics and this pen means DrawAllStrokes creates and disposes
        ' nothing itself; HowMany here works as the last index because DrawAllStrokes adds it to
        ' StartingAt.
        Me.DrawAllStrokes(0, Me.WholeSignature.Count - 1, g, p, TargetDrawingBounds)
        p.Dispose()
    End Sub

    ''' <summary>
    ''' Scales by the smaller of the width and height ratios so the signature keeps its shape,
    ''' anchored at the top-left corners. A 240x160 source at the origin and a target of (10, 10,
    ''' 120, 120) give ratios 0.5 and 0.75, so (100, 60) maps to (60, 40). The ByRef arguments are
    ''' only read. If both source dimensions are zero, the ratio is not finite and CInt throws.
    ''' </summary>
    Public Function ScaledPoint2(ByRef pPoint As Point, _
                                 ByRef pSrcBox As Rectangle, _
                                 ByRef pTarBox As Rectangle) As Point
        Dim Y As New Point
        Dim wRatio As Double = pTarBox.Width / pSrcBox.Width
        Dim hRatio As Double = pTarBox.Height / pSrcBox.Height
        Dim nRatio As Double = CDbl(IIf(wRatio > hRatio, hRatio, wRatio))
        Y.X = CInt(((pPoint.X - pSrcBox.X) * (nRatio)) + pTarBox.X)
        Y.Y = CInt(((pPoint.Y - pSrcBox.Y) * (nRatio)) + pTarBox.Y)

        Return Y
    End Function

    ''' <summary>
    ''' Draws a segment from each point to the next, starting at StartingAt.
    ''' </summary>
    Public Sub DrawStrokes(ByVal StrokeList As ArrayList, ByVal StartingAt As Integer, _
                           ByVal HowMany As Integer, _
                           ByVal g As Graphics, ByVal p As Pen, _
                           ByVal pTargetBounds As Rectangle)
        'Normally, when called from PaintSignature, g & p are passed in 
        'and are not Nothing. When DrawStrokes is called directly by 
        'The UserControl, g and p are Nothing.
        Dim GraphicsNeedsDisposal As Boolean = (g Is Nothing)
        Dim PenNeedsDisposal As Boolean = (p Is Nothing)
        Dim Ending As Integer = HowMany + StartingAt
        ' Ending is capped at two below the count so that index + 1 stays in range: a five-point
        ' stroke asked for five draws segments 0 to 3, and a list of one point or none draws
        ' nothing.
        If Ending > (StrokeList.Count - 2) Then Ending = StrokeList.Count - 2
        ' A Graphics is created from the control only when none was passed, and it is disposed at
        ' the end; this needs the control to still be attached.
        If GraphicsNeedsDisposal Then g = Me._CtrlRef.CreateGraphics
        If PenNeedsDisposal Then p = New Pen(Me.PenColor, Me.PenWidth)
        Dim Point1 As Point
        Dim Point2 As Point
        For index As Integer = StartingAt To Ending
            Point1 = CType(StrokeList(index), Point)
            Point2 = CType(StrokeList(index + 1), Point)
            ' Without a target, the stored coordinates are drawn as they are, in the signature
            ' box's space.
            If Not pTargetBounds = Nothing Then
                Point1 = Me.ScaledPoint2(Point1, Me.SignatureBoxBoundary, pTargetBounds)
                Point2 = Me.ScaledPoint2(Point2, Me.SignatureBoxBoundary, pTargetBounds)
            End If
            g.DrawLine(p, Point1.X, Point1.Y, Point2.X, Point2.Y)
        Next
        If GraphicsNeedsDisposal Then g.Dispose()
        If PenNeedsDisposal Then p.Dispose()
    End Sub
    Public Sub DrawAllStrokes(ByVal StartingAt As Integer, _
                              ByVal HowMany As Integer, _
                              ByVal g As Graphics, _
                              ByVal p As Pen, _
                              ByVal TargetDrawingBounds As Rectangle)
        'Normally, when called from PaintSignature, g & p are passed in 
        'and are not Nothing. When called directly by
        'the UserControl, g and p are Nothing.
        If Not Me.WholeSignature.Count = 0 Then
            Dim GraphicsNeedsDisposal As Boolean = (g Is Nothing)
            Dim PenNeedsDisposal As Boolean = (p Is Nothing)
            Dim Ending As Integer = HowMany + StartingAt
            ' Ending is StartingAt plus HowMany, capped at the last stroke.
            If Ending > Me.WholeSignature.Count - 1 Then Ending = Me.WholeSignature.Count - 1
            ' One Graphics and one pen serve every stroke, so DrawStrokes receives them and
            ' disposes nothing itself.
            If GraphicsNeedsDisposal Then g = Me._CtrlRef.CreateGraphics
            If PenNeedsDisposal Then p = New Pen(Me.PenColor, Me.PenWidth)
            ' A target of Nothing defaults to the control's area, so strokes are scaled to the
            ' control whenever one is attached.
            If TargetDrawingBounds = Nothing Then TargetDrawingBounds = Me.GetCurrentBoxBoundary()
            For index As Integer = StartingAt To Ending
                DrawStrokes(CType(Me.WholeSignature(index), ArrayList), _
                    0, CType(Me.WholeSignature(index), ArrayList).Count, _
                     g, p, TargetDrawingBounds)
            Next
            If GraphicsNeedsDisposal Then g.Dispose()
            If PenNeedsDisposal Then p.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Returns the strokes of the first signature element whose fldname child matches FldName
    ''' exactly, case included; a parse error or no match returns an empty string.
    ''' </summary>
    Public Shared Function FindSignatureStrokesInXml(ByVal XmlText As String, ByVal FldName As String) As String
        '''<summary>Looks through a drarador xml piece like:
        '''<signature>
        '''<fldname>SIGNUP</fldname>
        '''<strokes>0003:0096:0118:0077,0011:0045:0103:0111/</strokes>
        '''</signature>
        '''<signature>
        '''<fldname>SIGNLO</fldname>
        '''<strokes>0003:0096:0118:0077,0011:0045:0103:0111/</strokes>
        '''</signature>
        '''</summary>
        Dim X As String = ""
        Try
            Dim xd As New XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities.
            xd.XmlResolver = Nothing
            xd.LoadXml(XmlText)
            Dim xnl As XmlNodeList = xd.SelectNodes("//signature/strokes")
            Dim Found As Boolean = False
            For Each xn As XmlNode In xnl
                ' Found is never reset, but the loop exits as soon as it is set, so only the
                ' matching signature's strokes are returned.
                For Each fn As XmlNode In xn.ParentNode.SelectNodes("fldname")
                    If fn.InnerText = FldName Then Found = True
                Next
                If Found Then
                    ' InnerXml keeps the content as XML text, so a character such as & comes back
                    ' escaped, not decoded.
                    X = xn.InnerXml
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        Return X
    End Function


#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Do not call Dispose(disposing As Boolean) from a Finalize method!!!!
        If Not Me.disposedValue Then
            ' Only the reference to the control is dropped; the control itself is not disposed,
            ' since it was passed in rather than created here.
            Me._CtrlRef = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
