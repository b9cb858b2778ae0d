Option Explicit On
Imports InTheHand.WindowsMobile
Imports Microsoft.VisualBasic
Namespace TeltaLio
Public Class frmAbout

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private ExitMethod As GlobalVars.ExitSource = GlobalVars.ExitSource.CloseBox

    Friend WithEvents InpPanelAbout As Microsoft.WindowsCE.Forms.InputPanel
#Region "Private funtions"
    Private Function GetDefaultAddress() As String
        ' get the partner id
        Dim NroId As Integer = Registry.GetInt(Registry.RootKey.LocalMachine, "Software\Microsoft\Windows CE Services\Partners", "PCur")
        If NroId = 0 Then Return "0.0.0.0"

        ' get the PC name
        Dim PcName As String = Registry.GetString(Registry.RootKey.LocalMachine, String.Format("{0}\P{1}", "Software\Microsoft\Windows CE Services\Partners", NroId), "PName")
        If PcName = "" Then Return "0.0.0.0"

        Return GetHostAddress(PcName)
    End Function
    Private Function GetHostAddress(ByVal host As String) As String
        Dim ret As String = "0.0.0.0"

        Try
            Dim HostEntry As System.Net.IPHostEntry
            HostEntry = System.Net.Dns.GetHostEntry(host)
            If Not HostEntry Is Nothing Then
                ret = HostEntry.AddressList(0).ToString
            End If
        Catch ex As Exception

        End Try
        Return ret
    End Function
