Namespace TeltaLio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The two DataViews are disposed before the DataSet and DataTable they read from. Each
        ' disposed object is set to Nothing so the Is Nothing checks skip it on a later call.
        If disposing Then
            If Not dvTagView Is Nothing Then
                dvTagView.Dispose()
                dvTagView = Nothing
            End If

            If Not dvTakeView Is Nothing Then
                dvTakeView.Dispose()
                dvTakeView = Nothing
            End If

            If Not dsInput Is Nothing Then
                ' Clear empties the rows of every table in the DataSet before it is disposed.
                dsInput.Clear()
                dsInput.Dispose()
                dsInput = Nothing
            End If

            If Not dtInput Is Nothing Then
                dtInput.Clear()
                dtInput.Dispose()
                dtInput = Nothing
            End If

            If Not DatePopup Is Nothing Then
                DatePopup.Dispose()
                DatePopup = Nothing
            End If

            ' Only the reference is dropped here. Nothing in this method detaches the handler from
            ' an event it may have been added to.
            If Not ReaderFormEventHandler Is Nothing Then
                ReaderFormEventHandler = Nothing
            End If

            ' Both menus are emptied of their items before the menus themselves are disposed.
            mnuPopup.MenuItems.Clear()
            mnuInput.MenuItems.Clear()

            mnuPopup.Dispose()
            mnuInput.Dispose()
            grdInput.Dispose()
            grdInput = Nothing
            grdLookup.Dispose()
            grdLookup = Nothing
            TextBox1.Dispose()
            TextBox1 = Nothing
            InpPanelInput.Dispose()
            InpPanelInput = Nothing
        End If

        ' The designer's components container is disposed after the controls above, and the base
        ' Form is disposed last.
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInput3))
        Me.mnuInputCancel = New System.Windows.Forms.MenuItem
        Me.mnuInputSave = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsLabelReplacement = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsValidation = New System.Windows.Forms.MenuItem
        Me.mnuInputTools = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsReset = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsResetDefaults = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsResetBlanks = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsSeperator1 = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsSeperator2 = New System.Windows.Forms.MenuItem
        Me.mnuInputToolsPrevAssetSummary = New System.Windows.Forms.MenuItem
        Me.mnuInput = New System.Windows.Forms.MainMenu
        Me.mnuInputFont = New System.Windows.Forms.MenuItem
        Me.mnuInputFont14 = New System.Windows.Forms.MenuItem
        Me.mnuInputFont12 = New System.Windows.Forms.MenuItem
        Me.mnuInputFont10 = New System.Windows.Forms.MenuItem
        Me.mnuInputFont8 = New System.Windows.Forms.MenuItem
        Me.mnuInputFont6 = New System.Windows.Forms.MenuItem
        Me.InpPanelInput = New Microsoft.WindowsCE.Forms.InputPanel
        Me.mnuPopup = New System.Windows.Forms.ContextMenu
        Me.mnuPopupYes = New System.Windows.Forms.MenuItem
        Me.mnuPopupNo = New System.Windows.Forms.MenuItem
        Me.mnuPopupCancel = New System.Windows.Forms.MenuItem
        Me.mnuPopupSort = New System.Windows.Forms.MenuItem
        Me.grdInput = New DataGridExposed
        Me.mnuInputPopup = New System.Windows.Forms.ContextMenu
        Me.mnuInputPopupEdit = New System.Windows.Forms.MenuItem
        Me.mnuInputPopupLookup = New System.Windows.Forms.MenuItem
        Me.mnuInputPopupSignature = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuInputPopupClear = New System.Windows.Forms.MenuItem
        Me.lbTagTake = New System.Windows.Forms.Label
        Me.grdLookup = New DataGridExposed
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.txtGrdLookupSearchBuffer = New System.Windows.Forms.TextBox
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'mnuInputCancel
        '
        Me.mnuInputCancel.Text = "&Cancel"
        '
        'mnuInputSave
        '
        Me.mnuInputSave.Text = "&Save"
        '
        'mnuInputToolsLabelReplacement
        '
        Me.mnuInputToolsLabelReplacement.Text = "Label &Replacement..."
        '
        'mnuInputToolsValidation
        '
        Me.mnuInputToolsValidation.Text = "&Validate"
        '
        'mnuInputTools
        '
        Me.mnuInputTools.MenuItems.Add(Me.mnuInputToolsLabelReplacement)
        Me.mnuInputTools.MenuItems.Add(Me.mnuInputToolsReset)
        Me.mnuInputTools.MenuItems.Add(Me.mnuInputToolsSeperator1)
        Me.mnuInputTools.MenuItems.Add(Me.mnuInputToolsPrevAssetSummary)
        Me.mnuInputTools.MenuItems.Add(Me.mnuInputToolsSeperator2)
        Me.mnuInputTools.MenuItems.Add(Me.mnuInputToolsValidation)
        Me.mnuInputTools.Text = "&Tools"
        '
        'mnuInputToolsReset
        '
        Me.mnuInputToolsReset.MenuItems.Add(Me.mnuInputToolsResetDefaults)
        Me.mnuInputToolsReset.MenuItems.Add(Me.mnuInputToolsResetBlanks)
        Me.mnuInputToolsReset.Text = "Reset"
        '
        'mnuInputToolsResetDefaults
        '
        Me.mnuInputToolsResetDefaults.Text = "To &Defaults..."
        '
        'mnuInputToolsResetBlanks
        '
        Me.mnuInputToolsResetBlanks.Text = "To &Blanks..."
        '
        'mnuInputToolsSeperator1
        '
        Me.mnuInputToolsSeperator1.Text = "-"
        '
        'mnuInputToolsSeperator2
        '
        Me.mnuInputToolsSeperator2.Text = "-"
        '
        'mnuInputToolsPrevAssetSummary
        '
        Me.mnuInputToolsPrevAssetSummary.Text = "&Previous Asset Summary"
        '
        'mnuInput
        '
        Me.mnuInput.MenuItems.Add(Me.mnuInputSave)
        Me.mnuInput.MenuItems.Add(Me.mnuInputCancel)
        Me.mnuInput.MenuItems.Add(Me.mnuInputTools)
        Me.mnuInput.MenuItems.Add(Me.mnuInputFont)
        '
        'mnuInputFont
        '
        Me.mnuInputFont.MenuItems.Add(Me.mnuInputFont14)
        Me.mnuInputFont.MenuItems.Add(Me.mnuInputFont12)
        Me.mnuInputFont.MenuItems.Add(Me.mnuInputFont10)
        Me.mnuInputFont.MenuItems.Add(Me.mnuInputFont8)
        Me.mnuInputFont.MenuItems.Add(Me.mnuInputFont6)
        Me.mnuInputFont.Text = "&Font"
        '
        'mnuInputFont14
        '
        Me.mnuInputFont14.Text = "14"
        '
        'mnuInputFont12
        '
        Me.mnuInputFont12.Text = "12"
        '
        'mnuInputFont10
        '
        Me.mnuInputFont10.Text = "10"
        '
        'mnuInputFont8
        '
        Me.mnuInputFont8.Checked = True
        Me.mnuInputFont8.Text = "8"
        '
        'mnuInputFont6
        '
        Me.mnuInputFont6.Text = "6"
        '
        'mnuPopup
        '
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupYes)
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupNo)
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupCancel)
        Me.mnuPopup.MenuItems.Add(Me.mnuPopupSort)
        '
        'mnuPopupYes
        '
        Me.mnuPopupYes.Text = "&Yes"
        '
        'mnuPopupNo
        '
        Me.mnuPopupNo.Text = "&No"
        '
        'mnuPopupCancel
        '
        Me.mnuPopupCancel.Text = "&Cancel"
        '
        'mnuPopupSort
        '
        Me.mnuPopupSort.Text = "&Sort"
        '
        'grdInput
        '
        Me.grdInput.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.grdInput.ContextMenu = Me.mnuInputPopup
        Me.grdInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdInput.Location = New System.Drawing.Point(0, 24)
        Me.grdInput.Name = "grdInput"
        Me.grdInput.Size = New System.Drawing.Size(240, 244)
        Me.grdInput.TabIndex = 14
        '
        'mnuInputPopup
        '
        Me.mnuInputPopup.MenuItems.Add(Me.mnuInputPopupEdit)
        Me.mnuInputPopup.MenuItems.Add(Me.mnuInputPopupLookup)
        Me.mnuInputPopup.MenuItems.Add(Me.mnuInputPopupSignature)
        Me.mnuInputPopup.MenuItems.Add(Me.MenuItem2)
        Me.mnuInputPopup.MenuItems.Add(Me.mnuInputPopupClear)
        '
        'mnuInputPopupEdit
        '
        Me.mnuInputPopupEdit.Text = "&Edit"
        '
        'mnuInputPopupLookup
        '
        Me.mnuInputPopupLookup.Text = "&Lookup"
        '
        'mnuInputPopupSignature
        '
        Me.mnuInputPopupSignature.Text = "&Signature"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "-"
        '
        'mnuInputPopupClear
        '
        Me.mnuInputPopupClear.Text = "&Clear"
        '
        'lbTagTake
        '
        Me.lbTagTake.BackColor = System.Drawing.Color.White
        Me.lbTagTake.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbTagTake.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lbTagTake.Location = New System.Drawing.Point(0, 0)
        Me.lbTagTake.Name = "lbTagTake"
        Me.lbTagTake.Size = New System.Drawing.Size(240, 24)
        Me.lbTagTake.Text = "Tag (1)"
        Me.lbTagTake.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'grdLookup
        '
        Me.grdLookup.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.grdLookup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdLookup.Location = New System.Drawing.Point(0, 0)
        Me.grdLookup.Name = "grdLookup"
        Me.grdLookup.Size = New System.Drawing.Size(240, 268)
        Me.grdLookup.TabIndex = 13
        Me.grdLookup.Visible = False
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.TextBox1.Location = New System.Drawing.Point(45, 93)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(96, 23)
        Me.TextBox1.TabIndex = 16
        Me.TextBox1.Text = "BsTextBox1"
        Me.TextBox1.Visible = False
        '
        'txtGrdLookupSearchBuffer
        '
        Me.txtGrdLookupSearchBuffer.Location = New System.Drawing.Point(45, 137)
        Me.txtGrdLookupSearchBuffer.Name = "txtGrdLookupSearchBuffer"
        Me.txtGrdLookupSearchBuffer.ReadOnly = True
        Me.txtGrdLookupSearchBuffer.Size = New System.Drawing.Size(61, 21)
        Me.txtGrdLookupSearchBuffer.TabIndex = 18
        Me.txtGrdLookupSearchBuffer.Visible = False
        Me.txtGrdLookupSearchBuffer.WordWrap = False
        '
        'frmInput3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.txtGrdLookupSearchBuffer)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.grdInput)
        Me.Controls.Add(Me.lbTagTake)
        Me.Controls.Add(Me.grdLookup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mnuInput
        Me.MinimizeBox = False
        Me.Name = "frmInput3"
        Me.Text = "Bar|Scan"
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' WithEvents lets event handlers bind to these controls and menu items with Handles clauses.
    ''' InitializeComponent assigns them all, and Dispose releases the menus, grids, text box and
    ''' input panel by hand.
    ''' </summary>
    Friend WithEvents mnuInputCancel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputToolsLabelReplacement As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputToolsValidation As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputTools As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputToolsReset As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputToolsSeperator1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputToolsSeperator2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputToolsPrevAssetSummary As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInput As System.Windows.Forms.MainMenu
    Friend WithEvents mnuInputFont As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputFont14 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputFont12 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputFont10 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputFont8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputFont6 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopup As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuPopupYes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupNo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupCancel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupSort As System.Windows.Forms.MenuItem
    Friend WithEvents grdInput As DataGridExposed
    Friend WithEvents grdLookup As DataGridExposed
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents mnuInputToolsResetDefaults As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputToolsResetBlanks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputPopup As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuInputPopupEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputPopupClear As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInputPopupLookup As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents mnuInputPopupSignature As System.Windows.Forms.MenuItem

    Private IsFirstTagOrTakeAfterLaunch As Boolean
    Private v2BindingList As vBindingList
    Private PowerHistory As System.Collections.ArrayList
    ''' <summary>
    ''' The Integer fields hold the native handles returned by CreateEvent, CreateMsgQueue and
    ''' RequestPowerNotifications, and m_th holds a Thread. RequestPowerNotificationHandle is the
    ''' value that StopPowerNotifications needs to end the notifications.
    ''' </summary>
    Private m_evtQuit As Integer, m_th As System.Threading.Thread, m_hQueue As Integer, RequestPowerNotificationHandle As Integer

#Region " Declarations "
    Public ExitMethod As GlobalVars.ExitSource
    Public ID As Integer
    Public dsInput As System.Data.DataSet
    Public dtInput As System.Data.DataTable
    ''' <summary>
    ''' Two views over the input data, one for the tag mode and one for the take mode. Dispose
    ''' releases them before the dataset.
    ''' </summary>
    Public dvTagView As System.Data.DataView
    Public dvTakeView As System.Data.DataView
#End Region

    Public ReaderFormEventHandler As EventHandler
    Public DefaultTagTakeValue As GlobalVars.TagOrTakeType
    Public grdEditRow As Integer
    Public PleaseShowPopup As Boolean
    Public OriginalGrdInputHeight As Integer, RowBeingEdited As Integer
    ''' <summary>
    ''' These keep the most recent HitTestInfo for each grid, so later code can tell which cell or
    ''' row was hit last.
    ''' </summary>
    Public grdLookupLastHitTest As DataGrid.HitTestInfo
    Public grdInputLastHitTest As DataGrid.HitTestInfo
    Public grdLookupIgnoreMouse As Boolean
    Public grdLookupButtonPress As Boolean
    Dim grdLookupIniExpr As String
    Public YncValue As Microsoft.VisualBasic.MsgBoxResult
    Public grdLookupRestoreInpPanelOnExit As Boolean
    Public AssetNoToReplace As String
    Public OnNewRow As Boolean
    Public dlgYncTextIfScanned As String
    Public grdLookupLastCol As Integer
    '------------------------------------------------------------
    ' Popup of DateTime picker
    '------------------------------------------------------------
    Public EnterKeyDnTime As Integer
    Public EnterKeyUpTime As Integer
    Public MouseDnTime As Integer
    Public MouseUptime As Integer
    Public LastMouseDn As System.Drawing.Point
    Public TicksForPopup As Integer
    Public MouseHookIsValid As Boolean
    Private mStartingUp As Boolean

#Region " Enums, Unions, Structures, Classes "


#End Region

    Public Declare Function CreateMsgQueue Lib "coredll" Alias "CreateMsgQueue" (ByVal Name As String, ByRef Options As MSGQUEUEOPTIONS) As Int32
    ''' <summary>
    ''' ReadMsgQueue copies at most cbBufferSize bytes of one message into lpBuffer and reports the
    ''' real length in lpNumberOfBytesRead. It waits up to dwTimeout milliseconds, and pdwFlags
    ''' returns the message's flags.
    ''' </summary>
    Public Declare Function ReadMsgQueue Lib "coredll" Alias "ReadMsgQueue" (ByVal hMsgQ As Int32, ByVal lpBuffer As Byte(), ByVal cbBufferSize As Int32, ByRef lpNumberOfBytesRead As Int32, ByVal dwTimeout As Int32, ByRef pdwFlags As Int32) As Boolean
    ''' <summary>
    ''' CreateEvent returns an event handle as Int32. EventModify sets, resets or pulses that handle
    ''' according to its function code.
    ''' </summary>
    Declare Function CreateEvent Lib "coredll" (ByVal dwReserved1 As Int32, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal Name As String) As Int32
    Declare Function EventModify Lib "coredll.dll" (ByVal hEvent As Int32, ByVal [function] As Int32) As Int32


    ''' <summary>
    ''' RequestPowerNotifications takes the queue handle and the request flags and returns a handle
    ''' that is later passed to StopPowerNotifications.
    ''' </summary>
    Declare Function RequestPowerNotifications Lib "coredll" (ByVal hMsgQ As Int32, ByVal Flags As PowerEventType) As Int32
    Declare Function StopPowerNotifications Lib "coredll" (ByVal RequestPowerNotificationHandle As Int32) As Boolean
    ''' <summary>
    ''' WaitForSingleObject blocks for up to dwMilliseconds. It returns WAIT_OBJECT_0 (0) when the
    ''' handle is signaled before the wait runs out.
    ''' </summary>
    Declare Function WaitForSingleObject Lib "coredll" (ByVal hHandle As Int32, ByVal dwMilliseconds As Int32) As Int32
    Const WAIT_OBJECT_0 As Int32 = 0
End Class
End Namespace
