Imports QuariTra.GlobalVars
Imports QuariTra.Utilities
Imports System.Net
Imports InTheHand.WindowsMobile
Imports InTheHand.WindowsMobile.Status
Imports System.ComponentModel

Namespace QuariTra
Public Class frmAbout
    Private ExitMethod As GlobalVars.ExitSource = ExitSource.CloseBox

    ''' <summary>
    ''' InitializeComponent must run first, because every other method here reads or writes the
    ''' designer's controls, and those exist only after it runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub ListProcesses()
    End Sub
    ''' <summary>
    ''' Works out the area the tab control may fill, then centers each tab's panel across the tab
    ''' control's width and stretches every panel to the height of the first tab page's client area.
    ''' </summary>
    Public Sub SetOrientation()
        Dim InputPanelHgt As Integer = 5
        Dim InputPanelAvailable As Boolean
        ' The input panel test sits inside Try so layout keeps going; when the panel is
        ' unavailable, the pocketpc branch falls back to the form's client rectangle.
        Try
            InputPanelAvailable = Not (Me.InpPanelAbout Is Nothing)
        Catch Excp As Exception
            InputPanelAvailable = False
        End Try
        ' The form bounds are set before ClientRectangle is read below, so the fallback rectangle
        ' reflects the new size.
        Dim AppRect As Rectangle = Main.PanelBounds(Me, Me.InpPanelAbout)
        Me.Bounds = New Rectangle(AppRect.X, AppRect.Y, AppRect.Width, AppRect.Height)
        Dim rect As Rectangle
        ' Lower-casing makes the comparison with pocketpc independent of how the platform name is
        ' cased.
        Dim platform As String = LCase(Symbol.Win32.PlatformType)
        If platform = "pocketpc" Then
            ' With the input panel enabled, VisibleDesktop is the area the soft keyboard leaves
            ' uncovered, so the tabs shrink instead of sitting under it.
            If InputPanelAvailable AndAlso Me.InpPanelAbout.Enabled Then
                With Me.InpPanelAbout.VisibleDesktop
                    rect = New Rectangle(.X, .Y, .Width, .Height)
                End With
            Else
                With Me.ClientRectangle
                    rect = New Rectangle(.X, .Y, .Width, .Height)
                End With
            End If
        Else    ' PocketPC (227 pixels) and Handheld (240 pixels) have different screen sizes when visualizing on PC 
            ' Example: a working area of (0, 0, 240, 294) becomes (0, 26, 240, 268).
            With System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
                rect = New Rectangle(.X, .Y + 26, .Width, .Height - 26)  ' make a little room for status line.
            End With
        End If
        With Me.TabControl1
            .Bounds = New Rectangle(rect.X, rect.Y, rect.Width, rect.Height)
            ' The / operator gives a Double, which is rounded when assigned to Left. A client
            ' width of 240 and Panel6's width of 233 give 3.5, which rounds to 4; Panel1's 232
            ' gives 4.
            Me.Panel1.Left = ((Me.TabControl1.ClientRectangle.Width) - Me.Panel1.Width) / 2
            Me.Panel2.Left = ((Me.TabControl1.ClientRectangle.Width) - Me.Panel2.Width) / 2
            Me.Panel3.Left = ((Me.TabControl1.ClientRectangle.Width) - Me.Panel3.Width) / 2
            Me.Panel4.Left = ((Me.TabControl1.ClientRectangle.Width) - Me.Panel4.Width) / 2
            Me.Panel5.Left = ((Me.TabControl1.ClientRectangle.Width) - Me.Panel5.Width) / 2
            Me.Panel6.Left = ((Me.TabControl1.ClientRectangle.Width) - Me.Panel6.Width) / 2
            ' Each panel copies the previous panel's height, so all six match the first tab page;
            ' Panel7 and Panel8 keep their designer sizes.
            Me.Panel1.Height = Me.TabControl1.TabPages(0).ClientSize.Height
            Me.Panel2.Height = Me.Panel1.Height
            Me.Panel3.Height = Me.Panel2.Height
            Me.Panel4.Height = Me.Panel3.Height
            Me.Panel5.Height = Me.Panel4.Height
            Me.Panel6.Height = Me.Panel5.Height
        End With
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Laying out again on every activation picks up screen or input panel changes made while
    ''' another form was in front.
    ''' </summary>
    Private Sub frmAbout_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        SetOrientation()
    End Sub

    ''' <summary>
    ''' Copies every control back into the shared settings, then persists them all with a single
    ''' Save call once every field is set.
    ''' </summary>
    Private Sub frmAbout_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Main.gv.DraraDorServerIPAddress = txtIPAddress.Text
        Main.gv.Preferences.CustomIpAddress = txtCusIpAddress.Text
        Main.gv.Preferences.UseCustomIpAddress = radUseCustomIP.Checked

        Main.gv.Preferences.Email_UseEmail = radUseEmail2.Checked
        ' The default addresses are only lower-cased; the custom addresses below are also trimmed.
        Main.gv.Preferences.Email_DftSendFrom = txtThisDeviceEmailAddress.Text.ToLower
        Main.gv.Preferences.Email_DftSendTo = txtAdminEmailAddress.Text.ToLower
        Main.gv.Preferences.Email_CusSendTo = txtAdminEmailAddressCus.Text.Trim.ToLower
        Main.gv.Preferences.Email_CusSendFrom = txtThisDeviceEmailAddressCus.Text.Trim.ToLower
        Main.gv.Preferences.Email_UseCusEmailAccounts = radUseCustomEmailAddresses.Checked
        Main.gv.Preferences.VerifyRelatedDataOnScan = chkVerifyRelatedDataOnScan.Checked
        ' Port text that does not convert to Integer, such as abc, throws and the exception is
        ' swallowed, so the previous port stays in place; the text 10200 is stored as 10200.
        Try
            Main.gv.DraraDorServerIPPort = CType(txtIpPort.Text, Integer)
        Catch excp As Exception
        End Try
        ' Anything other than the asset-only option, including neither button checked, saves
        ' AssetAndFields.
        If radUidAsNoOnly.Checked Then
            Main.gv.Preferences.UIDInterpretation = UIDInterpretAs.AssetOnly
        Else
            Main.gv.Preferences.UIDInterpretation = UIDInterpretAs.AssetAndFields
        End If
        Main.gv.Preferences.SendCompletedSosOnly = Me.chkCompletedWmOnly.Checked
        ' The ElseIf order decides the mapping; when none of the first three buttons is checked,
        ' the value falls through to Usb.
        If radPickTcpIpOrUSB.Checked Then
            Main.gv.Preferences.SyncMenu = SyncMethod.PickByMenu
        ElseIf radTcpIp.Checked Then
            Main.gv.Preferences.SyncMenu = SyncMethod.TcpIp
        ElseIf radUseEmail2.Checked Then
            Main.gv.Preferences.SyncMenu = SyncMethod.Email
        Else
            Main.gv.Preferences.SyncMenu = SyncMethod.Usb
        End If
        Main.gv.Preferences.Save()
        ' Sets the form's result to OK whichever way it was closed, including the close box.
        Me.DialogResult = DialogResult.OK
        Me.Visible = False
    End Sub
    ''' <summary>
    ''' Maps the five battery levels to percentage bands for display; any other value shows as 0%.
    ''' </summary>
    Private Function BatteryChargeText(ByVal Level As BatteryLevel) As String
        Select Case Level
            Case BatteryLevel.VeryHigh
                Return "81-100%"
            Case BatteryLevel.High
                Return "61-80%"
            Case BatteryLevel.Medium
                Return "41-60%"
            Case BatteryLevel.Low
                Return "21-40%"
            Case BatteryLevel.VeryLow
                Return "0-20%"
            Case Else
                Return "0%"
        End Select
    End Function
    ''' <summary>
    ''' Fills every page from live system data and saved settings; Closing reverses the settings
    ''' part of this.
    ''' </summary>
    Private Sub frmAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim s As String
        Dim mi As New MemoryInfo
        ' N0 adds group separators and no decimals, so 33554432 shows as 33,554,432 under an en-US
        ' culture.
        Dim fmt As String = "N0"
        lbAPagingVal.Text = mi.AvailablePageFile.ToString(fmt)
        lbAPhysicalVal.Text = mi.AvailablePhysical.ToString(fmt)
        lbAVirtualVal.Text = mi.AvailableVirtual.ToString(fmt)
        lbTPagingVal.Text = mi.TotalPageFile.ToString(fmt)
        lbTPhysicalVal.Text = mi.TotalPhysical.ToString(fmt)
        lbTVirtualVal.Text = mi.TotalVirtual.ToString(fmt)
        lbCfVersion.Text = System.Environment.Version.ToString()
        lbDeviceID.Text = Main.gv.DeviceID
        Me.chkCompletedWmOnly.Checked = Main.gv.Preferences.SendCompletedSosOnly
        s = Main.gv.DraraDorServerIPAddress

        If s = "0.0.0.0" Then
            s = Main.gv.DraraDorServerIPAddress
        End If
        Me.txtIPAddress.Text = s
        Me.txtIpPort.Text = Main.gv.DraraDorServerIPPort
        Me.txtCusIpAddress.Text = Main.gv.Preferences.CustomIpAddress
        Me.txtThisDeviceEmailAddress.Text = Main.gv.Preferences.Email_DftSendFrom.ToLower
        Me.txtAdminEmailAddress.Text = Main.gv.Preferences.Email_DftSendTo.ToLower
        Me.txtAdminEmailAddressCus.Text = Main.gv.Preferences.Email_CusSendTo.ToLower
        Me.txtThisDeviceEmailAddressCus.Text = Main.gv.Preferences.Email_CusSendFrom.ToLower
        Me.radUseCustomEmailAddresses.Checked = Main.gv.Preferences.Email_UseCusEmailAccounts
        Me.radUseBsEmailAddresses.Checked = Not Main.gv.Preferences.Email_UseCusEmailAccounts
        Me.chkVerifyRelatedDataOnScan.Checked = Main.gv.Preferences.VerifyRelatedDataOnScan
        ' Only one button of the pair is set; checking it clears the other because both share
        ' Panel1.
        If Main.gv.Preferences.UseCustomIpAddress Then
            Me.radUseCustomIP.Checked = True
        Else
            Me.radUseDraraDorIP.Checked = True
        End If
        ' Any exception from the status queries sets every battery label to Unknown and hides both
        ' charge rows, so the page still loads.
        Try
            lbMainBatteryState.Text = SystemState.PowerBatteryState.ToString
            lbBackupBatteryState.Text = SystemState.PowerBatteryBackupState.ToString
            lbMainBatteryCharge.Text = BatteryChargeText(SystemState.PowerBatteryStrength)
            lbBackupBatteryCharge.Text = BatteryChargeText(SystemState.PowerBatteryBackupStrength)
            ' A missing battery hides its charge line but still shows its state text.
            If SystemState.PowerBatteryState = BatteryState.NotPresent Then
                lbMainBatteryCharge.Visible = False
                lbMainBatteryChargeTitle.Visible = False
            Else
                ' The threshold is compared against the enum's underlying number, not the
                ' percentage band text; a value below 41 paints the charge red.
                If CType(SystemState.PowerBatteryStrength, Integer) < 41 Then
                    lbMainBatteryCharge.ForeColor = Color.Red
                Else
                    lbMainBatteryCharge.ForeColor = Color.Black
                End If
            End If
            If SystemState.PowerBatteryBackupState = BatteryState.NotPresent Then
                lbBackupBatteryCharge.Visible = False
                lbBackupBatteryChargeTitle.Visible = False
            Else
                If CType(SystemState.PowerBatteryBackupStrength, Integer) < 41 Then
                    lbBackupBatteryCharge.ForeColor = Color.Red
                Else
                    lbBackupBatteryCharge.ForeColor = Color.Black
                End If
            End If
        Catch excp As Exception
            lbMainBatteryState.Text = "Unknown"
            lbBackupBatteryState.Text = "Unknown"
            lbMainBatteryCharge.Text = "Unknown"
            lbBackupBatteryCharge.Text = "Unknown"
            lbMainBatteryCharge.Visible = False
            lbMainBatteryChargeTitle.Visible = False
            lbBackupBatteryCharge.Visible = False
            lbBackupBatteryChargeTitle.Visible = False
        End Try

        Me.lbBsVersion.Text = Main.BsVersion()
        Me.lbBuildDate.Text = Main.BsInfoVersion()
        Me.lbConfigName.Text = Main.gv.CurrentConfigName
        ' When email is unsupported, the email sync choice is disabled and relabeled and the Email
        ' tab is removed; removing it shifts the later tab indices down by one.
        If Not Main.gv.EmailSupported Then
            radUseEmail2.Enabled = False
            radUseEmail2.Text = "Email not supported on this device."
            If radUseEmail2.Checked Then
                radTcpIp.Checked = True
            End If
            Dim x As Integer = Me.TabControl1.TabPages.IndexOf(Me.tabEmail)
            Me.TabControl1.TabPages.RemoveAt(x)
        End If
        ' Only the asset-only button is set here; when the result is false, the other option
        ' relies on its designer default of Checked.
        Me.radUidAsNoOnly.Checked = (Main.gv.Preferences.UIDInterpretation = UIDInterpretAs.AssetOnly)
        Me.lbDataFolder.Text = Main.gv.CardPath
        ' Index 3 is the Rights page whether or not the Email tab was removed, because Email sits
        ' after it at index 4.
        Me.TabControl1.SelectedIndex = 3
        ' A SyncMenu value outside these four cases leaves the designer default, Network,
        ' selected.
        Select Case Main.gv.Preferences.SyncMenu
            Case SyncMethod.PickByMenu
                Me.radPickTcpIpOrUSB.Checked = True
            Case SyncMethod.TcpIp
                Me.radTcpIp.Checked = True
            Case SyncMethod.Usb
                Me.radUsb.Checked = True
            Case SyncMethod.Email
                If Main.gv.EmailSupported Then
                    Me.radUseEmail2.Checked = True
                Else
                    Me.radTcpIp.Checked = True
                End If
        End Select
        ' The checkbox is hidden but was still loaded above, so Closing saves its unchanged value
        ' back.
        If Main.gv.bsWm Is Nothing Then
            chkCompletedWmOnly.Visible = False
            lbCompletedWmOnly.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Enter sets DialogResult, which closes a modally shown form and so runs Closing and saves.
    ''' Any arrow key switches between the first two tabs, Ip Addr and Device, and from any other
    ''' tab jumps to the first.
    ''' </summary>
    Private Sub frmAbout_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                Me.DialogResult = DialogResult.OK
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                If Me.TabControl1.SelectedIndex = 0 Then
                    Me.TabControl1.SelectedIndex = 1
                Else
                    Me.TabControl1.SelectedIndex = 0
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Looks up the partner PC's address and stores it straight into Main.gv rather than into the
    ''' text box; message 605 reports a failed lookup.
    ''' </summary>
    Private Sub btnAutofind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim s As String
        s = Main.gv.DraraDorServerIPAddress
        s = GetDefaultAddress()
        If s = "0.0.0.0" Then
            Main.bsMsgBox(Me, 605, "Unable to find DraraDor Server IP Address.", MsgBoxStyle.Exclamation)
        Else
            Main.gv.DraraDorServerIPAddress = s
        End If
    End Sub
    ''' <summary>
    ''' Only fills the text box; the address becomes a setting when Closing copies it.
    ''' </summary>
    Private Sub btnDefaultIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaultIP.Click
        Me.txtIPAddress.Text = "192.168.55.100"
        Me.txtIPAddress.Refresh()
    End Sub
    Private Function GetDefaultAddress() As String
        Dim Device As Integer
        Dim PartnersRegKey As String = "Software\Microsoft\Windows CE Services\Partners"
        Dim PathKey As String
        Dim Computer_Name As String
        Device = Registry.GetInt(Registry.RootKey.LocalMachine, PartnersRegKey, "PCur")
        ' A value of zero is treated as no active partnership.
        If Device = 0 Then
            ' no partnership now.
            Return "0.0.0.0"
        End If
        PathKey = PartnersRegKey & "\P" & CType(Device, String)
        Computer_Name = Registry.GetString(Registry.RootKey.LocalMachine, PathKey, "PName")
        If Computer_Name = "" Then
            Return "0.0.0.0"
        Else
            Return Me.GetHostAddress(Computer_Name)
        End If
    End Function
    ''' <summary>
    ''' Returns the first resolved address as text; a failed lookup or an empty address list throws,
    ''' the exception is swallowed, and the result is 0.0.0.0.
    ''' </summary>
    Private Function GetHostAddress(ByVal host As String) As String
        Dim HostEntry As IPHostEntry
        Dim ip As String = "0.0.0.0"
        Try
            HostEntry = Dns.GetHostEntry(host)
            If HostEntry IsNot Nothing Then
                ip = HostEntry.AddressList(0).ToString()
            End If
        Catch e As Exception
        End Try
        Return ip
    End Function

    ''' <summary>
    ''' Runs the layout again on demand.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SetOrientation()
    End Sub

    ''' <summary>
    ''' Lays the form out again only while Main.gv.fAboutActive is set; otherwise an input panel
    ''' change is ignored here.
    ''' </summary>
    Private Sub InpPanelAbout_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpPanelAbout.EnabledChanged
        If Main.gv.fAboutActive Then
            SetOrientation()
        End If
    End Sub

    Private Sub txtCusIpAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCusIpAddress.GotFocus

    End Sub

    Private Sub txtIPAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtIPAddress.GotFocus

    End Sub

    Private Sub tabTCP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabTCP.Click

    End Sub

    Private Sub BsEmailTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Label12_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub tabConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabConfig.Click

    End Sub

    Private Sub TabMisc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabMisc.Click

    End Sub

    Private Sub Panel6_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Panel6.GotFocus

    End Sub

    Private Sub frmAbout_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
    End Sub
End Class
End Namespace