#End Region
#Region "Public Functions"
    Public Sub ListProcesses()
    End Sub
    ''' <summary>
    ''' Lays out the form for the current screen and input panel. The form takes the bounds from
    ''' PanelBounds. The tab control fills the desktop area left visible above the input panel, or
    ''' the client area, or the console working area. Every tab's panel is then centred and
    ''' stretched to the tab height. It runs on each activation and whenever the input panel is
    ''' toggled.
    ''' </summary>
    Public Sub SetOrientation()
        Dim r As Rectangle
        Dim PanelExists As Boolean
        Dim rPanel As Rectangle

        Try
            ' InpPanelAbout is declared here but not created in the designer, so it can be
            ' Nothing. Every later use of its members goes through this flag.
            PanelExists = Not (Me.InpPanelAbout Is Nothing)
        Catch ex As Exception
            PanelExists = False
        End Try

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' For PPC.
        ' Screen size is 240 wide 268 tall - input panel 117 tall
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        rPanel = PanelBounds(Me, Me.InpPanelAbout)

        Me.Bounds = New Rectangle(rPanel.X, rPanel.Y, rPanel.Width, rPanel.Height)

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' For PPCs there is a different menu bar for each orientation
        ' so we do not need to make room for it.
        ' For Console, we need to make room for its menu bar at top of the screen
        ' When in portrait mode.
        ' PanelBounds will take that into account in landscape mode.
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If LCase(Symbol.Win32.PlatformType) = "pocketpc" Then
            ' AndAlso stops at the flag, so Enabled is never read on a missing panel.
            If PanelExists AndAlso Me.InpPanelAbout.Enabled = True Then
                With Me.InpPanelAbout.VisibleDesktop
                    r = New Rectangle(.X, .Y, .Width, .Height)
                End With
            Else
                With Me.ClientRectangle
                    r = New Rectangle(.X, .Y, .Width, .Height)
                End With
            End If
        Else
            ' Console. 
            With Screen.PrimaryScreen.WorkingArea
                r = New Rectangle(.X, .Y + 26, .Width, .Height - 26)
            End With
        End If

        Me.TabControl1.Bounds = New Rectangle(r.X, r.Y, r.Width, r.Height)

        ' Centres each panel across the tab width. The "/" gives a Double that is rounded back to
        ' an integer: a 240 wide area with a 233 wide panel gives 3.5, which rounds to 4.
        Me.Panel1.Left = (Me.TabControl1.ClientRectangle.Width - Me.Panel1.Width) / 2
        Me.Panel2.Left = (Me.TabControl1.ClientRectangle.Width - Me.Panel2.Width) / 2
        Me.Panel3.Left = (Me.TabControl1.ClientRectangle.Width - Me.Panel3.Width) / 2
        Me.Panel4.Left = (Me.TabControl1.ClientRectangle.Width - Me.Panel4.Width) / 2
        Me.Panel5.Left = (Me.TabControl1.ClientRectangle.Width - Me.Panel5.Width) / 2
        Me.Panel6.Left = (Me.TabControl1.ClientRectangle.Width - Me.Panel6.Width) / 2

        ' All six panels take the client height of the first tab page, copied along the chain, so
        ' every tab page scrolls and clips the same way.
        Me.Panel1.Height = Me.TabControl1.TabPages.Item(0).ClientSize.Height
        Me.Panel2.Height = Me.Panel1.Height
        Me.Panel3.Height = Me.Panel2.Height
        Me.Panel4.Height = Me.Panel3.Height
        Me.Panel5.Height = Me.Panel4.Height
        Me.Panel6.Height = Me.Panel5.Height

        Me.Refresh()
    End Sub
#End Region
#Region "Form Control Events"
    Private Sub frmAbout_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Me.SetOrientation()
    End Sub
    ''' <summary>
    ''' Writes every control back to the global settings and preferences, then persists them with a
    ''' single Save call. Closing is never cancelled, so the form always closes with an OK result
    ''' however it was dismissed.
    ''' </summary>
    Private Sub frmAbout_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        gv.DraraDorServerIPAddress = txtIPAddress.Text
        gv.Preferences.CustomIpAddress = txtCusIpAddress.Text
        gv.Preferences.UseCustomIpAddress = radUseCustomIP.Checked
        gv.Preferences.Email_UseEmail = radUseEmail2.Checked
        gv.Preferences.Email_DftSendFrom = txtThisDeviceEmailAddress.Text.ToLower
        gv.Preferences.Email_DftSendTo = txtAdminEmailAddress.Text.ToLower
        ' Only the custom addresses are trimmed. The default ones are only lowercased.
        gv.Preferences.Email_CusSendTo = txtAdminEmailAddressCus.Text.Trim.ToLower
        gv.Preferences.Email_CusSendFrom = txtThisDeviceEmailAddressCus.Text.Trim.ToLower
        gv.Preferences.Email_UseCusEmailAccounts = radUseCustomEmailAddresses.Checked
        gv.Preferences.VerifyRelatedDataOnScan = chkVerifyRelatedDataOnScan.Checked
        Try
            ' A port that is not numeric, such as an empty box or "abc", throws inside CInt. The
            ' exception is ignored, so the previously stored port is kept.
            gv.DraraDorServerIPPort = CInt(txtIpPort.Text)

        Catch ex As Exception
        End Try

        If radUidAsNoOnly.Checked Then
            gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetOnly
        Else
            gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetAndFields
        End If
        gv.Preferences.SendCompletedSosOnly = chkCompletedWmOnly.Checked
        ' The checks run in this order, and USB is the fallback. If no sync radio button is
        ' checked, USB is stored.
        If Me.radPickTcpIpOrUSB.Checked Then
            gv.Preferences.SyncMenu = SyncMethod.PickByMenu
        ElseIf Me.radTcpIp.Checked Then
            gv.Preferences.SyncMenu = SyncMethod.TcpIp
        ElseIf Me.radUseEmail2.Checked Then
            gv.Preferences.SyncMenu = SyncMethod.Email
        Else
            gv.Preferences.SyncMenu = SyncMethod.Usb
        End If

        gv.Preferences.Save()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Visible = False
    End Sub
    ''' <summary>
    ''' Converts a battery level into a percentage band for display. Any level not listed, for
    ''' example an unknown reading, shows "0%".
    ''' </summary>
    Private Function BatteryChargeText(ByVal Level As Status.BatteryLevel) As String
        Select Case Level
            Case Status.BatteryLevel.VeryHigh
                Return "81-100%"
            Case Status.BatteryLevel.High
                Return "61-80%"
            Case Status.BatteryLevel.Medium
                Return "41-60%"
            Case Status.BatteryLevel.Low
                Return "21-40%"
            Case Status.BatteryLevel.VeryLow
                Return "0-20%"
            Case Else
                Return "0%"
        End Select
    End Function
    ''' <summary>
    ''' Fills every tab from the global settings and from live device state: memory, framework
    ''' version, device ID, addresses, email accounts, battery, versions and data folder. Radio
    ''' buttons and checkboxes are set here so that frmAbout_Closing can read them back unchanged.
    ''' </summary>
    Private Sub frmAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ipa As String

        'Memory Tab populate
        Dim oMemoryInfo As New MemoryInfo
        Dim f As String
        f = "N0"
        ' "N0" adds group separators and no decimals, so 12345678 bytes shows as "12,345,678"
        ' under an English culture.
        lbAPagingVal.Text = oMemoryInfo.AvailablePageFile.ToString(f)
        lbAPhysicalVal.Text = oMemoryInfo.AvailablePhysical.ToString(f)
        lbAVirtualVal.Text = oMemoryInfo.AvailableVirtual.ToString(f)
        lbTPagingVal.Text = oMemoryInfo.TotalPageFile.ToString(f)
        lbTPhysicalVal.Text = oMemoryInfo.TotalPhysical.ToString(f)
        lbTVirtualVal.Text = oMemoryInfo.TotalVirtual.ToString(f)


        'Device tab populate
        lbCfVersion.Text = System.Environment.Version.ToString

        lbDeviceID.Text = gv.DeviceID

        'Config Tab populate
        chkCompletedWmOnly.Checked = gv.Preferences.SendCompletedSosOnly

        'TCPIP 
        ipa = gv.DraraDorServerIPAddress
        If ipa = "0.0.0.0" Then 'zero means no address
            ipa = gv.DraraDorServerIPAddress
        End If
        txtIPAddress.Text = ipa
        txtIpPort.Text = gv.DraraDorServerIPPort

        txtCusIpAddress.Text = gv.Preferences.CustomIpAddress

        txtThisDeviceEmailAddress.Text = gv.Preferences.Email_DftSendFrom.ToLower
        txtAdminEmailAddress.Text = gv.Preferences.Email_DftSendTo.ToLower

        txtAdminEmailAddressCus.Text = gv.Preferences.Email_CusSendTo.ToLower
        txtThisDeviceEmailAddressCus.Text = gv.Preferences.Email_CusSendFrom.ToLower

        radUseCustomEmailAddresses.Checked = gv.Preferences.Email_UseCusEmailAccounts
        ' Both buttons are set explicitly rather than relying on the designer default.
        radUseBsEmailAddresses.Checked = Not (gv.Preferences.Email_UseCusEmailAccounts)

        chkVerifyRelatedDataOnScan.Checked = gv.Preferences.VerifyRelatedDataOnScan

        'verify which IP to use
        If gv.Preferences.UseCustomIpAddress Then
            ' Both IP radio buttons sit in Panel1, so checking one clears the other.
            radUseCustomIP.Checked = True
        Else
            radUseDraraDorIP.Checked = True
        End If

        'Power Status 
        Try
            'Device tab Battery status
            lbMainBatteryState.Text = Status.SystemState.PowerBatteryState.ToString
            lbBackupBatteryState.Text = Status.SystemState.PowerBatteryBackupState.ToString
            lbMainBatteryCharge.Text = BatteryChargeText(Status.SystemState.PowerBatteryStrength)
            lbBackupBatteryCharge.Text = BatteryChargeText(Status.SystemState.PowerBatteryBackupStrength)
            'collapse charge level.
            If Status.SystemState.PowerBatteryState = Status.BatteryState.NotPresent Then
                lbMainBatteryCharge.Visible = False
                lbMainBatteryChargeTitle.Visible = False
            Else
                ' Any strength whose enum value is lower than Medium is drawn in red.
                If Status.SystemState.PowerBatteryStrength < Status.BatteryLevel.Medium Then
                    lbMainBatteryCharge.ForeColor = Color.Red
                Else
                    lbMainBatteryCharge.ForeColor = Color.Black
                End If
            End If
            If Status.SystemState.PowerBatteryBackupState = Status.BatteryState.NotPresent Then
                lbBackupBatteryCharge.Visible = False
                lbBackupBatteryChargeTitle.Visible = False
            Else
                If Status.SystemState.PowerBatteryBackupStrength < Status.BatteryLevel.Medium Then
                    lbBackupBatteryCharge.ForeColor = Color.Red
                Else
                    lbBackupBatteryCharge.ForeColor = Color.Black
                End If
            End If
        Catch ex As Exception
            lbMainBatteryState.Text = "Unknown"
            lbBackupBatteryState.Text = "Unknown"
            lbMainBatteryCharge.Text = "Unknown"
            lbBackupBatteryCharge.Text = "Unknown"
            lbMainBatteryCharge.Visible = False
            lbMainBatteryChargeTitle.Visible = False
            lbBackupBatteryCharge.Visible = False
            lbBackupBatteryChargeTitle.Visible = False
        End Try

        lbBsVersion.Text = Main.BsVersion()
        lbBuildDate.Text = Main.BsInfoVersion()
        lbConfigName.Text = gv.CurrentConfigName

        If gv.EmailSupported = False Then
            radUseEmail2.Enabled = False
            radUseEmail2.Text = "Email not supported on this device."
            If radUseEmail2.Checked = True Then
                radTcpIp.Checked = True
            End If
            'Remove tab.
            Dim tabno As Integer
            ' Dropping the email tab at index 4 leaves indexes 0 to 3 unchanged, so the later
            ' SelectedIndex still selects the same tab.
            tabno = TabControl1.TabPages.IndexOf(Me.tabEmail)
            TabControl1.TabPages.RemoveAt(tabno)
        End If

        radUidAsNoOnly.Checked = (gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetOnly)

        lbDataFolder.Text = gv.CardPath

        ' Index 3 is the "Rights" tab in the designer's order of tabs.
        TabControl1.SelectedIndex = 3

        ' A stored sync value outside these four cases leaves the designer default, Network,
        ' checked.
        Select Case gv.Preferences.SyncMenu
            Case SyncMethod.PickByMenu
                radPickTcpIpOrUSB.Checked = True
            Case SyncMethod.TcpIp
                radTcpIp.Checked = True
            Case SyncMethod.Usb
                radUsb.Checked = True
            Case SyncMethod.Email
                If gv.EmailSupported Then radUseEmail2.Checked = True
        End Select

        ' The completed-orders option is hidden when no gv.bsWm object exists.
        If gv.bsWm Is Nothing Then
            'if no Windows mobile then this option does not
            'apply.
            chkCompletedWmOnly.Visible = False
            lbCompletedWmOnly.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Enter sets an OK result; for a modally shown form this ends the dialog, and the settings are
    ''' then saved in frmAbout_Closing. Any arrow key flips between the first two tabs. From any
    ''' other tab it jumps to the first one.
    ''' </summary>
    Private Sub frmAbout_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                Me.DialogResult = Windows.Forms.DialogResult.OK
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                If Me.TabControl1.SelectedIndex = 0 Then
                    Me.TabControl1.SelectedIndex = 1
                Else
                    Me.TabControl1.SelectedIndex = 0
                End If
        End Select
    End Sub
    Private Sub btnAutofind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'find ip through activesync Not working 
        Dim strAddress As String = gv.DraraDorServerIPAddress

        strAddress = GetDefaultAddress()

        If strAddress = "0.0.0.0" Then
            bsMsgBox(Me, 605, "Unable to find DraraDor Server IP Address.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        Else
            gv.DraraDorServerIPAddress = strAddress
        End If
    End Sub
    Private Sub btnDefaultIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaultIP.Click
        txtIPAddress.Text = "192.168.55.100"
        txtIPAddress.Refresh()
    End Sub
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SetOrientation()
    End Sub
    ''' <summary>
    ''' The input panel raises this event whenever it is shown or hidden. The form is laid out again
    ''' only while gv.fAboutActive is set.
    ''' </summary>
    Private Sub InpPanelAbout_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpPanelAbout.EnabledChanged
        If gv.fAboutActive Then SetOrientation()
    End Sub
    Private Sub txtCusIpAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCusIpAddress.GotFocus

    End Sub
    Private Sub txtIPAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtIPAddress.GotFocus

    End Sub
    Private Sub tabTCP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabTCP.Click

    End Sub
    Private Sub BsEmailTab_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub Label12_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
#End Region
    Private Sub tabConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabConfig.Click

    End Sub

    Private Sub TabMisc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabMisc.Click

    End Sub

    Private Sub Panel6_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Panel6.GotFocus

    End Sub

    Private Sub frmAbout_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

    End Sub

End Class
End Namespace
