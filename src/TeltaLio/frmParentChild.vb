Imports System.Threading

Namespace TeltaLio
''' <summary>
''' The form edits service orders and their line items in three grids: lstParent lists the orders,
''' dgParentSingleton shows the current order's fields as rows, and dgChild shows the line items
''' filtered to that order. Four display states (All, List, Parent, LineItems) decide which grids
''' are visible. Barcode reads arrive through MyReader_ReadNotify and are routed to the focused grid
''' by xHandleReaderData. A worker thread watches power transitions and closes the form with
''' LowPower, which makes ReadyToCloseForm discard unsaved edits without asking.
''' </summary>
Public Class frmParentChild
    Inherits Form

    ' This enum is accessibe from out side so that it can be passed from mainmenu form to This form
#Region "Declarations"
    ''' <summary>
    ''' Read by the Closing handler. ReadyToCloseForm only asks about unsaved input for CloseBox and
    ''' CancelButton. Any other value, such as LowPower set by CancelInput, closes the form and
    ''' rejects all pending changes without a prompt. Code that sets DialogResult must set this
    ''' first.
    ''' </summary>
    Public ExitMethod As GlobalVars.ExitSource = GlobalVars.ExitSource.CloseBox
    ''' <summary>
    ''' Ignore means "ask the user normally". Any other value makes OkToSaveAllInput return that
    ''' value at once, with no dialog. mnuPcToolsAddSvc_Click sets it to No for a moment so that
    ''' moving the list to a new record neither prompts nor saves.
    ''' </summary>
    Private AutoAnswerCellChange As MsgBoxResult = MsgBoxResult.Ignore


#Region "PowerMgmtHandles"
    'For power mgmt - protection when phone goes off with xfer form open
    Structure MSGQUEUEOPTIONS
        ''' <summary>
        ''' The five 32-bit fields, in this order, are the native message queue options block.
        ''' Marshal.SizeOf therefore gives 20 bytes, and dwSize must carry that size before
        ''' CreateMsgQueue is called.
        ''' </summary>
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwMaxMessages As Integer
        Public cbMaxMessage As Integer
        Public bReadAccess As Integer
        ''' <summary>
        ''' Sets up a queue of up to 20 messages of up to 100 bytes. bReadAccess 0 opens a
        ''' write-side handle, which StartPowerMessages uses for the power notifications.
        ''' WaitThreadProc calls this too, then sets bReadAccess to 1 to open the reading end of the
        ''' same named queue.
        ''' </summary>
        Public Sub Initialize()
            dwSize = Runtime.InteropServices.Marshal.SizeOf(Me)
            dwFlags = 0
            dwMaxMessages = 20
            cbMaxMessage = 100
            bReadAccess = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Called only by StopPowerMessages, with EVENT_SET on m_evtQuit, to end the worker loop in
    ''' WaitThreadProc.
    ''' </summary>
    Declare Function EventModify Lib "coredll.dll" ( _
     ByVal hEvent As Integer, _
     ByVal [function] As Integer) As Integer

    ''' <summary>
    ''' Passed as the function argument of EventModify. Only EVENT_SET is used here.
    ''' </summary>
    Enum EventFlags
        EVENT_PULSE = 1
        EVENT_RESET = 2
        EVENT_SET = 3
    End Enum

    ''' <summary>
    ''' WaitForSingleObject returns this value when the handle is signalled. Both polls in
    ''' WaitThreadProc compare against it.
    ''' </summary>
    Private Const WAIT_OBJECT_0 As Integer = 0

    ''' <summary>
    ''' Called twice with the same queue name: once for write access in StartPowerMessages and once
    ''' for read access in the worker. The handle comes back as an Integer.
    ''' </summary>
    <Runtime.InteropServices.DllImport("coredll")> _
    Public Shared Function CreateMsgQueue( _
            ByVal Name As String, ByRef Options As MSGQUEUEOPTIONS) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll")> _
    Public Shared Function CloseMsgQueue(ByVal hMsgQ As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The worker calls this only after the queue handle has signalled. That is why it passes a
    ''' zero timeout and does not block a second time.
    ''' </summary>
    <Runtime.InteropServices.DllImport("coredll")> _
    Public Shared Function ReadMsgQueue( _
        ByVal hMsgQ As Integer, _
        ByVal lpBuffer As Byte(), _
        ByVal cbBufferSize As Integer, _
        ByRef lpNumberOfBytesRead As Integer, _
        ByVal dwTimeout As Integer, _
        ByRef pdwFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' StartPowerMessages creates the quit event as manual-reset and initially unsignalled. Once
    ''' StopPowerMessages sets it, it stays set, so every later zero-timeout poll in the worker loop
    ''' sees it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("coredll")> _
    Public Shared Function CreateEvent( _
            ByVal dwReserved1 As Integer, _
            ByVal bManualReset As Boolean, _
            ByVal bInitialState As Boolean, _
            ByVal Name As String) As Integer
    End Function

    ''' <summary>
    ''' The worker polls the quit event with a 0 ms timeout and the queue with a 100 ms timeout.
    ''' Shutdown is therefore noticed within about one queue wait.
    ''' </summary>
    <Runtime.InteropServices.DllImport("coredll")> _
    Public Shared Function WaitForSingleObject(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    End Function
    ''' <summary>
    ''' Registers the queue to receive power broadcasts for the flagged event types. The returned
    ''' handle is kept so StopPowerNotifications can undo the registration.
    ''' </summary>
    Declare Function RequestPowerNotifications Lib "coredll" (ByVal hMsgQ As Integer, ByVal Flags As PowerEventType) As Int32
    Declare Function StopPowerNotifications Lib "coredll" (ByVal RequestPowerNotificationHandle As Int32) As Boolean
    ''' <summary>
    ''' The Message field of a broadcast is compared with these values. StartPowerMessages requests
    ''' only PBT_TRANSITION, so the other cases in WaitThreadProc do nothing.
    ''' </summary>
    <Flags()> _
    Public Enum PowerEventType
        PBT_TRANSITION = &H1
        PBT_RESUME = &H2
        PBT_POWERSTATUSCHANGE = &H4
        PBT_POWERINFOCHANGE = &H8
    End Enum

    ''' <summary>
    ''' These are bits in the broadcast's Flags field. WaitThreadProc tests each one by masking, so
    ''' several can be set in the same message.
    ''' </summary>
    <Flags()> _
    Public Enum PowerState
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_UNATTENDED = &H400000
        POWER_STATE_RESET = &H800000
        POWER_STATE_USERIDLE = &H1000000
        POWER_STATE_BACKLIGHTON = &H2000000
        POWER_STATE_PASSWORD = &H10000000
    End Enum

    ''' <summary>
    ''' Zero means no registration is active. StopPowerMessages calls StopPowerNotifications only
    ''' when this is nonzero.
    ''' </summary>
    Private RequestPowerNotificationHandle As Int32 = 0
    ''' <summary>
    ''' Wraps the raw bytes read from the queue and decodes fixed offsets: message type at byte 0,
    ''' state flags at byte 4, a length at byte 8, and state bytes from byte 12 on.
    ''' </summary>
    Class POWER_BROADCAST
        Private m_data() As Byte
        Public Sub New(ByVal size As Integer)
            ' VB ReDim takes an upper bound, so New POWER_BROADCAST(1024) gives a 1025-byte
            ' buffer. ReadMsgQueue is told that whole length.
            ReDim m_data(size)
        End Sub
        Public ReadOnly Property Data() As Byte()
            Get
                Return m_data
            End Get
        End Property
        Public ReadOnly Property Message() As PowerEventType
            Get
                ' Reads bytes 0 to 3 as an Int32 in the machine's byte order and casts the result
                ' to the event type.
                Return CType([BitConverter].ToInt32(m_data, 0), PowerEventType)
            End Get
        End Property
        Public ReadOnly Property Flags() As PowerState
            Get
                Return CType([BitConverter].ToInt32(m_data, 4), PowerState)
            End Get
        End Property
        Public ReadOnly Property Length() As Integer
            Get
                ' The count of state bytes that follow offset 12. SystemPowerState uses it as the
                ' copy length.
                Return [BitConverter].ToInt32(m_data, 8)
            End Get
        End Property
        Public ReadOnly Property SystemPowerState() As Byte()
            Get
                ' BlockCopy throws if Length bytes are not available after offset 12 in the
                ' buffer.
                Dim state(Length) As Byte
                Buffer.BlockCopy(m_data, 12, state, 0, Length)
                Return state
            End Get
        End Property
    End Class

#End Region

    'Put dlg text here to pass to form sent to the form constructor
    Public dlgYncTextIfScanned As String
    'Put the name of the Primary Key here so it can be set if scanned *before* locating the table row
    Public ID As Integer
    ' Flag we need to set to true when we set lstTable.CurrentRowIndex programatically.
    ' A warning message that is a function of the lookup table fields is otherwise inappropriate.
    Public IgnoreIndexChanges As Boolean = False

    'Pass a ref from the Main form so we can return the list's Current.Row when this form is closed, 
    'and the Main form can set it for when the Main form is redisplayed.
    Public lstSavedIndex As Integer = -1

    ' Our scanning object needs this eventhandler to know on what form to call 'handlereaderdata' when a scan
    ' has been received, since more than one visible/enabled form has this same procedure, each with the
    ' same name, functionally equivalent, but operating on their own tables and grids.
    Public ReaderFormEventHandler As EventHandler = Nothing

    ''' <summary>
    ''' While this is True, the Resize handler skips SetOrientation. No code in this class clears
    ''' it.
    ''' </summary>
    Public StartingUp As Boolean = True

    ' Many frmTake-*-grid applications can define this form as fully populated by service items, so that 'Tag it' in EITHER case works.
    ' (Some allow only LineItems as items to be tagged, defaulting to "Take It" as the action.
    ' Same form, two distinct variations of usage.)
    ' What we WON'T want is a double default, meaning BOTH 'tag' and 'take' buttons simultaneously.
    Public DefaultTagTakeValue As GlobalVars.TagOrTakeType = GlobalVars.TagOrTakeType.Service

#End Region


    ''' <summary>
    ''' Backing field for DisplayState. Starts at All and is changed only through the property
    ''' setter, after all three grids have committed their edits.
    ''' </summary>
    Protected m_DisplayState As CurrentDisplay = CurrentDisplay.All
    ''' <summary>
    ''' Holds the list row that SetFilters was last applied to. -1 means "no previous row", so the
    ''' next CurrentCellChanged does not prompt. lstParent_CurrentCellChanged also sets -1 just
    ''' before it moves the row back in code, so the event that move raises does not prompt again.
    ''' </summary>
    Protected LastListRow As Integer = -1 'Used in determining if current cell row has changed

    ''' <summary>
    ''' The designer part builds the menus and input panel. MyInitializeComponent then builds the
    ''' grids, splitters and the header panel. Both must run before Load, which sizes columns and
    ''' sets focus on these controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        MyInitializeComponent()
    End Sub

    ''' <summary>
    ''' Creates the grids, splitters and the order-navigation header in code, then adds them to the
    ''' form. The Controls.Add order sets the z-order, and docking depends on that order.
    ''' RefreshDisplay later checks and restores the same order.
    ''' </summary>
    Private Sub MyInitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmParentChild))
        Me.lstParent = New bsEditGridClass()
        Me.spLstParent = New System.Windows.Forms.Splitter()
        Me.dgChild = New bsEditGridClass()
        Me.dgParentSingleton = New bsInputGridClass()
        Me.spParent = New System.Windows.Forms.Splitter()
        Me.pnlWoAs = New System.Windows.Forms.Panel()
        Me.btnWoAsRgt = New System.Windows.Forms.Button()
        Me.btnWoAsLft = New System.Windows.Forms.Button()
        Me.splWoAs = New System.Windows.Forms.Splitter()
        Me.lbWoAs = New bslabel()
        Me.pnlWoAs.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstParent
        '
        Me.lstParent.Dock = System.Windows.Forms.DockStyle.Left
        ' These bounds apply only until RefreshDisplay, which sets the list's bounds and dock from
        ' Preferences or docks it to Fill.
        Me.lstParent.Location = New System.Drawing.Point(0, 0)
        Me.lstParent.Name = "lstParent"
        Me.lstParent.Size = New System.Drawing.Size(61, 268)
        Me.lstParent.TabIndex = 0
        '
        'spLstParent
        '
        Me.spLstParent.Location = New System.Drawing.Point(61, 0)
        Me.spLstParent.Name = "spLstParent"
        Me.spLstParent.Size = New System.Drawing.Size(3, 268)
        '
        'dgParentSingleton
        '
        Me.dgParentSingleton.BackgroundColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.dgParentSingleton.Dock = System.Windows.Forms.DockStyle.Top
        Me.dgParentSingleton.Location = New System.Drawing.Point(64, 20)
        Me.dgParentSingleton.Name = "dgParent"
        Me.dgParentSingleton.Size = New System.Drawing.Size(176, 57)
        Me.dgParentSingleton.TabIndex = 6
        '
        'spParent
        '
        Me.spParent.Dock = System.Windows.Forms.DockStyle.Top
        Me.spParent.Location = New System.Drawing.Point(64, 77)
        Me.spParent.Name = "spParent"
        Me.spParent.Size = New System.Drawing.Size(176, 3)
        '
        'dgChild
        '
        Me.dgChild.BackgroundColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.dgChild.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgChild.Location = New System.Drawing.Point(64, 80)
        Me.dgChild.Name = "dgChild"
        Me.dgChild.Size = New System.Drawing.Size(176, 268)
        Me.dgChild.TabIndex = 5
        '
        'grdLookupWm
        '
        Me.grdLookupWm = New bsLookupGridClass()
        ' Both lookup grids dock Fill over the whole client area. OkToSaveAllInput treats a
        ' visible lookup grid as an unfinished edit and refuses to save.
        Me.grdLookupWm.BackgroundColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.grdLookupWm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdLookupWm.Location = New System.Drawing.Point(0, 24)
        Me.grdLookupWm.Name = "grdLookupWm"
        Me.grdLookupWm.Size = New System.Drawing.Size(240, 244)
        Me.grdLookupWm.TabIndex = 18
        '
        'grdLookupWd
        '
        Me.grdLookupWd = New bsLookupGridClass()
        Me.grdLookupWd.BackgroundColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.grdLookupWd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdLookupWd.Location = New System.Drawing.Point(0, 24)
        Me.grdLookupWd.Name = "grdLookupWd"
        Me.grdLookupWd.Size = New System.Drawing.Size(240, 244)
        Me.grdLookupWd.TabIndex = 18
        '
        'txtInstructions
        '
        Me.txtInstructions = New System.Windows.Forms.TextBox()
        ' Docked at the bottom and multiline. RefreshDisplay binds it to the wm_other column in
        ' the List and LineItems views, and SetOrientation caps its height at a third of the
        ' form's height.
        Me.txtInstructions.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtInstructions.Location = New System.Drawing.Point(0, 212)
        Me.txtInstructions.Multiline = True
        Me.txtInstructions.Name = "txtInstructions"
        Me.txtInstructions.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtInstructions.Size = New System.Drawing.Size(240, 82)
        Me.txtInstructions.TabIndex = 19
        '
        'spInstructions
        '
        Me.spInstructions = New System.Windows.Forms.Splitter()
        Me.spInstructions.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.spInstructions.Location = New System.Drawing.Point(0, 209)
        Me.spInstructions.Name = "spInstructions"
        Me.spInstructions.Size = New System.Drawing.Size(240, 3)
        '
        'pnlWoAs
        '
        Me.pnlWoAs.Controls.Add(Me.lbWoAs)
        Me.pnlWoAs.Controls.Add(Me.btnWoAsRgt)
        Me.pnlWoAs.Controls.Add(Me.btnWoAsLft)
        ' The header panel holds the two arrow buttons that cycle display states and the caption
        ' label between them.
        Me.pnlWoAs.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlWoAs.Location = New System.Drawing.Point(0, 0)
        Me.pnlWoAs.Name = "pnlWoAs"
        Me.pnlWoAs.Size = New System.Drawing.Size(240, 30)
        '
        'btnWoAsRgt
        '
        Me.btnWoAsRgt.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnWoAsRgt.Location = New System.Drawing.Point(219, 0)
        Me.btnWoAsRgt.Name = "btnWoAsRgt"
        Me.btnWoAsRgt.Size = New System.Drawing.Size(21, 30)
        Me.btnWoAsRgt.TabStop = False
        Me.btnWoAsRgt.Text = "  >  "
        Me.btnWoAsRgt.BackColor = System.Drawing.Color.Gray
        Me.btnWoAsRgt.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        '
        'btnWoAsLft
        '
        Me.btnWoAsLft.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnWoAsLft.Location = New System.Drawing.Point(0, 0)
        Me.btnWoAsLft.Name = "btnWoAsLft"
        Me.btnWoAsLft.Size = New System.Drawing.Size(21, 30)
        Me.btnWoAsLft.TabStop = False
        Me.btnWoAsLft.Text = "  <  "
        Me.btnWoAsLft.BackColor = System.Drawing.Color.Gray
        Me.btnWoAsLft.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        '
        'splWoAs
        '
        Me.splWoAs.Dock = System.Windows.Forms.DockStyle.Top
        Me.splWoAs.Location = New System.Drawing.Point(0, 30)
        Me.splWoAs.Name = "splWoAs"
        Me.splWoAs.Size = New System.Drawing.Size(240, 3)
        '
        'lbWoAs
        '
        Me.lbWoAs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbWoAs.Location = New System.Drawing.Point(21, 0)
        Me.lbWoAs.Name = "lbWoAs"
        Me.lbWoAs.Size = New System.Drawing.Size(198, 30)
        Me.lbWoAs.Text = "lbWoAs"
        Me.lbWoAs.BackColor = System.Drawing.Color.White
        Me.lbWoAs.ForeColor = System.Drawing.Color.Black
        '
        'frmParentChild
        '
        Me.Controls.Add(Me.dgChild)
        ' With dgChild added just before, the order is dgChild at index 0, then spParent,
        ' dgParentSingleton, spLstParent, lstParent, the lookups, the instructions, and the header
        ' last. Docking is laid out from the highest index down, so the header and splWoAs take
        ' the top first, the instructions take the bottom, and dgChild fills what remains.
        Me.Controls.Add(Me.spParent)
        Me.Controls.Add(Me.dgParentSingleton)
        Me.Controls.Add(Me.spLstParent)
        Me.Controls.Add(Me.lstParent)
        Me.Controls.Add(Me.grdLookupWm)
        Me.Controls.Add(Me.grdLookupWd)
        Me.Controls.Add(Me.spInstructions)
        Me.Controls.Add(Me.txtInstructions)
        Me.Controls.Add(Me.splWoAs)
        Me.Controls.Add(Me.pnlWoAs)
        Me.pnlWoAs.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Changing the view first commits edits in the parent, list and child grids, in that order.
    ''' AndAlso stops at the first grid that does not return Yes. In that case the layout is not
    ''' saved, the state stays as it was and nothing is redrawn, so a refused edit keeps the user on
    ''' the current view.
    ''' </summary>
    Public Property DisplayState() As CurrentDisplay
        Get
            Return m_DisplayState
        End Get
        Set(ByVal value As CurrentDisplay)
            If Me.dgParentSingleton.SaveToDataTable = MsgBoxResult.Yes AndAlso Me.lstParent.SaveToDataTable = MsgBoxResult.Yes AndAlso Me.dgChild.SaveToDataTable = MsgBoxResult.Yes Then
                ' Runs before the state changes, so SaveControlLocations still sees the old state.
                ' The All-view bounds are stored only while that view is showing, before its grids
                ' are undocked.
                SaveControlLocations()
                m_DisplayState = value
                RefreshDisplay()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Commits the parent, child and list grids in that order and stops at the first answer that is
    ''' not Yes. It then pushes row states and, only if every commit succeeded, copies inv_by down
    ''' to changed line items and runs Validate. IgnoreIndexChanges is held True throughout, so row
    ''' moves during the commits are ignored, then restored. The result is Yes only when every step
    ''' passes.
    ''' </summary>
    Public Function AllTablesReadyToSaveToFile() As MsgBoxResult
        Dim Cancel As Boolean
        Dim SavedOk As MsgBoxResult
        Dim PrevIgnoreIndexChanges As Boolean = Me.IgnoreIndexChanges

        Me.IgnoreIndexChanges = True
        SavedOk = MsgBoxResult.No

        SavedOk = Me.dgParentSingleton.SaveToDataTable
        If SavedOk = MsgBoxResult.Yes Then
            SavedOk = Me.dgChild.SaveToDataTable
        End If
        If SavedOk = MsgBoxResult.Yes Then
            SavedOk = Me.lstParent.SaveToDataTable
        End If
        ' Runs even when a commit failed, so later change counts see current row states.
        Me.ForceAllRowstatesToUpdate()

        'Don't do all input validation until we are ready to save the data file.
        If SavedOk = MsgBoxResult.Yes Then
            ' The parent's inv_by overwrites the value in every changed line item of that order
            ' before Validate checks them. A line item under an order with blank initials
            ' therefore fails validation even if the line itself had initials.
            Me.CopySomeFromWmToChangedWd(New ArrayList(New String() _
            {"inv_by"}))
            If Me.Validate = False Then
                SavedOk = MsgBoxResult.No
            End If
        End If
        ' Restores the caller's flag, not False, so a caller that was already suppressing index
        ' changes keeps doing so.
        Me.IgnoreIndexChanges = PrevIgnoreIndexChanges
        Return SavedOk
    End Function
    Public Function SaveAllToFile() As MsgBoxResult
        Dim SavedOk As MsgBoxResult = MsgBoxResult.No
        Dim Cancel As Boolean
        Dim PrevIgnoreIndexChanges As Boolean = Me.IgnoreIndexChanges

        ' And binds tighter than AndAlso. So when the tables are ready, both the parent and the
        ' child SaveToFile run, even if the parent save fails. When the tables are not ready,
        ' neither runs. The result is Yes only if all three return Yes.
        If Me.AllTablesReadyToSaveToFile = MsgBoxResult.Yes AndAlso Me.dgParentSingleton.SaveToFile = MsgBoxResult.Yes And Me.dgChild.SaveToFile = MsgBoxResult.Yes Then
            SavedOk = MsgBoxResult.Yes
            ' The beep and message tell the user the outcome. The same MsgBoxResult is returned so
            ' callers such as lstParent_CurrentCellChanged can move the row back on failure.
            Main.MakeBeep(GlobalVars.BeepType.AssetSaved)
            Main.bsMsgBox(Me, 710, "Saved.")
        Else
            Main.MakeBeep(GlobalVars.BeepType.AssetNotSaved)
            Main.bsMsgBox(Me, 899, "Unable to save. Try again or Cancel.", MsgBoxStyle.Exclamation)
        End If
        Return SavedOk
    End Function

