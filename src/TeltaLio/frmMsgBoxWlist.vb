Imports QUARITRA.Resources
Imports QUARITRA.Symbol_tools.StandardForms
Imports QUARITRA.Utility_Functions
Namespace TeltaLio
Public Class frmMsgBoxWlist

    Public Enum ExitType
        ByClick
        ByPowerOff
    End Enum

    Dim DesiredBounds As New System.Drawing.Rectangle()
    Private WithEvents PowerStatus As New PowerHandler
    ''' <summary>
    ''' Starts at ByPowerOff and only the button and key answers change it to ByClick, so the caller
    ''' can tell a power-state close from a user answer.
    ''' </summary>
    Public HowExited As ExitType = ExitType.ByPowerOff

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal CallingForm As Form, ByVal Msg As String, ByVal mTitle As String)
        Me.New()

        DesiredBounds = New System.Drawing.Rectangle( _
            CallingForm.Bounds.X, _
            CallingForm.Bounds.Y, _
            CallingForm.Bounds.Width, _
            CallingForm.Bounds.Height)
        ' Shrinks every side by 20 pixels; a caller at (0,0) sized 240x294 gives this form (20,20)
        ' sized 200x254.
        DesiredBounds.Inflate(-20, -20)
        ' Desktop WinForms places a form at a default location unless it is told to keep its own.
        Me.StartPosition = FormStartPosition.Manual
        Me.Bounds = DesiredBounds
        ' Insets the panel by 2 pixels so the form's ActiveBorder back colour shows as a frame
        ' around it.
        Me.Panel_All.Bounds = New System.Drawing.Rectangle( _
        2, 2, Me.Bounds.Width - 4, Me.Bounds.Height - 4)

        Me.TextBox1.Text = Msg

        ' Only Nothing falls back to the product name and version; an empty string is kept as the
        ' title.
        If mTitle Is Nothing Then
            mTitle = "Bar|Scan®-" & Main.BsVersion()
        End If
        Me.Text = mTitle
        Me.btnTitle.Text = mTitle
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.btnOk.Focus()

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        HowExited = ExitType.ByClick
        Me.DialogResult = Windows.Forms.DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HowExited = ExitType.ByClick
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.Close()
    End Sub

    Private Sub frmMsgBoxWlist_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Pairs with Connect in Load so power events stop reaching this form once it closes.
        PowerStatus.Disconnect()
    End Sub

    Private Sub frmMsgBoxWlist_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Select Case e.KeyCode
            Case Keys.Y
                HowExited = ExitType.ByClick
                Me.DialogResult = Windows.Forms.DialogResult.Yes
                Me.Close()
            Case Keys.N, Keys.Escape
                HowExited = ExitType.ByClick
                Me.DialogResult = Windows.Forms.DialogResult.No
                Me.Close()
            ' Enter sets only the answer and does not call Close; it gives No only when the No
            ' button has focus, and Yes from any other focus, the text box included.
            Case Keys.Enter
                HowExited = ExitType.ByClick
                If Me.btnCancel.Focused Then
                    Me.DialogResult = Windows.Forms.DialogResult.No
                Else
                    Me.DialogResult = Windows.Forms.DialogResult.Yes
                End If
        End Select

    End Sub

    Private Sub frmMsgBoxWlist_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PowerStatus.Connect()
    End Sub

    Public Delegate Sub ThreadSafeInvoke()

    ''' <summary>
    ''' Power events can arrive off the UI thread, so Close is marshalled through Invoke; HowExited
    ''' keeps its ByPowerOff default.
    ''' </summary>
    Private Sub PowerStatus_OnPowerAll(ByVal sender As Object, ByVal e As PowerEventArgs) Handles PowerStatus.OnPowerAll
        If Me.InvokeRequired Then
            Me.Invoke(New ThreadSafeInvoke(AddressOf Me.Close))
        Else
            Me.Close()
        End If
    End Sub

End Class
End Namespace
