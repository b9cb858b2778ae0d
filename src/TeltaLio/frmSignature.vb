Namespace TeltaLio
Public Class frmSignature
    ''' <summary>
    ''' Assigned in the constructor after InitializeComponent, so the Resize handler checks it for
    ''' Nothing in case the event is raised before it exists.
    ''' </summary>
    Private _Signature As SignatureClass

    Public ReadOnly Property StrokeCount() As Integer
        Get
            Return _Signature.StrokeCount
        End Get
    End Property

    Public Property Signature() As String
        Get
            Return _Signature.Signature
        End Get
        Set(ByVal newValue As String)
            _Signature.Signature = newValue
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' The form passes itself, after its controls are created.
        _Signature = New SignatureClass(Me)
        ' Host difference: the device resizes the form to full screen as it shows, and that Resize
        ' sets the box the pen may write in; the desktop may show it at its own size with no Resize.
        _Signature.Resize()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        _Signature.Clear()
        ' Invalidate forces a repaint, so the Paint handler redraws through PaintSignature without
        ' the cleared strokes.
        Invalidate()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' With no strokes, the signature is cleared before returning; the dialog still closes with
        ' OK either way.
        If _Signature.StrokeCount = 0 Then
            _Signature.Clear()
        End If
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub


    Private Sub frmSignature_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' A stroke starts only when the pen goes down inside the box; otherwise Fragment stays
        ' empty and the move and up handlers ignore the pen.
        If _Signature.m_CurrentBoxBoundary.Contains(e.X, e.Y) Then
            _Signature.FragmentClear()
            _Signature.FragmentAdd(New Point(e.X, e.Y))
        End If
    End Sub

    Private Sub frmSignature_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Dim r As Rectangle
        If _Signature.Fragment.Count > 0 Then
            _Signature.FragmentAdd(New Point(e.X, e.Y))
            ' Only the newest segment is drawn: Count - 2 is the point before the one just added,
            ' so with 3 points it starts at index 1.
            _Signature.DrawStrokes(_Signature.Fragment, _Signature.Fragment.Count - 2, 1, Nothing, Nothing, r)
        End If
    End Sub

    Private Sub frmSignature_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Dim r As Rectangle
        If _Signature.Fragment.Count > 0 Then
            _Signature.FragmentAdd(New Point(e.X, e.Y))
            _Signature.DrawStrokes(_Signature.Fragment, _Signature.Fragment.Count() - 2, 1, Nothing, Nothing, r)
            ' The finished fragment is kept and replaced by a new list, so further moves are
            ' ignored until the next MouseDown.
            _Signature.WholeSignature.Add(_Signature.Fragment)
            _Signature.Fragment = New ArrayList
        End If
    End Sub

    Private Sub frmSignature_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim r As Rectangle
        ' r is passed as an empty Rectangle.
        _Signature.PaintSignature(e.Graphics, r)
    End Sub

    Private Sub frmSignature_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If _Signature IsNot Nothing Then
            _Signature.Resize()
        End If
    End Sub

End Class
End Namespace