#Region " My.Forms - New class (.Net v1.1)"

    ''' <summary>
    ''' Pushes pending grid values into their DataRows so the row states reflect them.
    ''' PendingEditCount and AllTablesReadyToSaveToFile call this before they count or validate.
    ''' </summary>
    Public Sub ForceAllRowstatesToUpdate()
        Me.lstParent.ForceRowstatesToUpdate()
        Me.dgParentSingleton.ForceRowstatesToUpdate()
        Me.dgChild.ForceRowstatesToUpdate()
    End Sub


    ''' <summary>
    ''' Check the number of pending changes in wm or wd tables, including changes displayed in a grid's editbox. 
    ''' </summary>
    ''' <param name="dt">Either bsWm or bsWd table to check</param>
    ''' <returns>The number of rows in a table that have pending/tentative edits.</returns>
    ''' <remarks>An open but unchanged editbox with active cursor is considered an edit.
    ''' We permit a user to simply click into an editbox and leave, and we needn't requery/save.
    ''' If an editbox contains input and does not loose its focus before saving is attempted,
    ''' then this counts as pending edits in THAT table's file.</remarks>
    Public Function TableChangesCount(ByVal dt As DataTable) As Integer
        Dim DatarowStatesChanged() As DataRow
        Dim OldNum, Cnt As Integer
        Cnt = 0
        OldNum = 0

        ' Deleted and unchanged rows are not counted. For example, two modified rows and one added
        ' row give 3.
        DatarowStatesChanged = dt.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
        Cnt = DatarowStatesChanged.Length

        ' The extra count applies only when dt is the same object as Main.gv.bsWm and the parent
        ' grid has a current row. For example, two changed wm rows plus an open edit box on an
        ' unchanged current order give 3.
        If dt Is Main.gv.bsWm AndAlso Me.dgParentSingleton.dvDataRowNumber > -1 Then
            Dim dr As DataRow = Me.dgParentSingleton.dvData(Me.dgParentSingleton.dvDataRowNumber).Row
            ' A current row that is already Added or Modified was counted by the Select above, so
            ' it is not counted twice.
            If dr.RowState = DataRowState.Added Or dr.RowState = DataRowState.Modified Then
                ' No change
            Else
                'Does the grid datatable show changes that are not saved into dtinput, and then into dt? Or is the textbox open?
                DatarowStatesChanged = Me.dgParentSingleton.grdDataTable.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
                ' Changes in the grid's own table that have not yet reached the source row, or an
                ' edit box that is open, count as one pending order. Clicking into a cell
                ' therefore counts as an edit until the box closes.
                If DatarowStatesChanged.Length > 0 Then
                    OldNum = 1
                ElseIf Me.dgParentSingleton.TextBox1.Visible Then
                    OldNum = 1
                Else
                    OldNum = 0
                End If
            End If
        End If

        ' At most one is added, however many fields in the parent grid are pending.
        Cnt += OldNum
        TableChangesCount = Cnt
    End Function

    ''' <summary>
    ''' Check the number of pending changes in wm and wd tables, including changes displayed in a grid's editbox. 
    ''' </summary>
    ''' <param name="NumWm"></param>
    ''' <param name="NumWd"></param>
    ''' <returns>TotalNumber, NumWm, NumWd - (all ByRef parameters)</returns>
    ''' <remarks>A parameter used in closing window or shifting screens between two tables.</remarks>
    Function PendingEditCount(ByRef NumWm As Integer, ByRef NumWd As Integer) As Integer
        'Load the *DataTable*source with any current unsaved changes, so we can see if they need to be covered by pending edit yncd response.
        'Put DataRowState into current state in case source DataRows are brand new, and have NO rowstate in the datatable yet.
        ForceAllRowstatesToUpdate()


        'Source: The active Wm and active Wd tables.
        NumWm = TableChangesCount(Me.lstParent.grdDataTable)
        ' The two counts come back ByRef so YncTheEdits can name work orders and line items
        ' separately in its message.
        NumWd = TableChangesCount(Me.dgChild.grdDataTable)

        Dim Num As Integer
        Num = NumWm + NumWd
        PendingEditCount = Num
    End Function

    ''' <summary>
    ''' Display a message about unsaved user input
    ''' </summary>
    ''' <param name="DoSave"></param>
    ''' <param name="IncludeCancelOption"></param>
    ''' <param name="ContinuingNotClosingForm"></param>
    ''' <returns>The user's answer</returns>
    ''' <remarks></remarks>
    Public Function YncTheEdits(ByVal DoSave As Boolean, ByVal IncludeCancelOption As Boolean, _
          ByVal ContinuingNotClosingForm As Boolean) As MsgBoxResult
        ' Callers that omit the last argument get AlwaysShowDialog False, which skips the dialog
        ' when continuing with no pending edits.
        Return YncTheEdits(DoSave, IncludeCancelOption, ContinuingNotClosingForm, False)
    End Function

    ''' <summary>
    ''' Display a message about unsaved user input
    ''' </summary>
    ''' <param name="DoSave"></param>
    ''' <param name="IncludeCancelOption"></param>
    ''' <param name="ContinuingNotClosingForm"></param>
    ''' <param name="AlwaysShowDialog"></param>
    ''' <returns>The user's answer</returns>
    ''' <remarks></remarks>
    Public Function YncTheEdits(ByVal DoSave As Boolean, ByVal IncludeCancelOption As Boolean, _
    ByVal ContinuingNotClosingForm As Boolean, ByVal AlwaysShowDialog As Boolean) As MsgBoxResult
        'Source: The active Wm or Wd tables and the grids displaying them.

        Dim Num, NumWm, NumWd As Integer
        Dim WhatDo, Response, ActionString, ItemsString, ChangesString As String
        Dim Style As MsgBoxStyle
        Dim Ans As MsgBoxResult = MsgBoxResult.Yes
        Dim ShowingReallyQnow As Boolean
        NumWm = 0
        NumWd = 0
        Num = 0
        ShowingReallyQnow = False

        ' PendingEditCount forces row states first, so the counts include values still sitting in
        ' the grids.
        Num = PendingEditCount(NumWm, NumWd)

        If ContinuingNotClosingForm Then
            ' Returning No with no dialog tells a caller such as lstParent_CurrentCellChanged that
            ' nothing needs saving, so it moves on.
            If AlwaysShowDialog = False AndAlso Num = 0 Then Return MsgBoxResult.No
            WhatDo = "continuing"
        Else
            WhatDo = "returning to Main screen"
        End If

        'Set message for pending edits.
        ActionString = CStr(IIf(NumWm = 1, "Work Order", "Work Orders"))
        ' Singular only for exactly one. For example, NumWm 2 and NumWd 1 give "Unsaved: 2 Work
        ' Orders, 1 Line Item." followed by a blank line.
        ItemsString = CStr(IIf(NumWd = 1, "Line Item", "Line Items"))

        If NumWm > 0 And NumWd > 0 Then
            ChangesString = String.Format("Unsaved: {0} " & ActionString & ", {1} " & ItemsString & ".", NumWm, NumWd) + vbCrLf + vbCrLf

        ElseIf NumWm > 0 Then
            ChangesString = String.Format("Unsaved: {0} " & ActionString & ".", NumWm) + vbCrLf + vbCrLf

        ElseIf NumWd > 0 Then
            ChangesString = String.Format("Unsaved: {0} " & ItemsString, NumWd) + vbCrLf + vbCrLf
        Else
            ChangesString = "No pending changes." + vbCrLf + vbCrLf
        End If

        ' Discarding pending input always needs a second confirmation. Saving does not.
        If (NumWm > 0 Or NumWd > 0) And Not DoSave Then
            ShowingReallyQnow = True
        End If

        ' Select Case True takes the first case whose condition holds. The eight cases cover every
        ' mix of save or discard, none or some pending, and with or without Cancel. That mix sets
        ' both the question text and the buttons. Case Else is left only for a negative count.
        Select Case True
            Case DoSave And Num = 0 And IncludeCancelOption
                ' Capitalises the first letter of the action, so "continuing" becomes
                ' "Continuing?".
                Response = WhatDo.Substring(0, 1).ToUpper & WhatDo.Substring(1) & "?"
                Style = MsgBoxStyle.OkCancel
            Case DoSave And Num = 0 And Not IncludeCancelOption
                Response = ""
                Style = MsgBoxStyle.OkOnly
            Case DoSave And Num > 0 And IncludeCancelOption
                Response = "Save input before " + WhatDo + "?"
                Style = MsgBoxStyle.YesNoCancel
            Case DoSave And Num > 0 And Not IncludeCancelOption
                Response = "Save input before " + WhatDo + "?"
                Style = MsgBoxStyle.YesNo
            Case Not DoSave And Num = 0 And IncludeCancelOption
                Response = WhatDo.Substring(0, 1).ToUpper & WhatDo.Substring(1) & "?"
                Style = MsgBoxStyle.YesNo
            Case Not DoSave And Num = 0 And Not IncludeCancelOption
                Response = ""
                Style = MsgBoxStyle.OkOnly
            Case Not DoSave And Num > 0 And IncludeCancelOption
                Response = "Discard input before " + WhatDo + "?"
                Style = MsgBoxStyle.YesNoCancel
            Case Not DoSave And Num > 0 And Not IncludeCancelOption
                Response = "Discard input before " + WhatDo + "?"
                Style = MsgBoxStyle.YesNo
            Case Else
                Response = WhatDo.Substring(0, 1).ToUpper & WhatDo.Substring(1) & "?"
                Style = MsgBoxStyle.YesNo
        End Select
        ' The pending-change summary always comes first, for example "No pending changes."
        ' followed by the question.
        Ans = Main.bsMsgBox(Me, 323, ChangesString + Response, Style)

        ' A forced dialog with nothing pending is only informational. Whatever button is pressed,
        ' the answer becomes No, so the Save menu does not write files when nothing changed.
        If AlwaysShowDialog And Num = 0 And ContinuingNotClosingForm Then
            Ans = MsgBoxResult.No
        End If
        ' OK is treated as Yes, so callers only need to handle Yes, No and Cancel.
        If Ans = MsgBoxResult.Ok Then Ans = MsgBoxResult.Yes
        ' With nothing to discard, the question is simply whether to go on. No then means "stay",
        ' so it becomes Cancel, and ReadyToCloseForm keeps the form open.
        If Ans = MsgBoxResult.No And Not DoSave And Num = 0 And IncludeCancelOption Then Ans = MsgBoxResult.Cancel
        ' ShowingReallyQnow is True only on the discard path with pending edits, so Response
        ' starts with "Discard". For example, "Discard input before returning to Main screen?" is
        ' asked again as "Really discard input before returning to Main screen?". The answer to
        ' this second dialog is what the caller gets.
        If ShowingReallyQnow Then
            If Ans = MsgBoxResult.Yes Then
                Ans = Main.bsMsgBox(Me, 324, ChangesString + "Really " + Response.Substring(0, 1).ToLower & Response.Substring(1), Style)
            ElseIf Ans = MsgBoxResult.No Then
                Ans = Main.bsMsgBox(Me, 324, ChangesString + "Really discard?", Style)
            End If
        End If
        Return Ans
    End Function

    ''' <summary>
    ''' Test for & alert user about lost input. If both Wm and Wd tables don't match data cntl displays, don't let x-err reqs occur.);
    ''' </summary>
    ''' <param name="IncludeCancelOption"></param>
    ''' <param name="ContinuingNotClosingForm"></param>
    ''' <returns>The user's answer</returns>
    ''' <remarks></remarks>
    Public Function OkToDiscardAllInput(ByVal IncludeCancelOption As Boolean, ByVal ContinuingNotClosingForm As Boolean) As MsgBoxResult
        Dim Num As MsgBoxResult
        ' Repaints first so grid edit boxes close and the grids show their current values before
        ' the count is taken.
        Me.Refresh()

        ' DoSave False selects the "Discard input" wording and its second confirmation.
        Num = YncTheEdits(False, IncludeCancelOption, ContinuingNotClosingForm)

        Return Num
    End Function

    ''' <summary>
    ''' Test for & alert user about input that to be saved. If both Wm and Wd tables don't match cntl displays, don't let x-err reqs occur.);
    ''' </summary>
    ''' <param name="IncludeCancelOption"></param>
    ''' <param name="ContinuingNotClosingForm"></param>
    ''' <returns>The user's answer</returns>
    ''' <remarks></remarks>
    Public Function OkToSaveAllInput(ByVal IncludeCancelOption As Boolean, _
    ByVal ContinuingNotClosingForm As Boolean) As MsgBoxResult
        ' Defaults AlwaysShowDialog to False, so continuing with no changes returns No silently.
        Return OkToSaveAllInput(IncludeCancelOption, ContinuingNotClosingForm, False)
    End Function

    ''' <summary>
    ''' Test for & alert user about input that to be saved. If both Wm and Wd tables don't match cntl displays, don't let x-err reqs occur.);
    ''' </summary>
    ''' <param name="IncludeCancelOption"></param>
    ''' <param name="ContinuingNotClosingForm"></param>
    ''' <param name="AlwaysShowDialog"></param>
    ''' <returns>The user's answer</returns>
    ''' <remarks></remarks>
    Public Function OkToSaveAllInput(ByVal IncludeCancelOption As Boolean, _
        ByVal ContinuingNotClosingForm As Boolean, ByVal AlwaysShowDialog As Boolean) As MsgBoxResult
        Dim Num As MsgBoxResult
        Refresh()

        ' Checked before anything else. While the AddSvc handler is moving the list, every
        ' row-change prompt is answered with the stored value and no dialog appears.
        If AutoAnswerCellChange <> MsgBoxResult.Ignore Then
            'a msgbox wasn't shown - but avoid any save because of the cell change.
            Return AutoAnswerCellChange 'Value is no msgbox shown, but either a yes (save) or no (do not save) is needed.
        End If

        'Let InputBoxes close.
        If Me.lstParent.TextBox1.Visible Or _
        Me.dgChild.TextBox1.Visible Or _
        Me.dgParentSingleton.TextBox1.Visible Or _
        Me.grdLookupWd.Visible Or _
        Me.grdLookupWm.Visible _
         Then
            ' An open edit box or lookup grid means some values have not reached the tables. The
            ' user is told to finish and No is returned, which callers treat as "do not save".
            Main.bsMsgBox(Me, 325, "Please finish your edits before saving.", MsgBoxStyle.OkOnly)
            Return MsgBoxResult.No
        End If

        'All the grids have closed their InputBoxes. All updates are available on the table. 
        'Display the table changes, nothing else.
        Num = YncTheEdits(True, IncludeCancelOption, ContinuingNotClosingForm, AlwaysShowDialog)

        Return Num
    End Function


#End Region

    ''' <summary>
    ''' Make changes needed for a complete redisplay of the entire form.
    ''' </summary>
    ''' <returns>Dirty flag - if True, it OVERWRITES the default in calling Main form</returns>
    ''' <remarks></remarks>
    Public Function RefreshDisplay() As Boolean
        ' Rebuilds the whole layout for the current DisplayState: hide and undock everything,
        ' restore the z-order, show and dock the grids the state needs, size columns, then
        ' reselect rows and set focus. Several of these locals are declared but not used.
        Dim PadVert, FreeSpaceVert, ColHeaderHgt, BoundsHgt, ScrollbarHorzHgt, MaxHgt As Integer
        Dim Dirty As Boolean

        ' Every control starts hidden and undocked, so each state builds its layout from a known
        ' base and no control is left over from the previous view.
        Me.SuspendLayout()
        'If the controls aren't filled in, you'll be able to see through to the background!
        Me.dgChild.Dock = DockStyle.None
        Me.dgParentSingleton.Dock = DockStyle.None
        Me.lstParent.Dock = DockStyle.None
        Me.txtInstructions.Dock = DockStyle.None
        Me.txtInstructions.Visible = False
        Me.spInstructions.Visible = False
        Me.spParent.Visible = False
        Me.dgParentSingleton.Visible = False
        Me.dgChild.Visible = False
        Me.lstParent.Visible = False
        Me.spLstParent.Visible = False
        Me.lstParent.RowHeadersVisible = False

        'Display if the controls aren't hidden under another!
        Dim AlreadyInOrder As Boolean = False

        ' Each case tests one adjacent pair against the order MyInitializeComponent created. The
        ' first pair found out of order matches an empty case and leaves AlreadyInOrder False.
        ' Only when every pair is in order does Case Else run.
        Select Case True
            Case Me.Controls.IndexOf(Me.dgChild) > Me.Controls.IndexOf(Me.spParent)
            Case Me.Controls.IndexOf(Me.spParent) > Me.Controls.IndexOf(Me.dgParentSingleton)
            Case Me.Controls.IndexOf(Me.dgParentSingleton) > Me.Controls.IndexOf(Me.spLstParent)
            Case Me.Controls.IndexOf(Me.spLstParent) > Me.Controls.IndexOf(Me.lstParent)
            Case Me.Controls.IndexOf(Me.lstParent) > Me.Controls.IndexOf(Me.grdLookupWm)
            Case Me.Controls.IndexOf(Me.grdLookupWm) > Me.Controls.IndexOf(Me.grdLookupWd)
            Case Me.Controls.IndexOf(Me.grdLookupWd) > Me.Controls.IndexOf(Me.spInstructions)
            Case Me.Controls.IndexOf(Me.spInstructions) > Me.Controls.IndexOf(Me.txtInstructions)
            Case Else
                AlreadyInOrder = True
        End Select

        ' Each BringToFront moves a control to index 0. Calling them from txtInstructions through
        ' to dgChild leaves dgChild at index 0 and txtInstructions at index 8, which is the order
        ' checked above. The header panel and its splitter are pushed above them.
        If Not AlreadyInOrder Then
            ' Controls(0) (lowest z order), below Controls(1), etc.
            Me.txtInstructions.BringToFront()
            Me.spInstructions.BringToFront()
            Me.grdLookupWd.BringToFront()
            Me.grdLookupWm.BringToFront()
            Me.lstParent.BringToFront()
            Me.spLstParent.BringToFront()
            Me.dgParentSingleton.BringToFront()
            Me.spParent.BringToFront()
            Me.dgChild.BringToFront()
        End If
        ' All restores the three grids at the bounds and docks saved in Preferences. List and
        ' LineItems fill the area with a single grid plus the instructions box. Parent fills it
        ' with the order's field grid. The scan and Add menus are then rebuilt for the grid that
        ' is shown.
        Select Case DisplayState
            Case CurrentDisplay.All
                ' lstParent
                Me.lstParent.Visible = True
                Me.spLstParent.Visible = True
                With Me.lstParent
                    .Bounds = New Rectangle(gv.Preferences.LstX, gv.Preferences.LstY, gv.Preferences.LstWidth, gv.Preferences.LstHeight)
                    .Dock = gv.Preferences.LstDock
                End With
                ' dgParentSingleton
                Me.dgParentSingleton.Visible = True
                Me.spParent.Visible = True
                With Me.dgParentSingleton
                    .Bounds = New Rectangle(gv.Preferences.ParentX, gv.Preferences.ParentY, gv.Preferences.ParentWidth, gv.Preferences.ParentHeight)
                    .Dock = gv.Preferences.ParentDock
                End With
                ' dgChild
                Me.dgChild.Visible = True
                With Me.dgChild
                    .Bounds = New Rectangle(gv.Preferences.ChildX, gv.Preferences.ChildY, gv.Preferences.ChildWidth, gv.Preferences.ChildHeight)
                    .Dock = gv.Preferences.ChildDock
                End With
                ' In the All view no grid is passed, so the Set menu is removed until one of the
                ' grids gets focus and its GotFocus handler adds the matching items back.
                SetAvailableScanActions(Nothing)
            Case CurrentDisplay.LineItems
                If gv.bsWdView.Table.Columns.Contains("wm_other") Then
                    ' Existing bindings are cleared first because Windows Forms rejects a second
                    ' binding to the same "text" property.
                    If Me.txtInstructions.DataBindings.Count > 0 Then
                        Me.txtInstructions.DataBindings.Clear()
                    End If

                    ' OnPropertyChanged writes each change in the instructions box back to the
                    ' current line item's wm_other at once.
                    Me.txtInstructions.DataBindings.Add("text", Me.dgChild.DataSource, "wm_other", False, DataSourceUpdateMode.OnPropertyChanged)
                End If
                ' The box is shown whenever it has any binding.
                If Me.txtInstructions.DataBindings.Count > 0 Then
                    Me.txtInstructions.Dock = DockStyle.Bottom
                    Me.spInstructions.Dock = DockStyle.Bottom
                    Me.txtInstructions.Visible = True
                    Me.spInstructions.Visible = True
                End If
                Me.dgChild.Visible = True
                Me.dgChild.Dock = DockStyle.Fill
                SetAvailableScanActions(Me.dgChild)
            Case CurrentDisplay.List
                If gv.bsWmView.Table.Columns.Contains("wm_other") Then
                    If Me.txtInstructions.DataBindings.Count > 0 Then
                        Me.txtInstructions.DataBindings.Clear()
                    End If

                    Me.txtInstructions.DataBindings.Add("text", Me.lstParent.DataSource, "wm_other", False, DataSourceUpdateMode.OnPropertyChanged)
                End If

                If Me.txtInstructions.DataBindings.Count > 0 Then
                    Me.txtInstructions.Dock = DockStyle.Bottom
                    Me.spInstructions.Dock = DockStyle.Bottom
                    Me.txtInstructions.Visible = True
                    Me.spInstructions.Visible = True
                End If
                Me.lstParent.Visible = True
                Me.lstParent.Dock = DockStyle.Fill
                SetAvailableScanActions(Me.lstParent)
            ' The Parent view shows no instructions box. The parent grid takes the whole area and
            ' gets its own scan-action menu.
            Case CurrentDisplay.Parent
                Me.dgParentSingleton.Visible = True
                Me.dgParentSingleton.Dock = DockStyle.Fill
                SetAvailableScanActions(Me.dgParentSingleton)
            Case Else
                SetAvailableScanActions(Nothing)
        End Select

        'Enable these settings before setting Fonts...
        If Me.lstParent.Visible Then
            Me.lstParent.SetColumnWidthsAsPerPreferences()
        End If
        ' Column widths come from Preferences and are set only for grids that are visible in the
        ' chosen state.
        If Me.dgChild.Visible Then
            Me.dgChild.SetColumnWidthsAsPerPreferences()
        End If

        ' Refresh runs while layout is still suspended, and ResumeLayout then applies the docking.
        Me.Refresh()
        Me.ResumeLayout()

        With Me.dgParentSingleton
            ' An empty grid is left alone. Otherwise, a grid with no current row scrolls to the
            ' top and selects row 0, and a grid with a current row scrolls that row into view and
            ' reselects it. The list and child grids below follow the same pattern.
            If .CurrentRowIndex < 0 And .RowCount > 0 Then
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = 0
                End If
                .Select(0)
            ElseIf .CurrentRowIndex > -1 Then
                'Some lists will be empty
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = .CurrentRowIndex
                End If
                .Select(.CurrentRowIndex)
            End If
        End With

        With Me.lstParent
            If .CurrentRowIndex < 0 And .RowCount > 0 Then
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = 0
                End If
                .Select(0)
            ElseIf .CurrentRowIndex > -1 Then
                'Some lists will be empty
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = .CurrentRowIndex
                End If
                .Select(.CurrentRowIndex)
            End If
        End With

        With Me.dgChild
            If .CurrentRowIndex < 0 And .RowCount > 0 Then
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = 0
                End If
                .Select(0)
            ElseIf .CurrentRowIndex > -1 Then
                'Some lists will be empty
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = .CurrentRowIndex
                End If
                .Select(.CurrentRowIndex)
            End If
        End With

        ' Focus moves last, after layout and selection, so it lands on a grid that is visible in
        ' the new state.
        SetFocus()

        Return Dirty
    End Function

    ''' <summary>
    ''' Saves the display state, and the bounds only when the All view is showing all three grids.
    ''' </summary>
    Public Overloads Sub SaveControlLocations()
        SaveControlLocations(False)
    End Sub
    ''' <summary>
    ''' The display state is always stored. Bounds and docks are stored only when forced, or in the
    ''' All view with all three grids visible. In the single-grid views one grid is docked Fill at
    ''' full size, and storing that would make the All view reopen with that grid covering the
    ''' others.
    ''' </summary>
    Public Overloads Sub SaveControlLocations(ByVal ForceSave As Boolean)
        With gv.Preferences
            .InitialDisplayState = DisplayState
        End With
        If ForceSave OrElse (DisplayState = CurrentDisplay.All And _
        Me.dgChild.Visible And Me.dgParentSingleton.Visible And Me.lstParent.Visible) Then
            With Me.dgChild
                gv.Preferences.ChildDock = .Dock
                gv.Preferences.ChildX = .Bounds.X
                gv.Preferences.ChildY = .Bounds.Y
                gv.Preferences.ChildWidth = .Bounds.Width
                gv.Preferences.ChildHeight = .Bounds.Height
            End With
            With Me.dgParentSingleton
                gv.Preferences.ParentDock = .Dock
                gv.Preferences.ParentX = .Bounds.X
                gv.Preferences.ParentY = .Bounds.Y
                gv.Preferences.ParentWidth = .Bounds.Width
                gv.Preferences.ParentHeight = .Bounds.Height
            End With
            With Me.lstParent
                gv.Preferences.LstDock = .Dock
                gv.Preferences.LstX = .Bounds.X
                gv.Preferences.LstY = .Bounds.Y
                gv.Preferences.LstWidth = .Bounds.Width
                gv.Preferences.LstHeight = .Bounds.Height
            End With
        End If
    End Sub

    Public Sub SetAllFonts(ByVal NewSize As Integer)
        Me.SuspendLayout()
        ' The header row is 30 pixels high. It is used below as the minimum top for the splitter
        ' under the header and as the height passed to ReSizePerFont.
        Dim HgtTitle As Integer = 30
        ' The size is stored before the menu and grids change, so SetOrientation and later forms
        ' read the same value.
        Main.gv.Preferences.FontHeight = NewSize
        SetFontMenu(NewSize)

        ' Each grid, including both lookup grids, gets the new size so popups match the visible
        ' grids.
        Me.dgParentSingleton.SetGridFont(NewSize)
        Me.dgChild.SetGridFont(NewSize)
        Me.lstParent.SetGridFont(NewSize)
        Me.grdLookupWd.SetGridFont(NewSize)
        Me.grdLookupWm.SetGridFont(NewSize)

        ' Keeps the splitter under the header panel from moving up over the header.
        If Me.splWoAs.Top < HgtTitle Then Me.splWoAs.Top = HgtTitle

        ' Controls: lbWoAs, txtInstructions, btnWoAsLft, btnWoAsRgt
        With Me.lbWoAs
            ' A control with no font gets bold Tahoma at the new size. A control with a different
            ' size keeps its face and style and gets only the new size. A control already at this
            ' size is not touched, so repeated calls do not create fonts.
            If .Font Is Nothing Then
                .Font = New Font("Tahoma", NewSize, FontStyle.Bold)
            ElseIf .Font.Size <> NewSize Then
                ' The old Font is held so it can be disposed once the control is using the new
                ' one.
                Dim FontGarbage As Font = .Font
                .Font = New Font(.Font.Name, NewSize, .Font.Style)
                ' Not disposed: on the desktop a control's inherited font is its parent's, still in use.
                FontGarbage = Nothing
            End If
        End With

        With Me.txtInstructions
            If .Font Is Nothing Then
                .Font = New Font("Tahoma", NewSize, FontStyle.Bold)
            ElseIf .Font.Size <> NewSize Then
                Dim FontGarbage As Font = .Font
                .Font = New Font(.Font.Name, NewSize, .Font.Style)
                ' Not disposed: on the desktop a control's inherited font is its parent's, still in use.
                FontGarbage = Nothing
            End If
        End With

        With Me.btnWoAsLft
            If .Font Is Nothing Then
                .Font = New Font("Tahoma", NewSize, FontStyle.Bold)
            ElseIf .Font.Size <> NewSize Then
                Dim FontGarbage As Font = .Font
                .Font = New Font(.Font.Name, NewSize, .Font.Style)
                ' Not disposed: on the desktop a control's inherited font is its parent's, still in use.
                FontGarbage = Nothing
            End If
        End With

        With Me.btnWoAsRgt
            If .Font Is Nothing Then
                .Font = New Font("Tahoma", NewSize, FontStyle.Bold)
            ElseIf .Font.Size <> NewSize Then
                Dim FontGarbage As Font = .Font
                .Font = New Font(.Font.Name, NewSize, .Font.Style)
                ' Not disposed: on the desktop a control's inherited font is its parent's, still in use.
                FontGarbage = Nothing
            End If
        End With

        ' The header label and arrow buttons are resized for the new font, starting from the
        ' 30-pixel header height.
        Main.ReSizePerFont(Me.lbWoAs, HgtTitle)
        Main.ReSizePerFont(Me.btnWoAsLft, HgtTitle)
        Main.ReSizePerFont(Me.btnWoAsRgt, HgtTitle)
        If Not Me.lstParent Is Nothing Then
            ' Reselects the current list row after the fonts change.
            If Me.lstParent.CurrentRowIndex > -1 Then
                Me.lstParent.Select(Me.lstParent.CurrentRowIndex)
            End If
        End If
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Apply the (default) filters if entering into a screen.
    ''' </summary>
    ''' <remarks>Filters should be set to the PK value where scanning starts - the value is retained when the screen is exited.
    ''' If the filtervalue field is new, the auto-filter procedure will update the value for the user.</remarks>
    Public Sub SetFilters()
        ' The whole body runs only when index changes are not already being ignored. A call made
        ' during a programmatic row move does nothing. The caller's flag is restored afterwards.
        Dim PrevIgnoreIndexChanges As Boolean = Me.IgnoreIndexChanges
        If Not Me.IgnoreIndexChanges Then
            Me.IgnoreIndexChanges = True

            ' With an empty list, neither the parent grid row nor the child data source is
            ' changed.
            If Me.lstParent.RowCount > 0 Then
                Dim ParentCellMovenum, ChildCellMovenumValue As String
                ' The l_movenum of the selected order is the key that ties the parent fields and
                ' the line items to the list.
                ParentCellMovenum = Me.lstParent.grdDataRow(Me.lstParent.CurrentCell.RowNumber).Item("l_movenum").ToString
                'Current sort will be on line item, but filter should be on movenum to filter for the lstparent value....(the desired set of line items)
                Dim Cnt, p As Integer
                Dim drC As DataRow
                ' Linear search of the parent grid's rows for the first row with the same
                ' l_movenum. That row becomes the one shown. If none matches, the parent grid
                ' keeps its row.
                Cnt = Me.dgParentSingleton.dvData.Count
                For p = 0 To Cnt - 1
                    drC = Me.dgParentSingleton.dvData(p).Row
                    ChildCellMovenumValue = drC.Item("l_movenum").ToString
                    If ChildCellMovenumValue = ParentCellMovenum Then
                        Me.dgParentSingleton.SetTableRow(p, True)
                        Exit For
                    End If
                Next

                ' A new DataView over the whole bsWd table is built for each row change, rather
                ' than changing the filter on the existing view.
                Dim dirFilteredChildren As New DataView
                dirFilteredChildren.Table = gv.bsWd
                ' Single quotes are doubled for the filter expression. For example, a movenum of
                ' 12'34 becomes l_movenum='12''34'.
                dirFilteredChildren.RowFilter = "l_movenum='" + ParentCellMovenum.Replace("'", "''") + "'"
                ' Keeps the child grid's current sort order on the new view.
                dirFilteredChildren.Sort = Me.dgChild.dvData.Sort
                Me.dgChild.DataSource = (dirFilteredChildren)
            End If

            Me.IgnoreIndexChanges = PrevIgnoreIndexChanges
        End If
    End Sub

    ''' <summary>
    ''' Place the cursor - and focus - on the correct grid 
    ''' </summary>
    ''' <remarks>See when and where SetFocus is called - this doesn't just move the cursor.</remarks>
    Public Sub SetFocus()
        ' Sets focus for the current display state. In the single-grid views the visible grid
        ' always takes focus. If a grid's edit box is open, the box gets focus last so typing goes
        ' on in it.
        Select Case DisplayState
            Case CurrentDisplay.All
                ' In the All view focus is moved to the list only when none of the three grids
                ' already has it, so a tap on a grid is not overridden.
                If Not (Me.dgParentSingleton.Focused Or Me.dgChild.Focused Or Me.lstParent.Focused) Then
                    With Me.lstParent
                        .Focus()
                        If .CurrentCell.RowNumber > -1 And .CurrentCell.ColumnNumber > -1 Then
                            ' Assigns the current cell back to the same position after focusing,
                            ' provided both indexes are valid.
                            .CurrentCell = New DataGridCell(.CurrentCell.RowNumber, .CurrentCell.ColumnNumber)
                        End If
                        If Me.lstParent.TextBox1.Visible Then Me.lstParent.TextBox1.Focus()
                    End With
                End If
            Case CurrentDisplay.LineItems
                With Me.dgChild
                    .Focus()
                    If .CurrentCell.RowNumber > -1 And .CurrentCell.ColumnNumber > -1 Then
                        .CurrentCell = New DataGridCell(.CurrentCell.RowNumber, .CurrentCell.ColumnNumber)
                    End If
                    If Me.dgChild.TextBox1.Visible Then Me.dgChild.TextBox1.Focus()
                End With
            Case CurrentDisplay.List
                With Me.lstParent
                    .Focus()
                    If .CurrentCell.RowNumber > -1 And .CurrentCell.ColumnNumber > -1 Then
                        .CurrentCell = New DataGridCell(.CurrentCell.RowNumber, .CurrentCell.ColumnNumber)
                    End If
                    If Me.lstParent.TextBox1.Visible Then Me.lstParent.TextBox1.Focus()
                End With
            Case CurrentDisplay.Parent
                With Me.dgParentSingleton
                    ' The parent grid is focused only if it does not have focus already.
                    If Not Me.dgParentSingleton.Focused Then .Focus()
                    If .RowCount > 0 Then
                        ' A parent grid with rows but no valid cell starts at row 0 in the column
                        ' given by LockEditsToColumn.
                        If .CurrentCell.RowNumber < 0 Or .CurrentCell.ColumnNumber < 0 Then
                            .CurrentCell = New DataGridCell(0, .LockEditsToColumn)
                        Else
                            .CurrentCell = New DataGridCell(.CurrentCell.RowNumber, .CurrentCell.ColumnNumber)
                        End If
                    End If
                    If Me.dgParentSingleton.TextBox1.Visible Then Me.dgParentSingleton.TextBox1.Focus()
                End With
        End Select
    End Sub

    Public Sub SetFontMenu(ByVal NewSize As Integer)
        Dim Cnt, e As Integer
        Cnt = 0
        For e = 0 To Me.mnuPcFont.MenuItems.Count - 1
            ' Each font item's text, with the & removed, is read as a number. For example, "12"
            ' gives 12. Int truncates any fraction, and text that is not a number would throw.
            Cnt = CInt(Int(Me.mnuPcFont.MenuItems(e).Text.Replace("&", Nothing)))
            ' Exactly the item matching NewSize is checked. For example, 10 checks "10" and clears
            ' "12" and "8". A size of zero or less, or one with no item, checks none.
            If NewSize = Cnt And Cnt > 0 Then
                Me.mnuPcFont.MenuItems(e).Checked = True
            Else
                Me.mnuPcFont.MenuItems(e).Checked = False
            End If
        Next
    End Sub

    Public Sub SetScanActionMenu(ByVal NewDefaultAction As ScanAction)
        Dim i As Integer
        Dim mnItems As Menu.MenuItemCollection = Me.mnuToolsSetScan.MenuItems
        ' Only the items currently in the Scan submenu are touched, since SetAvailableScanActions
        ' may have removed some of them.
        For i = 0 To mnItems.Count - 1
            If mnItems(i).Equals(mnuToolsSetScanData) Then
                mnuToolsSetScanData.Checked = (NewDefaultAction = ScanAction.AsData)
            End If
            If mnItems(i).Equals(mnuToolsSetScanFind) Then
                mnuToolsSetScanFind.Checked = (NewDefaultAction = ScanAction.AsFind)
            End If
            If mnItems(i).Equals(mnuToolsSetScanCompletion) Then
                Me.mnuToolsSetScanCompletion.Checked = (NewDefaultAction = ScanAction.AsCompletion)
            End If
        Next
        ' The choice is stored per view: LineItems in ScanHow_C, List in ScanHow_L, Parent in
        ' ScanHow_P. In the All view nothing is stored, and only the checkmarks change.
        Select Case Me.DisplayState
            Case CurrentDisplay.All
            Case CurrentDisplay.LineItems
                gv.Preferences.ScanHow_C = NewDefaultAction
            Case CurrentDisplay.List
                gv.Preferences.ScanHow_L = NewDefaultAction
            Case CurrentDisplay.Parent
                gv.Preferences.ScanHow_P = NewDefaultAction
        End Select
        mnItems = Nothing
    End Sub

    ''' <summary>
    ''' Set new scan action and make sure the correct scan action menu items are enabled.
    ''' </summary>
    ''' <param name="CallingGrid">If CallingGrid is Nothing, then the menu item is disabled and the Default value ('As Find') is set.</param>
    ''' <remarks>By enabling these menus, the user can respond to the situation "If he scans a match, take if XYZ. Else, FIND it.".
    ''' This situation depends on the two conditions A)A match is expected, and B)Another value replaces the record (as compared
    ''' to a scan value being being entered in the lookup table and constrained to be a member of the completed gv.bsIm table as
    ''' a reference value.</remarks>
    Public Sub SetAvailableScanActions(ByVal CallingGrid As DataGridExposed)

        'Ensure form has access to all actions: Find, Data, Completion (toggle), Update (updates)
        Dim IsChild As Boolean = Me.dgChild.Equals(CallingGrid)
        Dim IsParent As Boolean = Me.dgParentSingleton.Equals(CallingGrid)
        Dim IsList As Boolean = Me.lstParent.Equals(CallingGrid)
        Dim IsChildOrParent As Boolean = IsChild Or IsParent
        Dim IsListOrChild As Boolean = IsChild Or IsList

        ' A known grid gets the Set > Scan menu with the actions it supports. The child grid gets
        ' Data, Completion and Find, the parent grid only Data, and the list only Find. Nothing
        ' for a grid removes the Set menu altogether.
        If IsChild Or IsParent Or IsList Then
            If Not Me.mnuPcTools.MenuItems.Contains(Me.mnuToolsSet) Then
                Me.mnuPcTools.MenuItems.Add(Me.mnuToolsSet)
            End If
            If Not Me.mnuToolsSet.MenuItems.Contains(Me.mnuToolsSetScan) Then
                Me.mnuToolsSet.MenuItems.Add(Me.mnuToolsSetScan)
            End If
            Dim tmpMenuItems As Menu.MenuItemCollection = Me.mnuToolsSetScan.MenuItems
            ' Items are added at the end of the submenu when they come back, so their order can
            ' change from one grid to the next.
            If IsChildOrParent Then
                'Data sent to the child or parent grid.
                If Not tmpMenuItems.Contains(Me.mnuToolsSetScanData) Then
                    tmpMenuItems.Add(Me.mnuToolsSetScanData)
                    Me.mnuToolsSetScanData.Enabled = True
                End If
            Else
                If tmpMenuItems.Contains(Me.mnuToolsSetScanData) Then tmpMenuItems.Remove(Me.mnuToolsSetScanData)
            End If
            If IsChild Then
                'Can toggle completion of One to ALL child.
                If Not tmpMenuItems.Contains(Me.mnuToolsSetScanCompletion) Then
                    tmpMenuItems.Add(Me.mnuToolsSetScanCompletion)
                    Me.mnuToolsSetScanCompletion.Enabled = True
                End If
            Else
                If tmpMenuItems.Contains(Me.mnuToolsSetScanCompletion) Then tmpMenuItems.Remove(Me.mnuToolsSetScanCompletion)
            End If
            If IsListOrChild Then
                'Can Find value to instantly take to screen.
                If Not tmpMenuItems.Contains(Me.mnuToolsSetScanFind) Then
                    tmpMenuItems.Add(Me.mnuToolsSetScanFind)
                    Me.mnuToolsSetScanFind.Enabled = True
                End If
            Else
                If tmpMenuItems.Contains(Me.mnuToolsSetScanFind) Then tmpMenuItems.Remove(Me.mnuToolsSetScanFind)
            End If
            tmpMenuItems = Nothing


            ' The checkmarks are reset to the preference stored for the grid that now has focus.
            If IsChild Then
                Me.SetScanActionMenu(gv.Preferences.ScanHow_C)
            ElseIf IsParent Then
                Me.SetScanActionMenu(gv.Preferences.ScanHow_P)
            ElseIf IsList Then
                Me.SetScanActionMenu(gv.Preferences.ScanHow_L)
            End If
        Else
            If Me.mnuPcTools.MenuItems.Contains(Me.mnuToolsSet) Then
                Me.mnuPcTools.MenuItems.Remove(Me.mnuToolsSet)
            End If
        End If

        ' The Add submenu is rebuilt every time. The child grid offers Line Item, the parent grid
        ' and list offer Service Order, and with no grid the submenu is left empty.
        With Me.mnuPcToolsAdd
            .MenuItems.Clear()
            'Add the option from the grid only. 
            'Add the option from that screen.
            If IsChild Then
                .MenuItems.Add(Me.mnuPcToolsAddLine)
            ElseIf IsParent Then
                .MenuItems.Add(Me.mnuPcToolsAddSvc)
            ElseIf IsList Then
                .MenuItems.Add(Me.mnuPcToolsAddSvc)
            End If
        End With
    End Sub

    ''' <summary> Set the orientation dependant on the screen size. 
    ''' Note this is called on (1) initial screen entrance, (2) InputPanel panel availability change and (3) Prefs state change (set to show LineItems only).
    ''' It should NOT be called if a grid's width is changed - an abnormal orientation that can occur only on rare occasions.
    ''' </summary>
    ''' <remarks>Ironically, it is possible to enter this screen with all controls having an abnormal orientation (this form uses two main grids), 
    ''' and go to Input Panel view in one orientation only. Note there are two steps forward, and distinctly one step back.</remarks>
    Public Sub SetOrientation()

        ' Sizes the form to the area PanelBounds returns for the input panel, then limits the
        ' instructions box and, in landscape, the parent grid's height. It then reapplies the
        ' fonts and scrolls the current rows back into view.
        Dim r As Rectangle
        Dim Hgt, HgtCellHdr, HgtColHdrs, HgtBnds, HgtPad, HgtScrlBar, HgtMax As Integer
        ' When screen is viewed using Pocket PC layout (Taskbar at bottom), then the _
        ' form has the space between the top of the screen and the Input Panel area, and _
        ' the form display is designed to fit this taskbar area as well as the workspace area...
        r = Main.PanelBounds(Me, Me.InpPanelPc)
        ' The form runs full screen, where the form window fills the space where Win.CE _ 
        ' normally shows taskbar at top of screen, and space at bottom for inputpanel, if _
        ' a tool like Holster.Net is installed. In those cases, the space drawn which is _
        ' at the bottom of the display if 'Status/OK/Keyboard' normally, is INSTEAD _
        ' drawn, but now (again) at the top of the screen.
        Me.Bounds = New Rectangle(r.X, r.Y, r.Width, r.Height)

        'Choose one orientation only if they are to be doing constant Panel viewing.
        'These forms don't require both Orientation types.
        If Not Me.txtInstructions Is Nothing Then
            ' The instructions box may take at most a third of the form's height. For example, a
            ' 240-pixel form limits it to 80.
            Hgt = CInt(Me.Height / 3)
            If Me.txtInstructions.Height > Hgt Then Me.txtInstructions.Height = Hgt
        End If

        'With the InputPanel open, the grid cell vertical height determines the maximum height of _
        'the top grid, and that the bottom grid (lineitems) need not be visible.
        If Me.Height < Me.Width Then
            ' Runs in landscape only. The parent grid is shortened so at least the child grid's
            ' column header, one row and any scrollbar stay visible below it.
            Dim BoundTop As Integer
            Dim BoundBottom As Integer
            ' 20 pixels is the row height used when the child grid has no cells to measure.
            HgtCellHdr = 20
            HgtColHdrs = 0
            HgtScrlBar = 0
            HgtPad = 0
            ' The splitter between the parent and child grids also has to fit below the parent
            ' grid.
            HgtPad = Me.spParent.Height
            If dgChild.ColumnHeadersVisible Then HgtColHdrs = dgChild.DefaultColumnHeaderHeight
            ' GetCellBounds(0, 0) needs at least one row and one column, so an empty child grid
            ' keeps the 20-pixel default.
            If dgChild.RowCount > 0 And dgChild.ColumnCount > 0 Then
                ' Go to first cell LineItems grid with datatable column/row info included VS the actual vertical area _ 'drawn (endrow), which might be less than the height of a screen row.
                r = Me.dgChild.GetCellBounds(0, 0)
                'HgtCellHdr is a grid's row height (port vs land modes are different).
                HgtCellHdr = r.Height
            End If

            ' Now if the horizontal scrollbar is shown...
            If dgChild.HorizScrollBar.Visible Then
                HgtScrlBar = dgChild.HorizScrollBar.Height
            End If

            ' The sum of: ColumnHeader Height + RowHeader Height + HorzScrollbarHt >= LineItems Height (dgchild)
            HgtBnds = HgtColHdrs + HgtCellHdr + HgtScrlBar
            ' For example, Height 240, parent top 30, header 20, row 18, no scrollbar and a
            ' 3-pixel splitter give 240 - 30 - 38 - 3 = 169. A taller parent grid is cut to 169.
            BoundBottom = Me.Height - Me.dgParentSingleton.Top - HgtBnds - HgtPad
            If Me.dgParentSingleton.Height > BoundBottom Then Me.dgParentSingleton.Height = BoundBottom
        End If


        'grids have 3 fonts sets, combining with two orientations...
        Me.SetAllFonts(Main.gv.Preferences.FontHeight)
        Me.Refresh()
        ' After the re-layout, the current list and child rows are scrolled back into view and
        ' reselected.
        With Me.lstParent
            If .CurrentRowIndex > -1 Then
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = .CurrentRowIndex
                End If
                .Select(.CurrentRowIndex)
            End If
        End With
        With Me.dgChild
            If .CurrentRowIndex > -1 Then
                If .VertScrollBar.Visible Then
                    .VertScrollBar.Value = .CurrentRowIndex
                End If
                .Select(.CurrentRowIndex)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Checks that every added or modified row has inv_by filled before the files are written.
    ''' Which tables are checked depends on whether each grid has a caption for inv_by. It stops at
    ''' the first blank value and shows which work order it belongs to. If neither grid has the
    ''' caption, saving is refused outright.
    ''' </summary>
    Private Function Validate() As Boolean
        Dim drP(), drC() As DataRow
        Dim FldName, MVType, SvcReqHdr, SvcReqDtl, sMvNo As String
        Dim bValidate, bSvcReqHdr, bSvcReqDtl As Boolean
        Dim iRow As Integer
        sMvNo = ""
        ' The field whose caption decides what is checked, and whose value must be present.
        FldName = "inv_by"
        bValidate = True
        SvcReqHdr = Me.dgParentSingleton.CaptionOf(FldName)
        SvcReqDtl = Me.dgChild.CaptionOf(FldName)
        ' A non-empty caption means the grid has this field, so its changed rows must have a value
        ' in it.
        bSvcReqHdr = Not String.IsNullOrEmpty(SvcReqHdr)
        bSvcReqDtl = Not String.IsNullOrEmpty(SvcReqDtl)
        ' Child rows come from the child grid's table. Parent rows come from the table behind the
        ' parent grid's dvData. Only Added and ModifiedCurrent rows are checked.
        drC = Me.dgChild.grdDataTable.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
        drP = Me.dgParentSingleton.dvData.Table.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)

        If bSvcReqHdr AndAlso bSvcReqDtl Then
            ' drP() mvno is actually the move string detail
            For Each MoveRow As DataRow In drP
                ' Both DBNull and an empty string count as missing. For example, an added order
                ' with inv_by blank stops the save and names its l_movenum.
                If MoveRow.Item(FldName) Is System.DBNull.Value OrElse String.IsNullOrEmpty(MoveRow.Item(FldName).ToString) Then
                    sMvNo = MoveRow.Item("l_movenum").ToString
                    bsMsgBox(Me, 725, String.Concat("Please enter your Initials in the main Work Order #", sMvNo, " (", SvcReqHdr, ") before saving."))
                    Return False
                End If
            Next

            For Each MoveRow As DataRow In drC
                If MoveRow.Item(FldName) Is System.DBNull.Value OrElse String.IsNullOrEmpty(MoveRow.Item(FldName).ToString) Then
                    sMvNo = MoveRow.Item("l_movenum").ToString
                    bsMsgBox(Me, 720, String.Concat("Please enter your Initials in the Work Order #", sMvNo, " line item (", SvcReqDtl, ") before saving."))
                    Return False
                End If
            Next
        ElseIf bSvcReqHdr Then
            For Each MoveRow As DataRow In drP
                If MoveRow.Item(FldName) Is System.DBNull.Value OrElse String.IsNullOrEmpty(MoveRow.Item(FldName).ToString) Then
                    sMvNo = MoveRow.Item("l_movenum").ToString
                    bsMsgBox(Me, 725, String.Concat("Please enter your Initials in the main Work Order #", sMvNo, " (", SvcReqHdr, ") before saving."))
                    Return False
                End If
            Next
        ElseIf bSvcReqDtl Then
            For Each MoveRow As DataRow In drC
                If MoveRow.Item(FldName) Is System.DBNull.Value OrElse String.IsNullOrEmpty(MoveRow.Item(FldName).ToString) Then
                    sMvNo = MoveRow.Item("l_movenum").ToString
                    bsMsgBox(Me, 720, String.Concat("Please enter your Initials in the Work Order #", sMvNo, " line item (", SvcReqDtl, ") before saving."))
                    Return False
                End If
            Next
        Else
            ' With inv_by in neither grid, no save can pass validation under this configuration.
            bsMsgBox(Me, 715, "Unable to save. Your configuration does not allow entering your initials. You must redo the configuration.")
            Return False
        End If
        Return bValidate
    End Function

