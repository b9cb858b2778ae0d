' Stand-in for Microsoft.WindowsCE.Forms (the Compact Framework's soft input panel, InputPanel),
' which no registry serves. Written from the program's calls only. As on the device there is one
' soft input panel: every InputPanel shows the same Enabled state, and a change raises
' EnabledChanged on each live InputPanel. Shown, it covers the bottom 80 pixels of the primary
' screen's working area (240 wide).
Imports System.ComponentModel
Imports System.Drawing

Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Inherits Component

        Private Const PanelWidth As Integer = 240
        Private Const PanelHeight As Integer = 80

        Private Shared ReadOnly Panels As New List(Of WeakReference)
        Private Shared SipEnabled As Boolean

        Public Event EnabledChanged As EventHandler

        Public Sub New()
            SyncLock Panels
                Panels.Add(New WeakReference(Me))
            End SyncLock
        End Sub

        Public Sub New(ByVal container As IContainer)
            Me.New()
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>Whether the soft input panel is shown.</summary>
        Public Property Enabled() As Boolean
            Get
                Return SipEnabled
            End Get
            Set(ByVal value As Boolean)
                If value = SipEnabled Then Return
                SipEnabled = value
                Dim live As New List(Of InputPanel)
                SyncLock Panels
                    For i As Integer = Panels.Count - 1 To 0 Step -1
                        Dim p As InputPanel = TryCast(Panels(i).Target, InputPanel)
                        If p Is Nothing Then Panels.RemoveAt(i) Else live.Insert(0, p)
                    Next
                End SyncLock
                For Each p As InputPanel In live
                    p.OnEnabledChanged(EventArgs.Empty)
                Next
            End Set
        End Property

        ''' <summary>Where the panel is; zero height while it is hidden.</summary>
        Public ReadOnly Property Bounds() As Rectangle
            Get
                Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
                Dim h As Integer = If(SipEnabled, PanelHeight, 0)
                Return New Rectangle(wa.X, wa.Bottom - h, PanelWidth, h)
            End Get
        End Property

        ''' <summary>The working area not covered by the panel.</summary>
        Public ReadOnly Property VisibleDesktop() As Rectangle
            Get
                Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
                Return New Rectangle(wa.X, wa.Y, wa.Width, wa.Height - Bounds.Height)
            End Get
        End Property

        Protected Overridable Sub OnEnabledChanged(ByVal e As EventArgs)
            RaiseEvent EnabledChanged(Me, e)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            SyncLock Panels
                For i As Integer = Panels.Count - 1 To 0 Step -1
                    Dim t As Object = Panels(i).Target
                    If t Is Nothing OrElse t Is Me Then Panels.RemoveAt(i)
                Next
            End SyncLock
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
