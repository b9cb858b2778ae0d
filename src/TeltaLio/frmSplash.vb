Namespace TeltaLio
''' <summary>
''' Splash form: SetOrientation lays out the designer-created controls again each time the form
''' loads or is activated, so the layout follows the current screen size and orientation.
''' </summary>
Public Class frmsplash
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Runs on every activation, not only the first, so returning to the splash after a screen
    ''' rotation lays the controls out again for the new shape.
    ''' </summary>
    Private Sub frmsplash_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        SetOrientation()
    End Sub
    Private Sub frmsplash_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetOrientation()
    End Sub
    Public Sub SetOrientation()
        Dim availableBounds As Rectangle
        Dim margin As Integer = 5
        Dim x As Integer, xStart As Integer, width As Integer, hInputPanel As Integer
        Dim cnEditButtonHeight As Integer

        hInputPanel = SystemInformation.MenuHeight

        Me.Bounds = Main.PanelBounds(Me, Nothing)
        Dim rect As Rectangle = Me.ClientRectangle
        cnEditButtonHeight = SystemInformation.MenuHeight

        If LCase(Symbol.Win32.PlatformType) = "pocketpc" Then
            availableBounds = New Rectangle(rect.X, rect.Y, rect.Width, rect.Height)
        Else 'smartphone
            ' On non-PocketPC platforms the usable area starts one menu height lower and loses two
            ' menu heights in total. With a menu height of 26, a client height of 320 gives a top
            ' of 26 and a height of 268.
            availableBounds = New Rectangle(rect.X, rect.Y + cnEditButtonHeight, rect.Width, rect.Height - cnEditButtonHeight - hInputPanel)   'just leave room for the edit button
        End If

        ' Portrait screens get a 20-pixel progress bar and landscape screens a 10-pixel one, which
        ' leaves more vertical space in landscape. The licence label is 32 pixels high either way.
        If availableBounds.Height > availableBounds.Width Then
            lbLicense.Height = 32
            ProgressBar1.Height = 20
        Else
            lbLicense.Height = 32
            ProgressBar1.Height = 10
        End If

        ' Centres the logo horizontally at the top of the usable area. With a width of 240 and the
        ' 176-pixel logo, x is (240-176)/2 = 32.
        pbLogo.Location = New Point((availableBounds.Width - pbLogo.Width) / 2, availableBounds.Top)
        width = availableBounds.Width - margin - margin
        xStart = margin
        x = availableBounds.Width - margin

        lbNumScanned.Bounds = New Rectangle(xStart, pbLogo.Bottom + 1, width, lbNumScanned.Height)
        lbLicense.Bounds = New Rectangle(xStart, lbNumScanned.Bottom + 1, width, lbLicense.Height)
        ' The progress bar is pinned to the bottom of the usable area, while the labels above are
        ' stacked downward from the logo with 1-pixel gaps.
        ProgressBar1.Bounds = New Rectangle(xStart, availableBounds.Bottom - margin - ProgressBar1.Height - 1, width, ProgressBar1.Height)
        ' The send-status label fills whatever height remains between the licence label and the
        ' progress bar, less a 1-pixel gap on each side.
        lbSendStatus.Bounds = New Rectangle(xStart, lbLicense.Bottom + 1, width, ProgressBar1.Top - lbLicense.Bottom - 2)

        Me.Refresh()
    End Sub
End Class
End Namespace