#Region " Scanners"
    ''' <summary>
    ''' Place data into the focused grid, regardless if its an InputBox control or a Grid cell.
    ''' </summary>
    ''' <param name="TheReaderData">The Scanned, input or keyed value.</param>
    Private Sub xHandleReaderData(ByVal TheReaderData As String)
        ' The target grid and scan action are chosen from what has focus: a focused grid uses its
        ' stored preference, and an open edit box forces Data. Without focus, the current
        ' single-grid view decides. In the All view with nothing focused, the user is asked to
        ' pick a cell.
        With Me
            Dim CurValue As String
            ' The parent grid's preference is the starting value. Every branch below, except the
            ' one that exits, replaces it.
            Dim DefaultScanAction As ScanAction = Main.gv.Preferences.ScanHow_P
            Dim dgFocused As bsBaseDataGridClass

            If Me.lstParent.Focused Then
                dgFocused = Me.lstParent
                DefaultScanAction = Main.gv.Preferences.ScanHow_L
            ElseIf Me.dgChild.Focused Then
                dgFocused = Me.dgChild
                DefaultScanAction = Main.gv.Preferences.ScanHow_C
            ElseIf Me.dgParentSingleton.Focused Then
                dgFocused = Me.dgParentSingleton
                DefaultScanAction = Main.gv.Preferences.ScanHow_P
            ElseIf Me.dgParentSingleton.TextBox1.Focused Then
                dgFocused = Me.dgParentSingleton
                DefaultScanAction = ScanAction.AsData
            ElseIf Me.dgChild.TextBox1.Focused Then
                dgFocused = Me.dgChild
                DefaultScanAction = ScanAction.AsData

            ElseIf Me.DisplayState = CurrentDisplay.List Then
                dgFocused = Me.lstParent
                DefaultScanAction = Main.gv.Preferences.ScanHow_L

            ElseIf Me.DisplayState = CurrentDisplay.LineItems Then
                dgFocused = Me.dgChild
                DefaultScanAction = Main.gv.Preferences.ScanHow_C

            ElseIf Me.DisplayState = CurrentDisplay.Parent Then
                dgFocused = Me.dgParentSingleton
                DefaultScanAction = Main.gv.Preferences.ScanHow_P

            Else
                ' Only the All view with no focused grid reaches this point, since every other
                ' state names a grid above.
                Main.bsMsgBox(Me, 877, "Select a grid cell before scanning.", MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' While an input box is open, every scan is treated as data, whatever grid or
            ' preference applies.
            If Main.gv.InputBoxActive Then
                DefaultScanAction = ScanAction.AsData
            End If

            ' Find ScanValue for definition of match at gridcell(x, y)...
            ' *x* must be a returned value of: DataColumnIndexNo - (if a match) .Columns.IndexOf(CurrentCell.ColumnNumber).ColumnName
            ' *y* must be a returned value of: DataRowIndexNo.
            Dim rowFound, colFound As Integer
            rowFound = -1
            colFound = -1


            'If looking for Asset to take
            If dgFocused.Equals(Me.dgChild) And DefaultScanAction = ScanAction.AsFind Then
                ' Before the general search, a Find on the line-item grid first looks for the
                ' value in the child grid, column by column. A hit moves the child cursor there.
                ' With no hit, the search switches to the list, so scanning an order number while
                ' on the line items can still find the order.
                Dim c, r As Integer
                Dim HasHeader As Boolean = False
                Dim ThisGridCell As New DataGridCell
                'Find the tag starting at the top-left and faning out by column to the far right
                'and down to the bottom for each column
                rowFound = -1
                colFound = -1
                ' Cells are compared uppercased and trimmed, and the grid is searched column by
                ' column. Each inner Exit For is followed by a check of rowFound, so the first
                ' match ends both loops.
                For c = 0 To dgFocused.ColumnCount - 1
                    For r = 0 To dgFocused.RowCount - 1
                        CurValue = dgFocused.Item(r, c).ToString.ToUpper.Trim
                        If CurValue = TheReaderData Then
                            Me.dgChild.CurrentCell = New DataGridCell(r, c) 'Automatic move to row with Asset Tag match
                            rowFound = r
                            Exit For
                        End If
                    Next
                    If rowFound > -1 Then Exit For
                Next
                If rowFound = -1 Then
                    'Try the default action
                    dgFocused = Me.lstParent
                End If
            End If

            ' The scan is normalised the same way as the cell values, so matches ignore case and
            ' surrounding spaces.
            TheReaderData = TheReaderData.ToUpper.Trim
            ' Scan each from the corner (order of columns given in 'upper left to right then down').
            If DefaultScanAction = ScanAction.AsFind Then
                ' Find ScanValue for definition of match at gridcell(x, y)...
                ' *x* must be a returned value of: DataColumnIndexNo - (if a match) .Columns.IndexOf(CurrentCell.ColumnNumber).ColumnName
                ' *y* must be a returned value of: DataRowIndexNo.
                rowFound = -1
                colFound = -1

                ' Find takes the first match, searching each column top to bottom, left to right.
                ' The match becomes the current cell, and its column can switch the view.
                For i As Integer = 0 To dgFocused.ColumnCount - 1
                    For j As Integer = 0 To dgFocused.RowCount - 1
                        CurValue = dgFocused.Item(j, i).ToString.ToUpper.Trim

                        If CurValue = TheReaderData Then
                            dgFocused.CurrentCell = New DataGridCell(j, i)
                            Dim dg As DataGridColumnStyle = dgFocused.CurrentTableStyle.GridColumnStyles(i)
                            ' A match in asset_no opens the LineItems view and a match in
                            ' l_movenum opens the Parent view. A match in any other column only
                            ' moves the cursor. The switch goes through the DisplayState setter,
                            ' so it does not happen if a grid refuses to commit its edits.
                            If dg.MappingName.ToLower = "asset_no" Then
                                Me.DisplayState = CurrentDisplay.LineItems
                            ElseIf dg.MappingName.ToLower = "l_movenum" Then
                                Me.DisplayState = CurrentDisplay.Parent
                            End If
                            Exit Sub
                        End If
                    Next
                Next

                ' If we get this far, no match was found.
                ' Try redefining searchcriteria and redefine current cell from criteria,
                ' or ask user what to do next.
                Main.MakeBeep(GlobalVars.BeepType.ScanRejected)
                ' No cell matched anywhere in the target grid. The user is pointed to the Add menu
                ' in case the item is new.
                Main.bsMsgBox(Me, 730, String.Concat("[", TheReaderData, "] Not Found. If this is a new Service item, select 'Tools'->'Add'->Service or Line Item."))
                Exit Sub
            ElseIf DefaultScanAction = ScanAction.AsCompletion Then
                ' Find ScanValue for definition of match at gridcell(x, y)...
                ' *x* must be a returned value of: DataColumnIndexNo - (if a match) .Columns.IndexOf(CurrentCell.ColumnNumber).ColumnName
                ' *y* must be a returned value of: DataRowIndexNo.
                Dim colComplete, rowComplete As Integer
                rowComplete = -1
                colComplete = -1
                ' In an input grid each field is a row, so "complete" is looked up as a row index.
                ' "true" is written in the editable column, and the scanned value itself is not
                ' used.
                If dgFocused.GridStyle = GridType.InputGrid Then
                    'Children must search for the fieldname, having the Task Text in col 0

                    rowComplete = dgFocused.DataSourceIndexOf("complete")
                    ' A grid without a "complete" field cannot record completion, so the scan is
                    ' rejected.
                    If (rowComplete < 0) Then
                        Main.MakeBeep(GlobalVars.BeepType.ScanRejected)
                        Main.bsMsgBox(Me, 547, "Sorry, there is no Completion field here.")
                        Exit Sub
                    End If

                    colComplete = dgFocused.LockEditsToColumn

                    dgFocused.CurrentCell = New DataGridCell(rowComplete, colComplete)
                    ' Writes "true" into the completion row of the editable column and moves the
                    ' cursor down.
                    dgFocused.SaveToCell("true", Direction.Down)

                ElseIf dgFocused.GridStyle = GridType.EditGrid Then
                    'For each field - search for the task name, then looking in same column for a 'true'
                    colComplete = dgFocused.DataSourceIndexOf("complete")

                    ' An edit grid must have a "complete" column before its rows are searched for
                    ' the scanned value.
                    If (colComplete < 0) Then
                        'Implies the lineitem table does not allow for completion
                        Main.MakeBeep(GlobalVars.BeepType.ScanRejected)
                        Main.bsMsgBox(Me, 547, "Sorry, there is no Completion field here.")
                    Else
                        rowFound = -1
                        colFound = -1
                        ' The first cell matching the scan becomes the current cell, and "true" is
                        ' saved there with the cursor moving down.
                        For colFound = 0 To dgFocused.ColumnCount - 1
                            For rowComplete = 0 To dgFocused.RowCount - 1
                                CurValue = dgFocused.Item(rowComplete, colFound).ToString.ToUpper.Trim
                                If CurValue = TheReaderData Then
                                    rowFound = rowComplete
                                    dgFocused.CurrentCell = New DataGridCell(rowFound, dgFocused.GetGridColumnNo("complete"))
                                    dgFocused.SaveToCell(dgFocused.CurrentCell, "true", Direction.Down)
                                    Exit Sub
                                End If
                            Next
                        Next
                        Main.MakeBeep(GlobalVars.BeepType.ScanRejected)
                        Main.bsMsgBox(Me, 730, String.Concat("[", TheReaderData, "] Not Found. If this is a new Service item, select 'Tools'->'Add'->Service or Line Item."))
                    End If
                End If

            ElseIf DefaultScanAction = ScanAction.AsData Then
                ' Find ScanValue for definition of match at gridcell(x, y)...
                ' *x* must be a returned value of: DataColumnIndexNo - (if a match) .Columns.IndexOf(CurrentCell.ColumnNumber).ColumnName
                ' *y* must be a returned value of: DataRowIndexNo.
                Dim MostRecentCellStored As DataGridCell = dgFocused.MostRecentCell
                ' A grid whose edits are locked to one column always receives data in that column,
                ' whatever column was last clicked.
                If dgFocused.LockEditsToColumn > -1 Then MostRecentCellStored.ColumnNumber = dgFocused.LockEditsToColumn

                ' If the Focuscontrol is not defined, then we need to find the focus cell...
                If MostRecentCellStored.RowNumber > -1 And MostRecentCellStored.ColumnNumber > -1 Then
                    ' Data scans go to the cell most recently used. Any exception while applying
                    ' the scan only gives the rejected beep.
                    Try


                        ' If the msgbox is open, no (re) entry into FALLS thru to editcell should be allowed.
                        If Main.gv.InputBoxActive Then
                            ' An open input box gets the scan through this field rather than a
                            ' grid cell. The beep confirms the scan was accepted.
                            Me.dlgYncTextIfScanned = TheReaderData
                            Main.MakeBeep(GlobalVars.BeepType.ScanAccepted)
                        ElseIf Not dgFocused.Equals(Me.dgChild) And Not dgFocused.Equals(Me.dgParentSingleton) Then
                            ' Data scans can only fill the parent or child grid, so the list
                            ' rejects them.
                            Main.MakeBeep(GlobalVars.BeepType.ScanRejected)
                        Else
                            ' The row holding the per-field rules is taken from the grid that has
                            ' focus. Its rxpattern and rxreplace reshape the scan before it is
                            ' stored.
                            Dim drFOCUSrule As DataRow = dgFocused.grdDataRow(Me.dgParentSingleton.dtInputRowNumber)
                            If dgFocused.Equals(Me.dgParentSingleton) Then
                                drFOCUSrule = Me.dgParentSingleton.dtInput.Rows(Me.dgParentSingleton.dtInputRowNumber)
                            ElseIf dgFocused.Equals(Me.dgChild) Then
                                drFOCUSrule = Me.dgChild.dtInput.Rows(Me.dgChild.dtInputRowNumber)
                            End If
                            Dim s1, s2 As String
                            s1 = drFOCUSrule.Item("rxpattern").ToString
                            s2 = drFOCUSrule.Item("rxreplace").ToString
                            ' The replacement runs only if a pattern or a replacement is present.
                            ' For example, a pattern ^0+ with an empty replacement would turn
                            ' 00123 into 123.
                            If s1.Length > 0 Or s2.Length > 0 Then
                                TheReaderData = System.Text.RegularExpressions.Regex.Replace(TheReaderData, s1, s2)
                            End If

                            If dgFocused.Equals(Me.dgParentSingleton) Then
                                ' An open edit box just receives the text, and its own key
                                ' handling saves it. Otherwise the value is saved to the cell
                                ' directly and related fields are filled from the lookup.
                                If dgFocused.TextBox1.Visible Then
                                    dgFocused.TextBox1.Text = TheReaderData ' Due to keystroke input of grid, save cell data when grid changes.
                                    Main.MakeBeep(GlobalVars.BeepType.ScanAccepted)
                                    ' Due to keystroke event in FormGrid, 'save' happened already...
                                Else
                                    dgParentSingleton.SaveToCell(TheReaderData, Direction.None)
                                    Main.MakeBeep(GlobalVars.BeepType.ScanAccepted)
                                    Main.FillInRelatedFieldsFromLookupV3(Me.dgParentSingleton, MostRecentCellStored, Me.grdLookupWm)
                                End If
                                ' After a data scan on the parent grid the cursor moves to the
                                ' next field, so field after field can be scanned in a row.
                                dgParentSingleton.MoveToNextCell(1) ' move to next cell
                                Me.dgParentSingleton.Focus() 'LookupWm's VISIBLE script can be inadvertantly disabled
                                Me.dgParentSingleton.Refresh()
                            ElseIf dgFocused.Equals(Me.dgChild) Then
                                ' The child grid's popups are closed before saving so the value
                                ' goes into the remembered cell.
                                Me.dgChild.CloseAllPopups(False)
                                If Me.Visible Then Me.Focus()
                                ' Saves to the stored cell rather than the current one, since
                                ' closing popups and moving focus can change the current cell.
                                dgChild.SaveToCell(MostRecentCellStored, TheReaderData, Direction.None)
                                Main.MakeBeep(GlobalVars.BeepType.ScanAccepted)
                                Main.FillInRelatedFieldsFromLookupV3(Me.dgChild, MostRecentCellStored, Me.grdLookupWd)
                                ' On any row but the last, the cursor returns to the same cell.
                                If MostRecentCellStored.RowNumber < Me.dgChild.RowCount - 1 Then
                                    Me.dgChild.MoveToCell(New DataGridCell(MostRecentCellStored.RowNumber, MostRecentCellStored.ColumnNumber))
                                End If
                                Me.dgChild.Focus()
                                Me.dgChild.Refresh()
                            End If
                        End If
                    Catch ex As Exception
                        Main.MakeBeep(GlobalVars.BeepType.ScanRejected)
                    End Try
                Else
                    Main.MakeBeep(GlobalVars.BeepType.ScanRejected)
                    'Handle any other ScanValue result types.
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Runs when the reader reports data. A successful read is handled on this form and the reader
    ''' is armed again for the next scan.
    ''' </summary>
    Private Sub MyReader_ReadNotify(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim myData As Symbol.Barcode.ReaderData = TeltaLio.DraraDor.SymbolDevice.Scanner.MyReaderData
        If myData.Result = Symbol.Results.SUCCESS Then
            xHandleReaderData(myData.Text)
            TeltaLio.DraraDor.SymbolDevice.Scanner.StartRead() 'Turn it back on for the next data...
        End If
    End Sub
#End Region


#Region "Power Handlers"
    Private Sub Power_ToOn(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke from WaitThreadProc. It closes the form as a LowPower
    ''' exit.
    ''' </summary>
    Private Sub Power_ToOff(ByVal sender As Object, ByVal e As System.EventArgs)
        CancelInput()
    End Sub

    ''' <summary>
    ''' Signals the worker to leave its loop within one 100 ms wait, then cancels the power
    ''' registration if one was made.
    ''' </summary>
    Public Sub StopPowerMessages()
        EventModify(m_evtQuit, EventFlags.EVENT_SET)
        If RequestPowerNotificationHandle <> 0 Then _
         StopPowerNotifications(RequestPowerNotificationHandle)
    End Sub

    ''' <summary>
    ''' Quit event polled by WaitThreadProc. It stays set once StopPowerMessages sets it.
    ''' </summary>
    Private m_evtQuit As Integer
    ''' <summary>
    ''' Worker thread running WaitThreadProc.
    ''' </summary>
    Private m_th As Thread
    ''' <summary>
    ''' Write-side queue handle registered for power notifications. The worker opens its own read
    ''' handle by the same name.
    ''' </summary>
    Private m_hQueue As Integer

    ''' <summary>
    ''' The quit event must exist before the worker starts, because the worker polls it at once. The
    ''' queue is created and registered before the worker opens it by name for reading. Only
    ''' PBT_TRANSITION broadcasts are requested.
    ''' </summary>
    Public Sub StartPowerMessages()
        '' create event to terminate the worker thread
        m_evtQuit = CreateEvent(0, True, False, Nothing)
        m_th = New Thread(AddressOf WaitThreadProc)

        '' create message queue for communication with the worker thread
        Dim opts As New MSGQUEUEOPTIONS
        ' Sets dwSize and the queue limits. bReadAccess stays 0 for this write handle.
        opts.Initialize()
        m_hQueue = CreateMsgQueue("PowerEventWaitQueue", opts)
        RequestPowerNotificationHandle = RequestPowerNotifications(m_hQueue, PowerEventType.PBT_TRANSITION)

        '' start the worker thread
        m_th.Start()
    End Sub

#End Region


#Region "Form Events Properties Procedures Functions"

    Private Sub frmParentChild_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Power watching starts before the scanner so a power-off during setup still closes the
        ' form.
        Me.StartPowerMessages()
        ' With a scanner in use, reads are sent to this form's MyReader_ReadNotify. If the reader
        ' cannot be started, the program switches to simulated scanning for the rest of the
        ' session and warns the user once, and later forms skip the hardware.
        If Main.gv.SimulatingScanner = False Then

            If TeltaLio.DraraDor.SymbolDevice.Scanner.InitReader Then
                TeltaLio.DraraDor.SymbolDevice.Scanner.DeviceID = Main.gv.DeviceID
                Me.ReaderFormEventHandler = New EventHandler(AddressOf Me.MyReader_ReadNotify)
                TeltaLio.DraraDor.SymbolDevice.Scanner.MyEventHandler = Me.ReaderFormEventHandler
                TeltaLio.DraraDor.SymbolDevice.Scanner.StartRead()
                Main.gv.SimulatingScanner = False
            Else
                Main.gv.SimulatingScanner = True
                Main.bsMsgBox(Me, 0, "Reader hardware not detected.", MsgBoxStyle.Critical)
            End If
        End If

        'Enable these settings before setting Fonts...
        If Me.lstParent.Visible Then
            ' Columns are sized here because RefreshDisplay is not called during Load.
            Me.lstParent.SetColumnWidthsAsPerPreferences()
        End If
        If Me.dgChild.Visible Then
            Me.dgChild.SetColumnWidthsAsPerPreferences()
        End If

        SetFocus()

    End Sub

    ''' <summary>
    ''' The layout is always saved. Closing with the close box or Cancel asks whether to discard
    ''' input. Yes closes, No tells the user to save and stays, and Cancel stays. Any other exit,
    ''' such as LowPower, closes without asking. A close stops power watching and the reader and
    ''' rejects every pending change in bsWd and bsWm, so input that was not saved is lost.
    ''' </summary>
    Public Function ReadyToCloseForm(ByVal XitMethod As GlobalVars.ExitSource) As Boolean
        Dim ReadyToClose As Boolean = True
        SaveControlLocations()

        If XitMethod = GlobalVars.ExitSource.CloseBox Or XitMethod = GlobalVars.ExitSource.CancelButton Then
            ' IncludeCancelOption True and ContinuingNotClosingForm False give the "returning to
            ' Main screen" wording with Yes, No and Cancel.
            Select Case Me.OkToDiscardAllInput(True, False)
                Case MsgBoxResult.Yes
                    'All is ok to close form - but not necessarily quit the application!
                Case MsgBoxResult.No
                    ' No means the user does not want to discard, so the form stays open and they
                    ' are told to save first.
                    Main.bsMsgBox(Me, 82, "Please Save any input before returning to Main screen.", MsgBoxStyle.OkOnly)
                    ReadyToClose = False
                Case MsgBoxResult.Cancel
                    ReadyToClose = False
                Case Else
            End Select
        End If

        ' Cleanup runs only when the form will close, since the Closing handler cancels the close
        ' otherwise.
        If ReadyToClose Then
            Me.StopPowerMessages()

            ' The reader is shut down and this form's handler reference dropped, so later scans do
            ' not reach a closed form.
            TeltaLio.DraraDor.SymbolDevice.Scanner.TermReader()
            Me.ReaderFormEventHandler = Nothing

            'Clear out everything!
            Me.dgParentSingleton.CloseAllPopups(False)
            Me.dgChild.CloseAllPopups(False)
            ' Every pending change in both tables is thrown away. Data saved to file earlier is
            ' not affected.
            gv.bsWd.RejectChanges()
            gv.bsWm.RejectChanges()
            SetAvailableScanActions(Nothing)
        End If
        Return ReadyToClose
    End Function

    ''' <summary>
    ''' Whichever path started the close sets ExitMethod first. If ReadyToCloseForm says no, the
    ''' close is cancelled.
    ''' </summary>
    Private Sub frmParentChild_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'Called when the form is being closed
        'Determines if the form is ready for the ExitMethod being used to be called
        If Not ReadyToCloseForm(ExitMethod) Then
            'If not ready, return the form and don't close
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Copies the named fields from each order into its added or modified line items. Names missing
    ''' from either table are removed from the caller's list first. Line items without a movenum, or
    ''' whose order is not found, are skipped. The parent's value always overwrites the child's,
    ''' even when the parent's is empty.
    ''' </summary>
    Public Sub CopySomeFromWmToChangedWd(ByVal FldNames As ArrayList)
        Dim i As Integer
        'Drop field names that are not in both tables.
        For i = FldNames.Count - 1 To 0 Step -1
            ' The loop runs from the end so RemoveAt does not skip the entry that moves into the
            ' removed slot.
            If Not gv.bsWm.Columns.Contains(CStr(FldNames(i))) OrElse _
            Not gv.bsWd.Columns.Contains(CStr(FldNames(i))) Then
                FldNames.RemoveAt(i)
            End If
        Next

        If FldNames.Count > 0 Then
            Dim childRows2save() As DataRow
            ' Only changed or added line items are updated, so rows already on file keep their
            ' values.
            childRows2save = gv.bsWd.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
            For Each rowChild As DataRow In childRows2save
                Dim newMoveNum, oldmoveNum As Object
                oldmoveNum = rowChild.Item("l_movenum")
                ' A line item with no l_movenum has no order to copy from.
                If Not (oldmoveNum Is System.DBNull.Value) AndAlso Not (oldmoveNum Is Nothing) Then

                    ' DataView.Find searches the view's sort key, so bsWmView must be sorted by
                    ' l_movenum for this lookup to match orders.
                    Dim parentRowNumber As Integer = gv.bsWmView.Find(oldmoveNum) 'NOTE: Should be the same as calling Currency Manager Position.
                    If parentRowNumber > -1 Then
                        Dim rowParent As DataRow
                        rowParent = gv.bsWmView(parentRowNumber).Row
                        Dim strFldName As String
                        For Each strFldName In FldNames
                            rowChild.Item(strFldName) = rowParent.Item(strFldName)
                        Next
                    End If


                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each time the form is activated, the list selects row 0 if it has no current row, or
    ''' reselects its current row.
    ''' </summary>
    Private Sub frmParentChild_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If Not Me.lstParent Is Nothing Then
            If Me.lstParent.CurrentRowIndex < 0 Then
                If Me.lstParent.RowCount > 0 Then
                    Me.lstParent.Select(0)
                End If
            ElseIf Me.lstParent.CurrentRowIndex > -1 Then
                'Some lists will be empty
                Me.lstParent.Select(Me.lstParent.CurrentRowIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The form repaints, then focus is passed to the grid that matches the display state.
    ''' </summary>
    Private Sub frmParentChild_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        Me.Refresh()
        SetFocus()
    End Sub

    ''' <summary>
    ''' Every resize after start-up recomputes the layout for the new size.
    ''' </summary>
    Private Sub frmParentChild_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Not Me.StartingUp Then SetOrientation()
    End Sub

    ''' <summary>
    ''' The input panel opening or closing changes the space available, so the layout is redone
    ''' while work is active.
    ''' </summary>
    Private Sub InpPanelPc_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpPanelPc.EnabledChanged
        If Main.gv.fWorkActive Then SetOrientation()
    End Sub


    ''' <summary>
    ''' ExitMethod is set before DialogResult, so the Closing handler asks whether to discard input.
    ''' Setting DialogResult closes the form when it is shown as a dialog.
    ''' </summary>
    Private Sub mnuPcCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPcCancel.Click
        Me.ExitMethod = GlobalVars.ExitSource.CancelButton
        Me.DialogResult = DialogResult.Cancel
    End Sub


    ''' <summary>
    ''' Each font item applies its size to every grid and header control and updates the checkmarks.
    ''' </summary>
    Private Sub mnuPcFont12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPcFont12.Click
        Me.SetAllFonts(12)
    End Sub

    Private Sub mnuPcFont10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPcFont10.Click
        Me.SetAllFonts(10)
    End Sub

    Private Sub mnuPcFont8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPcFont8.Click
        Me.SetAllFonts(8)
    End Sub

    Private Sub mnuPcSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPcSave.Click
        ' AlwaysShowDialog True shows the summary even with no changes. Then YncTheEdits answers
        ' No, so only a Yes with pending edits writes the files.
        If Me.OkToSaveAllInput(False, True, True) = MsgBoxResult.Yes Then
            Me.SaveAllToFile()
        End If
    End Sub

    Private Sub mnuPcToolsAddLine_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPcToolsAddLine.Click
        ' A line item needs an order to belong to, so a selected list row is required.
        If lstParent.CurrentRowIndex < 0 Then
            Main.bsMsgBox(Me, 387, "Please first select a Service Order.", MsgBoxStyle.Exclamation)
            Return
        End If

        Dim strMvNum As String = Me.lstParent.grdDataRow(lstParent.CurrentRowIndex).Item("l_movenum").ToString
        ' Adding a line item marks its order as not complete.
        Me.lstParent.grdDataRow(Me.lstParent.CurrentRowIndex)("complete") = False
        Dim drRows() As DataRow
        ' All existing line items of this order are read from the full bsWd table, not just the
        ' child grid's view. Quotes in the movenum are doubled for the filter.
        drRows = gv.bsWd.Select("l_movenum='" & strMvNum.Replace("'", "''") & "'")
        ' CInt throws if any existing l_lineno is DBNull or not a number.
        Dim maxLine As Integer = -1
        For Each dr As DataRow In drRows
            Dim l_lineno As Integer = CInt(dr.Item("l_lineno"))
            If l_lineno > maxLine Then maxLine = l_lineno
        Next
        Dim strL_lineno As String = Format(maxLine + 1, "000")
        Dim i, j As Integer
        i = -1
        j = -1
        ' A new line item carries tr_mvact "A", its order's movenum, the new number and complete
        ' False.
        Dim r1 As DataRow = gv.bsWd.NewRow
        r1("tr_mvact") = "A"
        r1("l_movenum") = strMvNum
        r1("l_lineno") = strL_lineno
        r1("complete") = False
        ' Any selected child rows are unselected before the new row is added.
        For j = 0 To Me.dgChild.RowCount - 1
            If Me.dgChild.IsSelected(j) Then Me.dgChild.UnSelect(j)
        Next
        gv.bsWd.Rows.Add(r1)
        ' The new row is found in the child grid by its line number and made current. Focus moves
        ' to it only when the child grid is visible.
        For i = 0 To Me.dgChild.RowCount - 1 'set the current cell to the added line item
            If Me.dgChild.grdDataRow(i).Item("l_lineno").ToString = strL_lineno Then
                Me.dgChild.CurrentRowIndex = i
                If Me.dgChild.Visible Then
                    Me.Focus()
                    Me.dgChild.Focus()
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a new order to bsWm, makes it the current list row and focuses the list if it is
    ''' visible.
    ''' </summary>
    Private Sub mnuPcToolsAddSvc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPcToolsAddSvc.Click
        'Add new line to gv.bsWm and then move the lstParent grid to it
        Dim i As Integer = -1
        Dim j As Integer = -1
        ' The movenum is built from the current day of the month, hour, minute and second. For
        ' example, the 5th at 14:03:09 gives "05140309". Two orders added within the same second
        ' get the same value.
        Dim strMvNum As String = Format(Now, "ddHHmmss")
        Dim r1 As DataRow = gv.bsWm.NewRow
        r1("tr_mvact") = "A"
        r1("l_movenum") = strMvNum
        r1("complete") = False
        ' The parent grid keeps its order as a position in the sorted view, which the new row can
        ' shift, so its pending input is saved (silently, as moving the list does) beforehand.
        Me.dgParentSingleton.SetTableRow(Me.dgParentSingleton.dvDataRowNumber, True)
        ' The row is added to bsWm, then found in the list by reference, since its position
        ' depends on the list's sort. The desktop grid keeps its current order when the row goes in
        ' before it, which moves its row: that move must not prompt either.
        Dim ACN0 As MsgBoxResult = Me.AutoAnswerCellChange : Me.AutoAnswerCellChange = MsgBoxResult.No
        gv.bsWm.Rows.Add(r1)
        Me.AutoAnswerCellChange = ACN0
        For i = 0 To Me.lstParent.RowCount - 1
            Dim r2 As DataRow = Me.lstParent.grdDataRow(i)
            If r1.Equals(r2) Then
                ' The previous auto-answer is saved and No is set, so the row changes below move
                ' the list without a save prompt and without saving.
                Dim ACN As MsgBoxResult = Me.AutoAnswerCellChange
                Me.AutoAnswerCellChange = MsgBoxResult.No
                Try
                    ' Passing through row 0 first makes the index change even if the new row lands
                    ' at the index that was already current.
                    Me.lstParent.CurrentRowIndex = 0
                    Me.lstParent.CurrentRowIndex = i 'Set the current cell to the added record
                Catch ex As Exception
                    Throw
                End Try

                ' The previous auto-answer is restored, so later row changes prompt again.
                Me.AutoAnswerCellChange = ACN

                ' The new row is scrolled into view, selected and given focus, but only when the
                ' list is visible.
                If Me.lstParent.Visible Then
                    If Me.lstParent.VertScrollBar.Visible Then
                        Me.lstParent.VertScrollBar.Value = Me.lstParent.CurrentRowIndex
                    End If
                    Me.lstParent.Select(Me.lstParent.CurrentRowIndex)
                    Me.Focus()
                    Me.lstParent.Focus()
                End If

                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Every view menu goes through the DisplayState setter, which commits the grids and redraws.
    ''' The other three below do the same.
    ''' </summary>
    Private Sub mnuPcToolsViewAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPcToolsViewAll.Click
        Me.DisplayState = CurrentDisplay.All
    End Sub

    Private Sub mnuPcToolsViewChild_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPcToolsViewChild.Click
        Me.DisplayState = CurrentDisplay.LineItems
    End Sub

    Private Sub mnuPcToolsViewList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPcToolsViewList.Click
        Me.DisplayState = CurrentDisplay.List
    End Sub

    Private Sub mnuPcToolsViewParent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPcToolsViewParent.Click
        Me.DisplayState = CurrentDisplay.Parent
    End Sub

    ''' <summary>
    ''' Each scan menu updates the checkmarks and the stored preference for the current view.
    ''' </summary>
    Private Sub mnuToolsSetScanFind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsSetScanFind.Click
        Me.SetScanActionMenu(ScanAction.AsFind)
    End Sub

    Private Sub mnuToolsSetScanData_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsSetScanData.Click
        Me.SetScanActionMenu(ScanAction.AsData)
    End Sub

    Private Sub mnuToolsSetScanCompletion_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsSetScanCompletion.Click
        Me.SetScanActionMenu(ScanAction.AsCompletion)
    End Sub

    ''' <summary>
    ''' Dragging a splitter while the form is shown saves the layout. SaveControlLocations stores
    ''' bounds only in the All view.
    ''' </summary>
    Private Sub spLstParent_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles spLstParent.Resize

        If Me.Visible Then
            SaveControlLocations()
        End If
    End Sub

    Private Sub spParent_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles spParent.Resize

        If Me.Visible Then
            SaveControlLocations()
        End If
    End Sub

#Region "Focus Events"
    ''' <summary>
    ''' The Scan and Add menus follow focus: a grid that gets focus offers its actions, and losing
    ''' focus clears them.
    ''' </summary>
    Private Sub dgChild_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles dgChild.GotFocus
        SetAvailableScanActions(Me.dgChild)
    End Sub

    Private Sub dgChild_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles dgChild.LostFocus
        SetAvailableScanActions(Nothing)
    End Sub

    ''' <summary>
    ''' After a child cell is saved, related fields are filled from the line-item lookup. A change
    ''' in "complete" also updates the order's completion status.
    ''' </summary>
    Private Sub dgChild_OnCellSave(ByVal sender As Object, ByVal e As grdOnSaveEventArgs) Handles dgChild.OnCellSave
        Dim FldName As String
        ' The saved column's mapping name identifies which field changed.
        FldName = Me.dgChild.GridColumnInfo(e.DataGridCell.ColumnNumber, GridColumnXInfo.MappingName)
        FillInRelatedFieldsFromLookupV3(Me.dgChild, e.DataGridCell, Me.grdLookupWd)

        If FldName = "complete" Then
            'set the status of the Parent record based upon the 'complete' field of the child lines


            'Get all the child rows
            Dim ChildrenComplete As Boolean = True
            Dim r1 As DataRow
            Dim idx As Integer
            ' The child view is filtered to the selected order by SetFilters, so this checks every
            ' line item of that order. For example, with three lines, checking the last open one
            ' makes ChildrenComplete True.
            For idx = 0 To Me.dgChild.grdDataView.Count - 1
                r1 = Me.dgChild.grdDataView()(idx).Row
                If Not CBool(r1.Item("complete")) Then
                    ChildrenComplete = False
                    Exit For
                End If
            Next

            'Set the matching parent row state (if unchecked and all 'c'omplete, then 'true', else 'false'
            Dim r2 As DataRow
            Dim ParentRowExists As Boolean = False

            ' The parent grid holds one row per field. The "complete" row is found by the text in
            ' its field column.
            For idx = 0 To Me.dgParentSingleton.grdDataView.Count - 1
                r2 = Me.dgParentSingleton.grdDataView.Item(idx).Row
                If r2.Item("field").ToString.ToLower = "complete" Then
                    ' The parent's value is written only when it differs, as "Y" for all lines
                    ' complete and "N" otherwise. Focus then goes back to the child grid.
                    If IsTrue(r2.Item("value").ToString) <> ChildrenComplete Then
                        'set the parent status to be the same as the child status  and exit the sub
                        Dim manip As New DataGridCell(idx, Me.dgParentSingleton.GetGridColumnNo("value"))
                        ParentRowExists = True
                        If ChildrenComplete Then
                            Me.dgParentSingleton.SaveToCell(manip, "Y", Direction.None)
                        Else
                            Me.dgParentSingleton.SaveToCell(manip, "N", Direction.None)
                        End If
                        Me.dgParentSingleton.Refresh()
                        Me.dgChild.Focus()
                    Else
                        ParentRowExists = True
                    End If
                    Exit For
                End If
            Next
            ' If the parent grid has no "complete" row, the flag is set directly on the order's
            ' row behind the list, and only when it changed.
            If Not ParentRowExists Then
                'Add a new 'complete' row to the bsRcX datatable
                If True Then
                    r2 = Me.lstParent.dvData(Me.lstParent.CurrentRowIndex).Row
                    Dim lastSaveStatus As Boolean = CBool(r2.Item("complete"))
                    If lastSaveStatus <> ChildrenComplete Then r2.Item("complete") = ChildrenComplete
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The parent grid offers only the Data scan action and Add &gt; Service Order while it has
    ''' focus.
    ''' </summary>
    Private Sub dgParent_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles dgParentSingleton.GotFocus
        SetAvailableScanActions(Me.dgParentSingleton)
    End Sub
    Private Sub dgParentSingleton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgParentSingleton.KeyDown

    End Sub

    ''' <summary>
    ''' Losing focus removes the Set menu until another grid takes focus.
    ''' </summary>
    Private Sub dgParent_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles dgParentSingleton.LostFocus
        SetAvailableScanActions(Nothing)
    End Sub

    ''' <summary>
    ''' After a parent cell is saved, related fields are filled from the order lookup.
    ''' </summary>
    Private Sub dgParent_OnCellSave(ByVal sender As Object, ByVal e As grdOnSaveEventArgs) Handles dgParentSingleton.OnCellSave
        Main.FillInRelatedFieldsFromLookupV3(Me.dgParentSingleton, e.DataGridCell, Me.grdLookupWm)
    End Sub

#End Region

#Region "Lookup Grids"

    ' The lookupgrid cell change should initiate a row change when the focus changes
    ' from the save-changed-value/FillRelatedFieldsWhenLookupGridChanges
    ' to the DBcheck/filter on new movenum? 
    Private Sub grdLookupWm_OnSave(ByVal sender As Object, ByVal e As grdOnLookupSaveEventArgs) Handles grdLookupWm.OnSave
        ' A lookup choice for the parent grid moves its cursor to the next field. Cancel from that
        ' move closes the form, and ExitMethod decides how the close is handled.
        If e.ReferringGrid.Equals(Me.dgChild) Then
            'No lookups for child grid
        ElseIf e.ReferringGrid.Equals(Me.dgParentSingleton) Then
            If Me.dgParentSingleton.MoveToNextCell(1) = MsgBoxResult.Cancel Then
                Me.DialogResult = DialogResult.Cancel
            End If
        End If
    End Sub


    ''' <summary>
    ''' Same handling as the order lookup: only choices made for the parent grid move its cursor.
    ''' </summary>
    Private Sub grdLookupWd_OnSave(ByVal sender As Object, ByVal e As grdOnLookupSaveEventArgs) Handles grdLookupWd.OnSave
        If e.ReferringGrid.Equals(Me.dgChild) Then
        ElseIf e.ReferringGrid.Equals(Me.dgParentSingleton) Then
            If Me.dgParentSingleton.MoveToNextCell(1) = MsgBoxResult.Cancel Then
                Me.DialogResult = DialogResult.Cancel
            End If
        End If
    End Sub

#End Region '/Lookup Grids


#End Region 'Form Events Properties Procedures Functions


#Region "Events Properties Procedures Functions lstParent"

    ''' <summary>
    ''' When the list moves to a different row, the user is asked to save. Yes saves and moves the
    ''' list back if the save fails. No moves on with edits left pending. Cancel moves back and
    ''' stops. In every case except Cancel, the line items are then filtered to the row now current.
    ''' </summary>
    Private Sub lstParent_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstParent.CurrentCellChanged
        Try
            ' LastListRow is -1 on the first event and after a move back made in code, so neither
            ' case prompts.
            Dim LstRowNumber As Integer = Me.lstParent.CurrentRowIndex
            Dim BeepOk As Boolean = True

            'CheckbeforeRowChange
            If Me.LastListRow <> LstRowNumber And Me.LastListRow > -1 Then
                'We have changed the current row so ....

                Select Case OkToSaveAllInput(True, True)
                    Case MsgBoxResult.Yes 'Do not go back to the original row but save, then reset the controls
                        ' When the save fails, the list returns to the previous row. LastListRow
                        ' is cleared first, so the event raised by that move does not prompt
                        ' again.
                        If Me.SaveAllToFile() <> MsgBoxResult.Yes Then
                            LstRowNumber = Me.LastListRow
                            Me.LastListRow = -1
                            Me.lstParent.CurrentRowIndex = LstRowNumber
                        End If
                    Case MsgBoxResult.No
                    Case MsgBoxResult.Cancel
                        ' Cancel restores the previous row. The event raised by that assignment
                        ' runs SetFilters for it, so this one exits.
                        LstRowNumber = Me.LastListRow
                        Me.LastListRow = -1
                        Me.lstParent.CurrentRowIndex = LstRowNumber
                        Exit Sub
                End Select
            End If

            ' The line items and parent fields are refiltered for the current row, and the row is
            ' remembered for the next change.
            SetFilters()
            Me.LastListRow = Me.lstParent.CurrentRowIndex

            'Single click row!
            If Me.lstParent.CurrentRowIndex > -1 Then
                Me.lstParent.Select(Me.lstParent.CurrentRowIndex)
            End If
        Catch ex As Exception
            ' Any exception during the row change is shown to the user rather than raised.
            bsMsgBox(Me, 705, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The list offers only the Find scan action and Add &gt; Service Order while it has focus.
    ''' </summary>
    Private Sub lstParent_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstParent.GotFocus
        SetAvailableScanActions(lstParent)
    End Sub

    Private Sub lstParent_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstParent.LostFocus
        SetAvailableScanActions(Nothing)
    End Sub

    ''' <summary>
    ''' A tap on a list cell makes it current and selects the whole row. CurrentCellChanged then
    ''' runs the save prompt and filtering.
    ''' </summary>
    Private Sub lstParent_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstParent.MouseUp
        Dim hti As DataGrid.HitTestInfo = Me.lstParent.HitTest(e.X, e.Y)
        'This code allows a double tap in the grid, which highlights the row.
        If (hti.Type = DataGrid.HitTestType.Cell) Then
            Me.lstParent.CurrentCell = New DataGridCell(hti.Row, hti.Column)
            Me.lstParent.Select(hti.Row)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Runs when the device powers down. The layout is saved, the exit is marked LowPower and the
    ''' form is closed. ReadyToCloseForm then discards unsaved input without asking.
    ''' </summary>
    Private Sub CancelInput()
        Me.SaveControlLocations()
        Me.ExitMethod = GlobalVars.ExitSource.LowPower

        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Runs on the worker thread until the quit event is set. It waits up to 100 ms at a time for
    ''' power broadcasts, and hands power-off transitions to the UI thread through Invoke.
    ''' </summary>
    Private Sub WaitThreadProc()
        Dim hMsgQ As Integer

        '' open existing message queue
        Dim opts As New MSGQUEUEOPTIONS
        opts.Initialize()
        ' Opens the same named queue as StartPowerMessages, for reading this time.
        opts.bReadAccess = 1 '' open with read access only
        hMsgQ = CreateMsgQueue("PowerEventWaitQueue", opts)

        ' Each pass checks the quit event without waiting, then waits up to 100 ms on the queue,
        ' so shutdown is seen soon after StopPowerMessages.
        Do While WaitForSingleObject(m_evtQuit, 0) <> WAIT_OBJECT_0

            If WaitForSingleObject(hMsgQ, 100) = WAIT_OBJECT_0 Then
                ' A new 1025-byte buffer is used for each message. Its fields are decoded by
                ' POWER_BROADCAST.
                Dim msg As New POWER_BROADCAST(1024)
                Dim dwSize As Integer
                Dim dwFlags As Integer
                ReadMsgQueue(hMsgQ, msg.Data, msg.Data.Length, dwSize, 0, dwFlags)

                ' Only transitions are acted on. The other event types are read and ignored.
                Select Case msg.Message
                    Case PowerEventType.PBT_POWERINFOCHANGE
                    Case PowerEventType.PBT_POWERSTATUSCHANGE
                    Case PowerEventType.PBT_RESUME
                    Case PowerEventType.PBT_TRANSITION
                        Dim backlightPwrOff As Boolean
                        Dim powerIdle As Boolean
                        Dim powerUserIdle As Boolean
                        Dim backlightPwrOn As Boolean
                        Dim powerOff As Boolean
                        Dim powerCrit As Boolean
                        Dim powerBoot As Boolean
                        Dim powerSuspnd As Boolean
                        Dim powerReset As Boolean
                        Dim powerPswrd As Boolean


                        ' Each flag is tested separately, since a transition can carry several
                        ' state bits at once.
                        backlightPwrOn = (msg.Flags And PowerState.POWER_STATE_ON) = PowerState.POWER_STATE_ON
                        powerOff = (msg.Flags And PowerState.POWER_STATE_OFF) = PowerState.POWER_STATE_OFF
                        powerCrit = (msg.Flags And PowerState.POWER_STATE_CRITICAL) = PowerState.POWER_STATE_CRITICAL
                        powerBoot = (msg.Flags And PowerState.POWER_STATE_BOOT) = PowerState.POWER_STATE_BOOT
                        powerIdle = (msg.Flags And PowerState.POWER_STATE_IDLE) = PowerState.POWER_STATE_IDLE
                        powerSuspnd = (msg.Flags And PowerState.POWER_STATE_SUSPEND) = PowerState.POWER_STATE_SUSPEND
                        Dim powerUnatt As Boolean = (msg.Flags And PowerState.POWER_STATE_UNATTENDED) = PowerState.POWER_STATE_UNATTENDED
                        powerReset = (msg.Flags And PowerState.POWER_STATE_RESET) = PowerState.POWER_STATE_RESET
                        backlightPwrOff = (msg.Flags And PowerState.POWER_STATE_BACKLIGHTON) = PowerState.POWER_STATE_BACKLIGHTON
                        powerPswrd = (msg.Flags And PowerState.POWER_STATE_PASSWORD) = PowerState.POWER_STATE_PASSWORD
                        powerUserIdle = (msg.Flags And PowerState.POWER_STATE_USERIDLE) = PowerState.POWER_STATE_USERIDLE


                        ' A power-off, suspend or unattended state closes the form. Invoke runs
                        ' the handler on the UI thread and blocks this thread until it returns.
                        If powerOff Or powerSuspnd Or powerUnatt Then
                            Me.Invoke(New EventHandler(AddressOf Power_ToOff))
                        ElseIf backlightPwrOn Or powerIdle Or powerUserIdle Or backlightPwrOff Then
                            Me.Invoke(New EventHandler(AddressOf Power_ToOn))
                        End If
                End Select
            End If
        Loop
        CloseMsgQueue(hMsgQ)
    End Sub



#Region "Menu Events Properties Procedures Functions"

    ''' <summary>
    ''' The left arrow cycles the views All, LineItems, Parent, List, then back to All. Each step
    ''' goes through the view menu handlers, so edits are committed first.
    ''' </summary>
    Private Sub btnWoAsLft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWoAsLft.Click
        Select Case Me.DisplayState
            Case CurrentDisplay.All
                Me.mnuPcToolsViewChild_Click(sender, e)
            Case CurrentDisplay.List
                Me.mnuPcToolsViewAll_Click(sender, e)
            Case CurrentDisplay.Parent
                Me.mnuPcToolsViewList_Click(sender, e)
            Case CurrentDisplay.LineItems
                Me.mnuPcToolsViewParent_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' The right arrow cycles in the opposite order: All, List, Parent, LineItems, then back to
    ''' All.
    ''' </summary>
    Private Sub btnWoAsRgt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWoAsRgt.Click
        Select Case Me.DisplayState
            Case CurrentDisplay.All
                Me.mnuPcToolsViewList_Click(sender, e)
            Case CurrentDisplay.List
                Me.mnuPcToolsViewParent_Click(sender, e)
            Case CurrentDisplay.Parent
                Me.mnuPcToolsViewChild_Click(sender, e)
            Case CurrentDisplay.LineItems
                Me.mnuPcToolsViewAll_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' The header label is resized whenever its text changes, so the new text fits.
    ''' </summary>
    Private Sub lbWoAs_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbWoAs.TextChanged
        Main.ReSizePerFont(Me.lbWoAs)
    End Sub

#End Region


End Class

End Namespace
