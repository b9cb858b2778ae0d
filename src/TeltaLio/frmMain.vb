Imports System.Net.Sockets

Namespace TeltaLio

    Partial Public Class frmMain : Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

        Friend WithEvents mnuMain As System.Windows.Forms.MainMenu

        ''' <summary>
        ''' Stays CloseBox unless other code sets it, so a close through the title bar is what is
        ''' recorded by default.
        ''' </summary>
        Private ExitMethod As GlobalVars.ExitSource = GlobalVars.ExitSource.CloseBox
        ''' <summary>
        ''' Starts at -1, below any valid menu index.
        ''' </summary>
        Private CurrentMenuItem As Integer = -1

        Private LastKeyPressTime As DateTime '   Track for F-key double tap required to fire
        ''' <summary>
        ''' Only the form's Click handler below sets this to True in the code shown.
        ''' </summary>
        Private CancelFileRetrieval As Boolean = False
        Private grdEditRow_Tag As Integer = 0
        Private grdEditRow_Take As Integer = 0

        ''' <summary>
        ''' A VB array bound is the upper index, so this holds 13 strings, indices 0 through 12.
        ''' </summary>
        Private StreamHis(12) As String
        Private StreamBuffer As String = ""
        Private StreamBufferProgress As Integer
        ''' <summary>
        ''' Untyped list, so each item is stored as Object.
        ''' </summary>
        Private UsbWoSend As New ArrayList()
        Private UsbTransferSetupOk As Boolean = False

        ''' <summary>
        ''' Kept apart from tClientConnected, which must be updated alongside it.
        ''' </summary>
        Private tClient As TcpClient ' Client radio socket
        Private tClientConnected As Boolean = False

        Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsExit As System.Windows.Forms.MenuItem
        Friend WithEvents mnuWork As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsRequestClearClear As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsSendDirectUSB As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsSendTcpIp As System.Windows.Forms.MenuItem
        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer
        Friend WithEvents mnuToolsSendEmail As System.Windows.Forms.MenuItem
        Private LastMemoryUsed As Int64 = 0
        Friend WithEvents lbNumScanned As System.Windows.Forms.Label
        Friend WithEvents mnuTag As System.Windows.Forms.MenuItem
        Friend WithEvents mnuTake As System.Windows.Forms.MenuItem
        Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
        Friend WithEvents lbSendStatus As System.Windows.Forms.Label
        Friend WithEvents lbLicense As System.Windows.Forms.Label
        Friend WithEvents pbLogo As System.Windows.Forms.PictureBox
        Friend WithEvents mnuTools As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsSend As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsRequestClear As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsAbout As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsSep1 As System.Windows.Forms.MenuItem
        Friend WithEvents mnuToolsSep2 As System.Windows.Forms.MenuItem
        Friend WithEvents InpPanelMain As Microsoft.WindowsCE.Forms.InputPanel

        ''' <summary>
        ''' Construction loads everything in order: INI file, reader settings, lookup tables, reader
        ''' fields, preferences, saved scans, then the WM XML. Later steps can rely on the earlier
        ''' ones. SetTagTakeLabel is called again after each stage so the label follows the data
        ''' loaded so far.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            'Add any initialization after the InitializeComponent() call
            Try
                ' The form is shown before the slow loading steps, so the user sees it while they
                ' run.
                Visible = True
                SetTagTakeLabel()

                ' Fresh shared containers are created in gv before any Ini routine fills them. A
                ' second construction therefore discards earlier data.
                gv.bsTransaView = New DataView
                gv.dsMain = New DataSet
                gv.dsWM = New DataSet
                gv.bsReaderFields = New DataTable

                IniRdiFile()
                ' Needs IniRdiFile to have filled gv.IniContents first. RTrim drops trailing
                ' blanks from the customer name.
                lbLicense.Text = RTrim(TagValue("customer", gv.IniContents))
                IniReaderSettings(Me)
                IniLuTables(Me, False)
                SetTagTakeLabel()

                IniReaderFields(Me)

                ' Preferences are loaded before InibsTransa, which runs next.
                gv.Preferences.Load()
                InibsTransa(Me, False)
                IniWmXml(False)
                SetTagTakeLabel()

                SetStatus(Nothing, 0, True)

            Catch ex As Exception
                ' An exception in any stage skips all later stages. Cancel is left in DialogResult
                ' for the caller to check.
                bsMsgBox(Me, 1, "Unable to initialize DraraDor dataset. Unable to continue. " & vbCrLf & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
                Me.DialogResult = DialogResult.Cancel
                Exit Sub
            End Try
        End Sub

        'Form overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub

        ' Required for Windows Form Designer support
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
            Me.mnuMain = New System.Windows.Forms.MainMenu
            Me.mnuTag = New System.Windows.Forms.MenuItem
            Me.mnuTake = New System.Windows.Forms.MenuItem
            Me.mnuWork = New System.Windows.Forms.MenuItem
            Me.mnuTools = New System.Windows.Forms.MenuItem
            Me.mnuToolsAbout = New System.Windows.Forms.MenuItem
            Me.mnuToolsSep2 = New System.Windows.Forms.MenuItem
            Me.mnuToolsRequestClear = New System.Windows.Forms.MenuItem
            Me.mnuToolsRequestClearClear = New System.Windows.Forms.MenuItem
            Me.mnuToolsSep1 = New System.Windows.Forms.MenuItem
            Me.mnuToolsSend = New System.Windows.Forms.MenuItem
            Me.mnuToolsSendDirectUSB = New System.Windows.Forms.MenuItem
            Me.mnuToolsSendTcpIp = New System.Windows.Forms.MenuItem
            Me.mnuToolsSendEmail = New System.Windows.Forms.MenuItem
            Me.MenuItem1 = New System.Windows.Forms.MenuItem
            Me.mnuToolsExit = New System.Windows.Forms.MenuItem
            Me.pbLogo = New System.Windows.Forms.PictureBox
            Me.lbNumScanned = New System.Windows.Forms.Label
            Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
            Me.lbSendStatus = New System.Windows.Forms.Label
            Me.InpPanelMain = New Microsoft.WindowsCE.Forms.InputPanel
            Me.lbLicense = New System.Windows.Forms.Label
            Me.SuspendLayout()
            '
            'mnuMain
            '
            Me.mnuMain.MenuItems.Add(Me.mnuTag)
            Me.mnuMain.MenuItems.Add(Me.mnuTake)
            Me.mnuMain.MenuItems.Add(Me.mnuWork)
            Me.mnuMain.MenuItems.Add(Me.mnuTools)
            '
            'mnuTag
            '
            Me.mnuTag.Text = "Ta&g"
            '
            'mnuTake
            '
            Me.mnuTake.Text = "Ta&ke"
            '
            'mnuWork
            '
            Me.mnuWork.Text = "&Service"
            '
            'mnuTools
            '
            Me.mnuTools.MenuItems.Add(Me.mnuToolsAbout)
            Me.mnuTools.MenuItems.Add(Me.mnuToolsSep2)
            Me.mnuTools.MenuItems.Add(Me.mnuToolsRequestClear)
            Me.mnuTools.MenuItems.Add(Me.mnuToolsSep1)
            Me.mnuTools.MenuItems.Add(Me.mnuToolsSend)
            Me.mnuTools.MenuItems.Add(Me.MenuItem1)
            Me.mnuTools.MenuItems.Add(Me.mnuToolsExit)
            Me.mnuTools.Text = "&Tools"
            '
            'mnuToolsAbout
            '
            Me.mnuToolsAbout.Text = "&About"
            '
            'mnuToolsSep2
            '
            Me.mnuToolsSep2.Text = "-"
            '
            'mnuToolsRequestClear
            '
            Me.mnuToolsRequestClear.MenuItems.Add(Me.mnuToolsRequestClearClear)
            Me.mnuToolsRequestClear.Text = "Request &Clear"
            '
            'mnuToolsRequestClearClear
            '
            Me.mnuToolsRequestClearClear.Text = "&Clear"
            '
            'mnuToolsSep1
            '
            Me.mnuToolsSep1.Text = "-"
            '
            'mnuToolsSend
            '
            Me.mnuToolsSend.MenuItems.Add(Me.mnuToolsSendDirectUSB)
            Me.mnuToolsSend.MenuItems.Add(Me.mnuToolsSendTcpIp)
            Me.mnuToolsSend.MenuItems.Add(Me.mnuToolsSendEmail)
            Me.mnuToolsSend.Text = "&Sync"
            '
            'mnuToolsSendDirectUSB
            '
            Me.mnuToolsSendDirectUSB.Text = "USB"
            '
            'mnuToolsSendTcpIp
            '
            Me.mnuToolsSendTcpIp.Text = "Network (WMDC)"
            '
            'mnuToolsSendEmail
            '
            Me.mnuToolsSendEmail.Text = "Email"
            '
            'MenuItem1
            '
            Me.MenuItem1.Text = "-"
            '
            'mnuToolsExit
            '
            Me.mnuToolsExit.Text = "E&xit"
            '
            'pbLogo
            '
            Me.pbLogo.BackColor = System.Drawing.Color.White
            Me.pbLogo.Image = CType(resources.GetObject("pbLogo.Image"), System.Drawing.Image)
            Me.pbLogo.Location = New System.Drawing.Point(29, 24)
            Me.pbLogo.Name = "pbLogo"
            Me.pbLogo.Size = New System.Drawing.Size(176, 88)
            Me.pbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
            '
            'lbNumScanned
            '
            Me.lbNumScanned.BackColor = System.Drawing.Color.White
            Me.lbNumScanned.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
            Me.lbNumScanned.ForeColor = System.Drawing.Color.Black
            Me.lbNumScanned.Location = New System.Drawing.Point(9, 120)
            Me.lbNumScanned.Name = "lbNumScanned"
            Me.lbNumScanned.Size = New System.Drawing.Size(216, 26)
            Me.lbNumScanned.Text = "#Assets:0   Tags:0   Takes:0"
            Me.lbNumScanned.TextAlign = System.Drawing.ContentAlignment.TopCenter
            '
            'ProgressBar1
            '
            Me.ProgressBar1.Location = New System.Drawing.Point(9, 246)
            Me.ProgressBar1.Name = "ProgressBar1"
            Me.ProgressBar1.Size = New System.Drawing.Size(216, 20)
            Me.ProgressBar1.Visible = False
            '
            'lbSendStatus
            '
            Me.lbSendStatus.BackColor = System.Drawing.Color.White
            Me.lbSendStatus.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
            Me.lbSendStatus.ForeColor = System.Drawing.Color.Black
            Me.lbSendStatus.Location = New System.Drawing.Point(9, 182)
            Me.lbSendStatus.Name = "lbSendStatus"
            Me.lbSendStatus.Size = New System.Drawing.Size(216, 58)
            Me.lbSendStatus.Text = "Sync Status"
            Me.lbSendStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
            '
            'lbLicense
            '
            Me.lbLicense.BackColor = System.Drawing.Color.White
            Me.lbLicense.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
            Me.lbLicense.ForeColor = System.Drawing.Color.Black
            Me.lbLicense.Location = New System.Drawing.Point(9, 144)
            Me.lbLicense.Name = "lbLicense"
            Me.lbLicense.Size = New System.Drawing.Size(216, 32)
            Me.lbLicense.TextAlign = System.Drawing.ContentAlignment.TopCenter
            '
            'frmMain
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
            Me.BackColor = System.Drawing.Color.White
            Me.ClientSize = New System.Drawing.Size(240, 268)
            Me.Controls.Add(Me.ProgressBar1)
            Me.Controls.Add(Me.pbLogo)
            Me.Controls.Add(Me.lbLicense)
            Me.Controls.Add(Me.lbSendStatus)
            Me.Controls.Add(Me.lbNumScanned)
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MaximizeBox = False
            Me.Menu = Me.mnuMain
            Me.MinimizeBox = False
            Me.Name = "frmMain"
            Me.Text = "Bar|Scan"
            Me.ResumeLayout(False)

        End Sub
#End Region

        ''' <summary>
        ''' Runs each time the form regains focus, for example on return from another form. The
        ''' label and orientation are refreshed then, not only at start.
        ''' </summary>
        Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
            SetTagTakeLabel()
            SetOrientation()
            ' The splash is hidden on the first activation that finds it still showing.
            If gv.fSplash.Visible = True Then
                '   Ok, this takes about 3 seconds and it's annoying.
                gv.fSplash.Visible = False
            End If
        End Sub

        ''' <summary>
        ''' Only taps on the bare form surface reach this handler, because the labels and picture
        ''' box take their own clicks.
        ''' </summary>
        Private Sub frmMain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
            CancelFileRetrieval = True 'ugly manual field assist, cancel file retrieval
        End Sub


    End Class

End Namespace
