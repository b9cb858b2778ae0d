Namespace TeltaLio
Public Class dlgInputBox
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the keyboard state captured in New before the panel is forced off; Deactivate puts
    ''' this state back, so the rest of the program sees the keyboard as it was before the dialog
    ''' opened.
    ''' </summary>
    Public OldInputPanelEnabled As Boolean
    Public ReaderFormEventHandler As System.EventHandler = Nothing
    ''' <summary>
    ''' Holds whether the keyboard was on when the dialog last lost focus, so Activated can restore
    ''' it; New sets it from the panel after disabling it, so it starts False.
    ''' </summary>
    Public SoftKeyboardActive As Boolean = False

    ''' <summary>
    ''' KeyPreview is True, so Return and Escape reach the form before the text box and act like the
    ''' two buttons.
    ''' </summary>
    Private Sub dlgInputBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode

            '-- The trigger key simulates a keystroke
            Case Keys.Return
                btnInputBoxOk_Click(sender, e)
            Case Keys.Escape
                btnInputBoxCancel_Click(sender, e)
        End Select
    End Sub

    Private Sub dlgInputBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The scanner is stopped before DeviceID and the handler change, then restarted so reads
        ' go to MyReader_ReadNotify.
        If DraraDor.SymbolDevice.Scanner.Enabled Then
            '-- Stop the readers default read
            DraraDor.SymbolDevice.Scanner.StopRead()
            '-- Set the Reader DeviceID
            DraraDor.SymbolDevice.Scanner.DeviceID = gv.DeviceID
            '-- Initialize the read notify handler
            ReaderFormEventHandler = New System.EventHandler(AddressOf MyReader_ReadNotify)
            DraraDor.SymbolDevice.Scanner.MyEventHandler = ReaderFormEventHandler
            '-- Start the reader 
            DraraDor.SymbolDevice.Scanner.StartRead()
        End If



        txtInput.Focus()
    End Sub

    Private Sub dlgInputBox_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ' Restores the keyboard state saved by the last Deactivate.
        If SoftKeyboardActive <> InputPanel1.Enabled Then
            InputPanel1.Enabled = SoftKeyboardActive
        End If

        ' Re-installs this form's handler and restarts reading on every activation, because
        ' Deactivate stopped the reader.
        If DraraDor.SymbolDevice.Scanner.Enabled Then
            '-- Reset the read notify handler
            DraraDor.SymbolDevice.Scanner.StopRead()
            DraraDor.SymbolDevice.Scanner.MyEventHandler = ReaderFormEventHandler
            DraraDor.SymbolDevice.Scanner.StartRead()
        End If


        txtInput.Focus()
    End Sub

    Private Sub dlgInputBox_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        ' Saves the state first, because the next lines may change the panel to the value captured
        ' in New.
        SoftKeyboardActive = InputPanel1.Enabled
        '-- Stop the reader
        DraraDor.SymbolDevice.Scanner.StopRead()

        If InputPanel1.Enabled <> OldInputPanelEnabled Then
            InputPanel1.Enabled = OldInputPanelEnabled
        End If
    End Sub
    Private Sub btnInputBoxOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInputBoxOk.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnInputBoxCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInputBoxCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' StartRead is issued again only after a SUCCESS result; any other result leaves no new read
    ''' requested here.
    ''' </summary>
    Private Sub MyReader_ReadNotify(ByVal sender As Object, ByVal e As System.EventArgs)

        '-- Get the Reader Data
        Dim TheReaderData As Symbol.Barcode.ReaderData = DraraDor.SymbolDevice.Scanner.MyReaderData

        '-- Check the data is GOOD
        If TheReaderData.Result = Symbol.Results.SUCCESS Then
            '-- Display/Activate the data
            xHandleReaderData(TheReaderData.Text)

            '-- Request another ReadNotify
            DraraDor.SymbolDevice.Scanner.StartRead()
        End If


    End Sub

    ''' <summary>
    ''' The scanned text replaces the whole box, so typed text is lost, and the dialog closes with
    ''' OK just as the OK button would.
    ''' </summary>
    Private Sub xHandleReaderData(ByVal TheReaderData As String)

        txtInput.Text = TheReaderData
        Main.MakeBeep(GlobalVars.BeepType.ScanAccepted)
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub


    ''' <summary>
    ''' Clearing the scanner's handler stops later reads from reaching this closed form.
    ''' </summary>
    Private Sub dlgInputBox_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        '-- Stop the reader
        DraraDor.SymbolDevice.Scanner.StopRead()
        '-- Dispose of the Read Notify handler
        ReaderFormEventHandler = Nothing
        DraraDor.SymbolDevice.Scanner.MyEventHandler = Nothing
    End Sub

    ''' <summary>
    ''' When the keyboard appears, focus moves to the text box so taps on the keyboard type into it.
    ''' </summary>
    Private Sub InputPanel1_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanel1.EnabledChanged
        If InputPanel1.Enabled = True Then
            txtInput.Focus()
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        ' The state must be read before the designer code turns the panel on and the lines below
        ' disable it, or the value restored on Deactivate would not be the keyboard's own.
        OldInputPanelEnabled = New Microsoft.WindowsCE.Forms.InputPanel().Enabled

        '-- Applies to all platforms 
        '-- This call is required by the Windows Form Designer.

        InitializeComponent()
        InputPanel1.Enabled = False
        SoftKeyboardActive = InputPanel1.Enabled

        '-- Add any initialization after the InitializeComponent() call.
    End Sub

End Class
End Namespace
