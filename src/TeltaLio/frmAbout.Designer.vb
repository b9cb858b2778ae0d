Namespace TeltaLio
Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabTCP As System.Windows.Forms.TabPage
    Friend WithEvents radUseCustomIP As System.Windows.Forms.RadioButton
    Friend WithEvents radUseDraraDorIP As System.Windows.Forms.RadioButton
    Friend WithEvents txtCusIpAddress As System.Windows.Forms.TextBox
    Friend WithEvents mnuAbout As System.Windows.Forms.MainMenu
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tabEmail As System.Windows.Forms.TabPage
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents txtAdminEmailAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtThisDeviceEmailAddress As System.Windows.Forms.TextBox
    Friend WithEvents lbBackupBatteryChargeTitle As System.Windows.Forms.Label
    Friend WithEvents lbBackupBatteryStateTitle As System.Windows.Forms.Label
    Friend WithEvents lbMainBatteryCharge As System.Windows.Forms.Label
    Friend WithEvents lbMainBatteryChargeTitle As System.Windows.Forms.Label
    Friend WithEvents lbMainBatteryStateTitle As System.Windows.Forms.Label
    Friend WithEvents lbBackupBatteryCharge As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lbEmailDoNotAdjust As System.Windows.Forms.Label
    Friend WithEvents lbCustomEmailSendTo As System.Windows.Forms.Label
    Friend WithEvents lbCustomEmailAcctToUse As System.Windows.Forms.Label
    Friend WithEvents txtAdminEmailAddressCus As System.Windows.Forms.TextBox
    Friend WithEvents txtThisDeviceEmailAddressCus As System.Windows.Forms.TextBox
    Friend WithEvents radUseCustomEmailAddresses As System.Windows.Forms.RadioButton
    Friend WithEvents lbBsEmailSendTo As System.Windows.Forms.Label
    Friend WithEvents lbEmailTabTitle As System.Windows.Forms.Label
    Friend WithEvents lbBsAcctToUse As System.Windows.Forms.Label
    Friend WithEvents radUseBsEmailAddresses As System.Windows.Forms.RadioButton
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents radUidAsNoOnly As System.Windows.Forms.RadioButton
    Friend WithEvents radUidAsnoWFields As System.Windows.Forms.RadioButton
    Friend WithEvents TabMisc As System.Windows.Forms.TabPage
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents lbDataFolder As System.Windows.Forms.Label
    Friend WithEvents lbDataFolderTitle As System.Windows.Forms.Label
    Friend WithEvents lbBuildDate As System.Windows.Forms.Label
    Friend WithEvents lbBuildDateCaption As System.Windows.Forms.Label
    Friend WithEvents chkVerifyRelatedDataOnScan As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbCompletedWmOnly As System.Windows.Forms.Label
    Friend WithEvents chkCompletedWmOnly As System.Windows.Forms.CheckBox
    Friend WithEvents tabMemory As System.Windows.Forms.TabPage
    Friend WithEvents Panel7 As System.Windows.Forms.Panel
    Friend WithEvents lbAPhysical As System.Windows.Forms.Label
    Friend WithEvents lbMemAvailable As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lbAPaging As System.Windows.Forms.Label
    Friend WithEvents lbAVirtual As System.Windows.Forms.Label
    Friend WithEvents lbTPagingVal As System.Windows.Forms.Label
    Friend WithEvents lbTVirtualVal As System.Windows.Forms.Label
    Friend WithEvents lbTPhysicalVal As System.Windows.Forms.Label
    Friend WithEvents lbTPaging As System.Windows.Forms.Label
    Friend WithEvents lbTVirtual As System.Windows.Forms.Label
    Friend WithEvents lbTPhysical As System.Windows.Forms.Label
    Friend WithEvents lbMemTotal As System.Windows.Forms.Label
    Friend WithEvents lbAPagingVal As System.Windows.Forms.Label
    Friend WithEvents lbAVirtualVal As System.Windows.Forms.Label
    Friend WithEvents lbAPhysicalVal As System.Windows.Forms.Label
    Friend WithEvents tabUsbSync As System.Windows.Forms.TabPage
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents radPickTcpIpOrUSB As System.Windows.Forms.RadioButton
    Friend WithEvents radUsb As System.Windows.Forms.RadioButton
    Friend WithEvents radTcpIp As System.Windows.Forms.RadioButton
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents radUseEmail2 As System.Windows.Forms.RadioButton
    Friend WithEvents tabDevice As System.Windows.Forms.TabPage
    Friend WithEvents tabConfig As System.Windows.Forms.TabPage
    Friend WithEvents tabCopyright As System.Windows.Forms.TabPage
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnDefaultIP As System.Windows.Forms.Button
    Friend WithEvents txtIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents lbIpInstructions As System.Windows.Forms.Label
    Friend WithEvents txtIpPort As System.Windows.Forms.TextBox
    Friend WithEvents lbIpPort As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lbBackupBatteryState As System.Windows.Forms.Label
    Friend WithEvents lbMainBatteryState As System.Windows.Forms.Label
    Friend WithEvents lbBackupBatteryTitle As System.Windows.Forms.Label
    Friend WithEvents lbMainBatteryTitle As System.Windows.Forms.Label
    Friend WithEvents lbDeviceID As System.Windows.Forms.Label
    Friend WithEvents lbDeviceIDcaption As System.Windows.Forms.Label
    Friend WithEvents lbCfVersion As System.Windows.Forms.Label
    Friend WithEvents lbCFversionCaption As System.Windows.Forms.Label
    Friend WithEvents lbBsVersion As System.Windows.Forms.Label
    Friend WithEvents lbBsVersionCaption As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents lbConfigName As System.Windows.Forms.Label
    Friend WithEvents lbConfigNameCaption As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents lbCopyright As System.Windows.Forms.Label
    Friend WithEvents lbWebAddress As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAbout))
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.tabTCP = New System.Windows.Forms.TabPage
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.btnDefaultIP = New System.Windows.Forms.Button
        Me.lbIpPort = New System.Windows.Forms.Label
        Me.txtCusIpAddress = New System.Windows.Forms.TextBox
        Me.txtIpPort = New System.Windows.Forms.TextBox
        Me.radUseCustomIP = New System.Windows.Forms.RadioButton
        Me.radUseDraraDorIP = New System.Windows.Forms.RadioButton
        Me.txtIPAddress = New System.Windows.Forms.TextBox
        Me.lbIpInstructions = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.tabDevice = New System.Windows.Forms.TabPage
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.lbBuildDate = New System.Windows.Forms.Label
        Me.lbBuildDateCaption = New System.Windows.Forms.Label
        Me.lbBackupBatteryCharge = New System.Windows.Forms.Label
        Me.lbBackupBatteryChargeTitle = New System.Windows.Forms.Label
        Me.lbBackupBatteryStateTitle = New System.Windows.Forms.Label
        Me.lbMainBatteryCharge = New System.Windows.Forms.Label
        Me.lbMainBatteryChargeTitle = New System.Windows.Forms.Label
        Me.lbMainBatteryStateTitle = New System.Windows.Forms.Label
        Me.lbBackupBatteryState = New System.Windows.Forms.Label
        Me.lbMainBatteryState = New System.Windows.Forms.Label
        Me.lbBackupBatteryTitle = New System.Windows.Forms.Label
        Me.lbMainBatteryTitle = New System.Windows.Forms.Label
        Me.lbDeviceID = New System.Windows.Forms.Label
        Me.lbDeviceIDcaption = New System.Windows.Forms.Label
        Me.lbCfVersion = New System.Windows.Forms.Label
        Me.lbCFversionCaption = New System.Windows.Forms.Label
        Me.lbBsVersion = New System.Windows.Forms.Label
        Me.lbBsVersionCaption = New System.Windows.Forms.Label
        Me.tabConfig = New System.Windows.Forms.TabPage
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.radUidAsnoWFields = New System.Windows.Forms.RadioButton
        Me.radUidAsNoOnly = New System.Windows.Forms.RadioButton
        Me.Label4 = New System.Windows.Forms.Label
        Me.lbConfigName = New System.Windows.Forms.Label
        Me.lbConfigNameCaption = New System.Windows.Forms.Label
        Me.tabCopyright = New System.Windows.Forms.TabPage
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.lbCopyright = New System.Windows.Forms.Label
        Me.lbWebAddress = New System.Windows.Forms.Label
        Me.tabEmail = New System.Windows.Forms.TabPage
        Me.Panel5 = New System.Windows.Forms.Panel
        Me.lbEmailDoNotAdjust = New System.Windows.Forms.Label
        Me.lbCustomEmailSendTo = New System.Windows.Forms.Label
        Me.lbCustomEmailAcctToUse = New System.Windows.Forms.Label
        Me.txtAdminEmailAddressCus = New System.Windows.Forms.TextBox
        Me.txtThisDeviceEmailAddressCus = New System.Windows.Forms.TextBox
        Me.radUseCustomEmailAddresses = New System.Windows.Forms.RadioButton
        Me.lbBsEmailSendTo = New System.Windows.Forms.Label
        Me.lbEmailTabTitle = New System.Windows.Forms.Label
        Me.lbBsAcctToUse = New System.Windows.Forms.Label
        Me.txtAdminEmailAddress = New System.Windows.Forms.TextBox
        Me.txtThisDeviceEmailAddress = New System.Windows.Forms.TextBox
        Me.radUseBsEmailAddresses = New System.Windows.Forms.RadioButton
        Me.TabMisc = New System.Windows.Forms.TabPage
        Me.Panel6 = New System.Windows.Forms.Panel
        Me.lbCompletedWmOnly = New System.Windows.Forms.Label
        Me.chkCompletedWmOnly = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.chkVerifyRelatedDataOnScan = New System.Windows.Forms.CheckBox
        Me.lbDataFolder = New System.Windows.Forms.Label
        Me.lbDataFolderTitle = New System.Windows.Forms.Label
        Me.tabMemory = New System.Windows.Forms.TabPage
        Me.Panel7 = New System.Windows.Forms.Panel
        Me.lbTPagingVal = New System.Windows.Forms.Label
        Me.lbTVirtualVal = New System.Windows.Forms.Label
        Me.lbTPhysicalVal = New System.Windows.Forms.Label
        Me.lbTPaging = New System.Windows.Forms.Label
        Me.lbTVirtual = New System.Windows.Forms.Label
        Me.lbTPhysical = New System.Windows.Forms.Label
        Me.lbMemTotal = New System.Windows.Forms.Label
        Me.lbAPagingVal = New System.Windows.Forms.Label
        Me.lbAVirtualVal = New System.Windows.Forms.Label
        Me.lbAPhysicalVal = New System.Windows.Forms.Label
        Me.lbAPaging = New System.Windows.Forms.Label
        Me.lbAVirtual = New System.Windows.Forms.Label
        Me.lbAPhysical = New System.Windows.Forms.Label
        Me.lbMemAvailable = New System.Windows.Forms.Label
        Me.tabUsbSync = New System.Windows.Forms.TabPage
        Me.Panel8 = New System.Windows.Forms.Panel
        Me.radUseEmail2 = New System.Windows.Forms.RadioButton
        Me.radPickTcpIpOrUSB = New System.Windows.Forms.RadioButton
        Me.radUsb = New System.Windows.Forms.RadioButton
        Me.radTcpIp = New System.Windows.Forms.RadioButton
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.mnuAbout = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.tabTCP.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.tabDevice.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.tabConfig.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.tabCopyright.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.tabEmail.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.TabMisc.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.tabMemory.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.tabUsbSync.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabTCP)
        Me.TabControl1.Controls.Add(Me.tabDevice)
        Me.TabControl1.Controls.Add(Me.tabConfig)
        Me.TabControl1.Controls.Add(Me.tabCopyright)
        Me.TabControl1.Controls.Add(Me.tabEmail)
        Me.TabControl1.Controls.Add(Me.TabMisc)
        Me.TabControl1.Controls.Add(Me.tabMemory)
        Me.TabControl1.Controls.Add(Me.tabUsbSync)
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(240, 256)
        Me.TabControl1.TabIndex = 0
        '
        'tabTCP
        '
        Me.tabTCP.Controls.Add(Me.Panel1)
        Me.tabTCP.Location = New System.Drawing.Point(4, 25)
        Me.tabTCP.Name = "tabTCP"
        Me.tabTCP.Size = New System.Drawing.Size(232, 227)
        Me.tabTCP.Text = "Ip Addr"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnDefaultIP)
        Me.Panel1.Controls.Add(Me.lbIpPort)
        Me.Panel1.Controls.Add(Me.txtCusIpAddress)
        Me.Panel1.Controls.Add(Me.txtIpPort)
        Me.Panel1.Controls.Add(Me.radUseCustomIP)
        Me.Panel1.Controls.Add(Me.radUseDraraDorIP)
        Me.Panel1.Controls.Add(Me.txtIPAddress)
        Me.Panel1.Controls.Add(Me.lbIpInstructions)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Location = New System.Drawing.Point(1, 1)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(232, 189)
        '
        'btnDefaultIP
        '
        Me.btnDefaultIP.Location = New System.Drawing.Point(171, 58)
        Me.btnDefaultIP.Name = "btnDefaultIP"
        Me.btnDefaultIP.Size = New System.Drawing.Size(54, 22)
        Me.btnDefaultIP.TabIndex = 0
        Me.btnDefaultIP.Text = "Default"
        '
        'lbIpPort
        '
        Me.lbIpPort.Location = New System.Drawing.Point(32, 57)
        Me.lbIpPort.Name = "lbIpPort"
        Me.lbIpPort.Size = New System.Drawing.Size(46, 18)
        Me.lbIpPort.Text = "IP Port"
        '
        'txtCusIpAddress
        '
        Me.txtCusIpAddress.Location = New System.Drawing.Point(99, 36)
        Me.txtCusIpAddress.Name = "txtCusIpAddress"
        Me.txtCusIpAddress.Size = New System.Drawing.Size(126, 23)
        Me.txtCusIpAddress.TabIndex = 3
        '
        'txtIpPort
        '
        Me.txtIpPort.Location = New System.Drawing.Point(99, 56)
        Me.txtIpPort.Name = "txtIpPort"
        Me.txtIpPort.Size = New System.Drawing.Size(54, 23)
        Me.txtIpPort.TabIndex = 4
        Me.txtIpPort.Text = "10200"
        '
        'radUseCustomIP
        '
        Me.radUseCustomIP.Location = New System.Drawing.Point(13, 36)
        Me.radUseCustomIP.Name = "radUseCustomIP"
        Me.radUseCustomIP.Size = New System.Drawing.Size(83, 20)
        Me.radUseCustomIP.TabIndex = 2
        Me.radUseCustomIP.TabStop = False
        Me.radUseCustomIP.Text = "Custom"
        '
        'radUseDraraDorIP
        '
        Me.radUseDraraDorIP.Checked = True
        Me.radUseDraraDorIP.Location = New System.Drawing.Point(13, 16)
        Me.radUseDraraDorIP.Name = "radUseDraraDorIP"
        Me.radUseDraraDorIP.Size = New System.Drawing.Size(86, 20)
        Me.radUseDraraDorIP.TabIndex = 0
        Me.radUseDraraDorIP.TabStop = False
        Me.radUseDraraDorIP.Text = "IxnoTor®"
        '
        'txtIPAddress
        '
        Me.txtIPAddress.Location = New System.Drawing.Point(99, 16)
        Me.txtIPAddress.Name = "txtIPAddress"
        Me.txtIPAddress.Size = New System.Drawing.Size(126, 23)
        Me.txtIPAddress.TabIndex = 1
        '
        'lbIpInstructions
        '
        Me.lbIpInstructions.Location = New System.Drawing.Point(3, 103)
        Me.lbIpInstructions.Name = "lbIpInstructions"
        Me.lbIpInstructions.Size = New System.Drawing.Size(223, 86)
        Me.lbIpInstructions.Text = "This information has been set by your IxnoTor administrator. Do not adjust unles" & _
            "s instructed to do so."
        Me.lbIpInstructions.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(7, 2)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(206, 18)
        Me.Label1.Text = "Tcp/Ip Address to Use:"
        '
        'tabDevice
        '
        Me.tabDevice.Controls.Add(Me.Panel2)
        Me.tabDevice.Location = New System.Drawing.Point(4, 25)
        Me.tabDevice.Name = "tabDevice"
        Me.tabDevice.Size = New System.Drawing.Size(232, 227)
        Me.tabDevice.Text = "Device"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.lbBuildDate)
        Me.Panel2.Controls.Add(Me.lbBuildDateCaption)
        Me.Panel2.Controls.Add(Me.lbBackupBatteryCharge)
        Me.Panel2.Controls.Add(Me.lbBackupBatteryChargeTitle)
        Me.Panel2.Controls.Add(Me.lbBackupBatteryStateTitle)
        Me.Panel2.Controls.Add(Me.lbMainBatteryCharge)
        Me.Panel2.Controls.Add(Me.lbMainBatteryChargeTitle)
        Me.Panel2.Controls.Add(Me.lbMainBatteryStateTitle)
        Me.Panel2.Controls.Add(Me.lbBackupBatteryState)
        Me.Panel2.Controls.Add(Me.lbMainBatteryState)
        Me.Panel2.Controls.Add(Me.lbBackupBatteryTitle)
        Me.Panel2.Controls.Add(Me.lbMainBatteryTitle)
        Me.Panel2.Controls.Add(Me.lbDeviceID)
        Me.Panel2.Controls.Add(Me.lbDeviceIDcaption)
        Me.Panel2.Controls.Add(Me.lbCfVersion)
        Me.Panel2.Controls.Add(Me.lbCFversionCaption)
        Me.Panel2.Controls.Add(Me.lbBsVersion)
        Me.Panel2.Controls.Add(Me.lbBsVersionCaption)
        Me.Panel2.Location = New System.Drawing.Point(1, 1)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(234, 213)
        '
        'lbBuildDate
        '
        Me.lbBuildDate.Location = New System.Drawing.Point(129, 21)
        Me.lbBuildDate.Name = "lbBuildDate"
        Me.lbBuildDate.Size = New System.Drawing.Size(97, 35)
        Me.lbBuildDate.Text = "1.0.0"
        '
        'lbBuildDateCaption
        '
        Me.lbBuildDateCaption.Location = New System.Drawing.Point(7, 21)
        Me.lbBuildDateCaption.Name = "lbBuildDateCaption"
        Me.lbBuildDateCaption.Size = New System.Drawing.Size(114, 16)
        Me.lbBuildDateCaption.Text = "Build Date:"
        Me.lbBuildDateCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbBackupBatteryCharge
        '
        Me.lbBackupBatteryCharge.Location = New System.Drawing.Point(136, 186)
        Me.lbBackupBatteryCharge.Name = "lbBackupBatteryCharge"
        Me.lbBackupBatteryCharge.Size = New System.Drawing.Size(77, 14)
        Me.lbBackupBatteryCharge.Text = "Unknown"
        '
        'lbBackupBatteryChargeTitle
        '
        Me.lbBackupBatteryChargeTitle.Location = New System.Drawing.Point(85, 186)
        Me.lbBackupBatteryChargeTitle.Name = "lbBackupBatteryChargeTitle"
        Me.lbBackupBatteryChargeTitle.Size = New System.Drawing.Size(48, 14)
        Me.lbBackupBatteryChargeTitle.Text = "Charge:"
        Me.lbBackupBatteryChargeTitle.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbBackupBatteryStateTitle
        '
        Me.lbBackupBatteryStateTitle.Location = New System.Drawing.Point(95, 171)
        Me.lbBackupBatteryStateTitle.Name = "lbBackupBatteryStateTitle"
        Me.lbBackupBatteryStateTitle.Size = New System.Drawing.Size(38, 14)
        Me.lbBackupBatteryStateTitle.Text = "State:"
        Me.lbBackupBatteryStateTitle.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbMainBatteryCharge
        '
        Me.lbMainBatteryCharge.Location = New System.Drawing.Point(136, 150)
        Me.lbMainBatteryCharge.Name = "lbMainBatteryCharge"
        Me.lbMainBatteryCharge.Size = New System.Drawing.Size(77, 14)
        Me.lbMainBatteryCharge.Text = "Unknown"
        '
        'lbMainBatteryChargeTitle
        '
        Me.lbMainBatteryChargeTitle.Location = New System.Drawing.Point(85, 150)
        Me.lbMainBatteryChargeTitle.Name = "lbMainBatteryChargeTitle"
        Me.lbMainBatteryChargeTitle.Size = New System.Drawing.Size(48, 14)
        Me.lbMainBatteryChargeTitle.Text = "Charge:"
        Me.lbMainBatteryChargeTitle.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbMainBatteryStateTitle
        '
        Me.lbMainBatteryStateTitle.Location = New System.Drawing.Point(95, 135)
        Me.lbMainBatteryStateTitle.Name = "lbMainBatteryStateTitle"
        Me.lbMainBatteryStateTitle.Size = New System.Drawing.Size(38, 14)
        Me.lbMainBatteryStateTitle.Text = "State:"
        Me.lbMainBatteryStateTitle.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbBackupBatteryState
        '
        Me.lbBackupBatteryState.Location = New System.Drawing.Point(136, 171)
        Me.lbBackupBatteryState.Name = "lbBackupBatteryState"
        Me.lbBackupBatteryState.Size = New System.Drawing.Size(77, 14)
        Me.lbBackupBatteryState.Text = "Unknown"
        '
        'lbMainBatteryState
        '
        Me.lbMainBatteryState.Location = New System.Drawing.Point(136, 135)
        Me.lbMainBatteryState.Name = "lbMainBatteryState"
        Me.lbMainBatteryState.Size = New System.Drawing.Size(77, 14)
        Me.lbMainBatteryState.Text = "Unknown"
        '
        'lbBackupBatteryTitle
        '
        Me.lbBackupBatteryTitle.Location = New System.Drawing.Point(6, 171)
        Me.lbBackupBatteryTitle.Name = "lbBackupBatteryTitle"
        Me.lbBackupBatteryTitle.Size = New System.Drawing.Size(91, 14)
        Me.lbBackupBatteryTitle.Text = "Backup Battery:"
        Me.lbBackupBatteryTitle.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbMainBatteryTitle
        '
        Me.lbMainBatteryTitle.Location = New System.Drawing.Point(19, 135)
        Me.lbMainBatteryTitle.Name = "lbMainBatteryTitle"
        Me.lbMainBatteryTitle.Size = New System.Drawing.Size(78, 14)
        Me.lbMainBatteryTitle.Text = "Main Battery:"
        Me.lbMainBatteryTitle.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbDeviceID
        '
        Me.lbDeviceID.Location = New System.Drawing.Point(4, 100)
        Me.lbDeviceID.Name = "lbDeviceID"
        Me.lbDeviceID.Size = New System.Drawing.Size(214, 32)
        Me.lbDeviceID.Text = "1.00.00"
        Me.lbDeviceID.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbDeviceIDcaption
        '
        Me.lbDeviceIDcaption.Location = New System.Drawing.Point(4, 83)
        Me.lbDeviceIDcaption.Name = "lbDeviceIDcaption"
        Me.lbDeviceIDcaption.Size = New System.Drawing.Size(214, 14)
        Me.lbDeviceIDcaption.Text = "Device ID"
        Me.lbDeviceIDcaption.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbCfVersion
        '
        Me.lbCfVersion.Location = New System.Drawing.Point(129, 64)
        Me.lbCfVersion.Name = "lbCfVersion"
        Me.lbCfVersion.Size = New System.Drawing.Size(100, 16)
        Me.lbCfVersion.Text = "1.00.00"
        '
        'lbCFversionCaption
        '
        Me.lbCFversionCaption.Location = New System.Drawing.Point(7, 64)
        Me.lbCFversionCaption.Name = "lbCFversionCaption"
        Me.lbCFversionCaption.Size = New System.Drawing.Size(114, 16)
        Me.lbCFversionCaption.Text = "Framework Version:"
        Me.lbCFversionCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbBsVersion
        '
        Me.lbBsVersion.Location = New System.Drawing.Point(155, 5)
        Me.lbBsVersion.Name = "lbBsVersion"
        Me.lbBsVersion.Size = New System.Drawing.Size(70, 16)
        Me.lbBsVersion.Text = "1.0.0"
        '
        'lbBsVersionCaption
        '
        Me.lbBsVersionCaption.Location = New System.Drawing.Point(7, 5)
        Me.lbBsVersionCaption.Name = "lbBsVersionCaption"
        Me.lbBsVersionCaption.Size = New System.Drawing.Size(141, 16)
        Me.lbBsVersionCaption.Text = "IxnoTor® Version:"
        Me.lbBsVersionCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tabConfig
        '
        Me.tabConfig.Controls.Add(Me.Panel3)
        Me.tabConfig.Location = New System.Drawing.Point(4, 25)
        Me.tabConfig.Name = "tabConfig"
        Me.tabConfig.Size = New System.Drawing.Size(232, 227)
        Me.tabConfig.Text = "Config"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.radUidAsnoWFields)
        Me.Panel3.Controls.Add(Me.radUidAsNoOnly)
        Me.Panel3.Controls.Add(Me.Label4)
        Me.Panel3.Controls.Add(Me.lbConfigName)
        Me.Panel3.Controls.Add(Me.lbConfigNameCaption)
        Me.Panel3.Location = New System.Drawing.Point(1, 1)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(224, 162)
        '
        'radUidAsnoWFields
        '
        Me.radUidAsnoWFields.Checked = True
        Me.radUidAsnoWFields.Location = New System.Drawing.Point(13, 128)
        Me.radUidAsnoWFields.Name = "radUidAsnoWFields"
        Me.radUidAsnoWFields.Size = New System.Drawing.Size(205, 20)
        Me.radUidAsnoWFields.TabIndex = 7
        Me.radUidAsnoWFields.Text = "Asset # + individual field values"
        '
        'radUidAsNoOnly
        '
        Me.radUidAsNoOnly.Location = New System.Drawing.Point(13, 105)
        Me.radUidAsNoOnly.Name = "radUidAsNoOnly"
        Me.radUidAsNoOnly.Size = New System.Drawing.Size(102, 20)
        Me.radUidAsNoOnly.TabIndex = 6
        Me.radUidAsNoOnly.TabStop = False
        Me.radUidAsNoOnly.Text = "Asset # Only"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 83)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(207, 21)
        Me.Label4.Text = "Interpret UID 'Construct 2' scans as:"
        '
        'lbConfigName
        '
        Me.lbConfigName.Location = New System.Drawing.Point(8, 28)
        Me.lbConfigName.Name = "lbConfigName"
        Me.lbConfigName.Size = New System.Drawing.Size(207, 44)
        Me.lbConfigName.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbConfigNameCaption
        '
        Me.lbConfigNameCaption.Location = New System.Drawing.Point(8, 8)
        Me.lbConfigNameCaption.Name = "lbConfigNameCaption"
        Me.lbConfigNameCaption.Size = New System.Drawing.Size(207, 16)
        Me.lbConfigNameCaption.Text = "Name:"
        Me.lbConfigNameCaption.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tabCopyright
        '
        Me.tabCopyright.Controls.Add(Me.Panel4)
        Me.tabCopyright.Location = New System.Drawing.Point(4, 25)
        Me.tabCopyright.Name = "tabCopyright"
        Me.tabCopyright.Size = New System.Drawing.Size(232, 227)
        Me.tabCopyright.Text = "Rights"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.lbCopyright)
        Me.Panel4.Controls.Add(Me.lbWebAddress)
        Me.Panel4.Location = New System.Drawing.Point(1, 1)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(224, 162)
        '
        'lbCopyright
        '
        Me.lbCopyright.Location = New System.Drawing.Point(5, 16)
        Me.lbCopyright.Name = "lbCopyright"
        Me.lbCopyright.Size = New System.Drawing.Size(214, 32)
        Me.lbCopyright.Text = "©Copyright IxnoTor®, Inc. 2004 All Rights Reserved."
        Me.lbCopyright.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbWebAddress
        '
        Me.lbWebAddress.Location = New System.Drawing.Point(44, 64)
        Me.lbWebAddress.Name = "lbWebAddress"
        Me.lbWebAddress.Size = New System.Drawing.Size(136, 16)
        Me.lbWebAddress.Text = "www.DraraDor.com"
        Me.lbWebAddress.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tabEmail
        '
        Me.tabEmail.Controls.Add(Me.Panel5)
        Me.tabEmail.Location = New System.Drawing.Point(4, 25)
        Me.tabEmail.Name = "tabEmail"
        Me.tabEmail.Size = New System.Drawing.Size(232, 227)
        Me.tabEmail.Text = "Email"
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.lbEmailDoNotAdjust)
        Me.Panel5.Controls.Add(Me.lbCustomEmailSendTo)
        Me.Panel5.Controls.Add(Me.lbCustomEmailAcctToUse)
        Me.Panel5.Controls.Add(Me.txtAdminEmailAddressCus)
        Me.Panel5.Controls.Add(Me.txtThisDeviceEmailAddressCus)
        Me.Panel5.Controls.Add(Me.radUseCustomEmailAddresses)
        Me.Panel5.Controls.Add(Me.lbBsEmailSendTo)
        Me.Panel5.Controls.Add(Me.lbEmailTabTitle)
        Me.Panel5.Controls.Add(Me.lbBsAcctToUse)
        Me.Panel5.Controls.Add(Me.txtAdminEmailAddress)
        Me.Panel5.Controls.Add(Me.txtThisDeviceEmailAddress)
        Me.Panel5.Controls.Add(Me.radUseBsEmailAddresses)
        Me.Panel5.Location = New System.Drawing.Point(1, 1)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(235, 162)
        '
        'lbEmailDoNotAdjust
        '
        Me.lbEmailDoNotAdjust.Location = New System.Drawing.Point(4, 144)
        Me.lbEmailDoNotAdjust.Name = "lbEmailDoNotAdjust"
        Me.lbEmailDoNotAdjust.Size = New System.Drawing.Size(223, 15)
        Me.lbEmailDoNotAdjust.Text = "Do not adjust unless told to do so."
        Me.lbEmailDoNotAdjust.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbCustomEmailSendTo
        '
        Me.lbCustomEmailSendTo.Location = New System.Drawing.Point(6, 101)
        Me.lbCustomEmailSendTo.Name = "lbCustomEmailSendTo"
        Me.lbCustomEmailSendTo.Size = New System.Drawing.Size(57, 18)
        Me.lbCustomEmailSendTo.Text = "Send To:"
        Me.lbCustomEmailSendTo.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbCustomEmailAcctToUse
        '
        Me.lbCustomEmailAcctToUse.Location = New System.Drawing.Point(6, 121)
        Me.lbCustomEmailAcctToUse.Name = "lbCustomEmailAcctToUse"
        Me.lbCustomEmailAcctToUse.Size = New System.Drawing.Size(57, 18)
        Me.lbCustomEmailAcctToUse.Text = "From:"
        Me.lbCustomEmailAcctToUse.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtAdminEmailAddressCus
        '
        Me.txtAdminEmailAddressCus.Location = New System.Drawing.Point(64, 99)
        Me.txtAdminEmailAddressCus.Name = "txtAdminEmailAddressCus"
        Me.txtAdminEmailAddressCus.Size = New System.Drawing.Size(167, 23)
        Me.txtAdminEmailAddressCus.TabIndex = 39
        '
        'txtThisDeviceEmailAddressCus
        '
        Me.txtThisDeviceEmailAddressCus.Location = New System.Drawing.Point(64, 121)
        Me.txtThisDeviceEmailAddressCus.Name = "txtThisDeviceEmailAddressCus"
        Me.txtThisDeviceEmailAddressCus.Size = New System.Drawing.Size(167, 23)
        Me.txtThisDeviceEmailAddressCus.TabIndex = 38
        '
        'radUseCustomEmailAddresses
        '
        Me.radUseCustomEmailAddresses.Location = New System.Drawing.Point(3, 80)
        Me.radUseCustomEmailAddresses.Name = "radUseCustomEmailAddresses"
        Me.radUseCustomEmailAddresses.Size = New System.Drawing.Size(65, 20)
        Me.radUseCustomEmailAddresses.TabIndex = 37
        Me.radUseCustomEmailAddresses.TabStop = False
        Me.radUseCustomEmailAddresses.Text = "Custom"
        '
        'lbBsEmailSendTo
        '
        Me.lbBsEmailSendTo.Location = New System.Drawing.Point(6, 39)
        Me.lbBsEmailSendTo.Name = "lbBsEmailSendTo"
        Me.lbBsEmailSendTo.Size = New System.Drawing.Size(57, 18)
        Me.lbBsEmailSendTo.Text = "Send To:"
        Me.lbBsEmailSendTo.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbEmailTabTitle
        '
        Me.lbEmailTabTitle.Location = New System.Drawing.Point(3, 2)
        Me.lbEmailTabTitle.Name = "lbEmailTabTitle"
        Me.lbEmailTabTitle.Size = New System.Drawing.Size(221, 19)
        Me.lbEmailTabTitle.Text = "Email Addresses to Use."
        '
        'lbBsAcctToUse
        '
        Me.lbBsAcctToUse.Location = New System.Drawing.Point(6, 60)
        Me.lbBsAcctToUse.Name = "lbBsAcctToUse"
        Me.lbBsAcctToUse.Size = New System.Drawing.Size(57, 18)
        Me.lbBsAcctToUse.Text = "From:"
        Me.lbBsAcctToUse.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtAdminEmailAddress
        '
        Me.txtAdminEmailAddress.Location = New System.Drawing.Point(64, 37)
        Me.txtAdminEmailAddress.Name = "txtAdminEmailAddress"
        Me.txtAdminEmailAddress.Size = New System.Drawing.Size(167, 23)
        Me.txtAdminEmailAddress.TabIndex = 21
        '
        'txtThisDeviceEmailAddress
        '
        Me.txtThisDeviceEmailAddress.Location = New System.Drawing.Point(64, 59)
        Me.txtThisDeviceEmailAddress.Name = "txtThisDeviceEmailAddress"
        Me.txtThisDeviceEmailAddress.Size = New System.Drawing.Size(167, 23)
        Me.txtThisDeviceEmailAddress.TabIndex = 15
        '
        'radUseBsEmailAddresses
        '
        Me.radUseBsEmailAddresses.Checked = True
        Me.radUseBsEmailAddresses.Location = New System.Drawing.Point(1, 19)
        Me.radUseBsEmailAddresses.Name = "radUseBsEmailAddresses"
        Me.radUseBsEmailAddresses.Size = New System.Drawing.Size(86, 20)
        Me.radUseBsEmailAddresses.TabIndex = 36
        Me.radUseBsEmailAddresses.TabStop = False
        Me.radUseBsEmailAddresses.Text = "IxnoTor®"
        '
        'TabMisc
        '
        Me.TabMisc.Controls.Add(Me.Panel6)
        Me.TabMisc.Location = New System.Drawing.Point(4, 25)
        Me.TabMisc.Name = "TabMisc"
        Me.TabMisc.Size = New System.Drawing.Size(232, 227)
        Me.TabMisc.Text = "Misc"
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.lbCompletedWmOnly)
        Me.Panel6.Controls.Add(Me.chkCompletedWmOnly)
        Me.Panel6.Controls.Add(Me.Label5)
        Me.Panel6.Controls.Add(Me.chkVerifyRelatedDataOnScan)
        Me.Panel6.Controls.Add(Me.lbDataFolder)
        Me.Panel6.Controls.Add(Me.lbDataFolderTitle)
        Me.Panel6.Location = New System.Drawing.Point(0, 0)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(233, 162)
        '
        'lbCompletedWmOnly
        '
        Me.lbCompletedWmOnly.Location = New System.Drawing.Point(37, 118)
        Me.lbCompletedWmOnly.Name = "lbCompletedWmOnly"
        Me.lbCompletedWmOnly.Size = New System.Drawing.Size(186, 35)
        Me.lbCompletedWmOnly.Text = "Send/Clear Only Completed Service Orders"
        '
        'chkCompletedWmOnly
        '
        Me.chkCompletedWmOnly.Location = New System.Drawing.Point(12, 116)
        Me.chkCompletedWmOnly.Name = "chkCompletedWmOnly"
        Me.chkCompletedWmOnly.Size = New System.Drawing.Size(21, 20)
        Me.chkCompletedWmOnly.TabIndex = 11
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(37, 59)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(186, 47)
        Me.Label5.Text = "When entering or scanning a value with 'fill in' fields, ask if it is ok to fill t" & _
            "hem in."
        '
        'chkVerifyRelatedDataOnScan
        '
        Me.chkVerifyRelatedDataOnScan.Checked = True
        Me.chkVerifyRelatedDataOnScan.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkVerifyRelatedDataOnScan.Location = New System.Drawing.Point(12, 59)
        Me.chkVerifyRelatedDataOnScan.Name = "chkVerifyRelatedDataOnScan"
        Me.chkVerifyRelatedDataOnScan.Size = New System.Drawing.Size(26, 21)
        Me.chkVerifyRelatedDataOnScan.TabIndex = 2
        '
        'lbDataFolder
        '
        Me.lbDataFolder.Location = New System.Drawing.Point(4, 23)
        Me.lbDataFolder.Name = "lbDataFolder"
        Me.lbDataFolder.Size = New System.Drawing.Size(226, 32)
        Me.lbDataFolder.Text = "\Aplication\DraraDor\Data\"
        Me.lbDataFolder.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbDataFolderTitle
        '
        Me.lbDataFolderTitle.Location = New System.Drawing.Point(4, 5)
        Me.lbDataFolderTitle.Name = "lbDataFolderTitle"
        Me.lbDataFolderTitle.Size = New System.Drawing.Size(214, 14)
        Me.lbDataFolderTitle.Text = "Data Folder"
        Me.lbDataFolderTitle.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tabMemory
        '
        Me.tabMemory.Controls.Add(Me.Panel7)
        Me.tabMemory.Location = New System.Drawing.Point(4, 25)
        Me.tabMemory.Name = "tabMemory"
        Me.tabMemory.Size = New System.Drawing.Size(232, 227)
        Me.tabMemory.Text = "Memory"
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.lbTPagingVal)
        Me.Panel7.Controls.Add(Me.lbTVirtualVal)
        Me.Panel7.Controls.Add(Me.lbTPhysicalVal)
        Me.Panel7.Controls.Add(Me.lbTPaging)
        Me.Panel7.Controls.Add(Me.lbTVirtual)
        Me.Panel7.Controls.Add(Me.lbTPhysical)
        Me.Panel7.Controls.Add(Me.lbMemTotal)
        Me.Panel7.Controls.Add(Me.lbAPagingVal)
        Me.Panel7.Controls.Add(Me.lbAVirtualVal)
        Me.Panel7.Controls.Add(Me.lbAPhysicalVal)
        Me.Panel7.Controls.Add(Me.lbAPaging)
        Me.Panel7.Controls.Add(Me.lbAVirtual)
        Me.Panel7.Controls.Add(Me.lbAPhysical)
        Me.Panel7.Controls.Add(Me.lbMemAvailable)
        Me.Panel7.Location = New System.Drawing.Point(4, 35)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(233, 162)
        '
        'lbTPagingVal
        '
        Me.lbTPagingVal.Location = New System.Drawing.Point(118, 143)
        Me.lbTPagingVal.Name = "lbTPagingVal"
        Me.lbTPagingVal.Size = New System.Drawing.Size(102, 15)
        Me.lbTPagingVal.Text = "unknown"
        '
        'lbTVirtualVal
        '
        Me.lbTVirtualVal.Location = New System.Drawing.Point(118, 124)
        Me.lbTVirtualVal.Name = "lbTVirtualVal"
        Me.lbTVirtualVal.Size = New System.Drawing.Size(102, 15)
        Me.lbTVirtualVal.Text = "unknown"
        '
        'lbTPhysicalVal
        '
        Me.lbTPhysicalVal.Location = New System.Drawing.Point(118, 106)
        Me.lbTPhysicalVal.Name = "lbTPhysicalVal"
        Me.lbTPhysicalVal.Size = New System.Drawing.Size(102, 15)
        Me.lbTPhysicalVal.Text = "unknown"
        '
        'lbTPaging
        '
        Me.lbTPaging.Location = New System.Drawing.Point(12, 143)
        Me.lbTPaging.Name = "lbTPaging"
        Me.lbTPaging.Size = New System.Drawing.Size(102, 15)
        Me.lbTPaging.Text = "PagingFile: "
        Me.lbTPaging.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbTVirtual
        '
        Me.lbTVirtual.Location = New System.Drawing.Point(12, 124)
        Me.lbTVirtual.Name = "lbTVirtual"
        Me.lbTVirtual.Size = New System.Drawing.Size(102, 15)
        Me.lbTVirtual.Text = "Virtual: "
        Me.lbTVirtual.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbTPhysical
        '
        Me.lbTPhysical.Location = New System.Drawing.Point(12, 106)
        Me.lbTPhysical.Name = "lbTPhysical"
        Me.lbTPhysical.Size = New System.Drawing.Size(102, 15)
        Me.lbTPhysical.Text = "Physical: "
        Me.lbTPhysical.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbMemTotal
        '
        Me.lbMemTotal.Location = New System.Drawing.Point(4, 86)
        Me.lbMemTotal.Name = "lbMemTotal"
        Me.lbMemTotal.Size = New System.Drawing.Size(225, 14)
        Me.lbMemTotal.Text = "Total"
        Me.lbMemTotal.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbAPagingVal
        '
        Me.lbAPagingVal.Location = New System.Drawing.Point(118, 62)
        Me.lbAPagingVal.Name = "lbAPagingVal"
        Me.lbAPagingVal.Size = New System.Drawing.Size(102, 15)
        Me.lbAPagingVal.Text = "unknown"
        '
        'lbAVirtualVal
        '
        Me.lbAVirtualVal.Location = New System.Drawing.Point(118, 43)
        Me.lbAVirtualVal.Name = "lbAVirtualVal"
        Me.lbAVirtualVal.Size = New System.Drawing.Size(102, 15)
        Me.lbAVirtualVal.Text = "unknown"
        '
        'lbAPhysicalVal
        '
        Me.lbAPhysicalVal.Location = New System.Drawing.Point(118, 25)
        Me.lbAPhysicalVal.Name = "lbAPhysicalVal"
        Me.lbAPhysicalVal.Size = New System.Drawing.Size(102, 15)
        Me.lbAPhysicalVal.Text = "unknown"
        '
        'lbAPaging
        '
        Me.lbAPaging.Location = New System.Drawing.Point(12, 62)
        Me.lbAPaging.Name = "lbAPaging"
        Me.lbAPaging.Size = New System.Drawing.Size(102, 15)
        Me.lbAPaging.Text = "PagingFile: "
        Me.lbAPaging.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbAVirtual
        '
        Me.lbAVirtual.Location = New System.Drawing.Point(12, 43)
        Me.lbAVirtual.Name = "lbAVirtual"
        Me.lbAVirtual.Size = New System.Drawing.Size(102, 15)
        Me.lbAVirtual.Text = "Virtual: "
        Me.lbAVirtual.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbAPhysical
        '
        Me.lbAPhysical.Location = New System.Drawing.Point(12, 25)
        Me.lbAPhysical.Name = "lbAPhysical"
        Me.lbAPhysical.Size = New System.Drawing.Size(102, 15)
        Me.lbAPhysical.Text = "Physical: "
        Me.lbAPhysical.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbMemAvailable
        '
        Me.lbMemAvailable.Location = New System.Drawing.Point(4, 5)
        Me.lbMemAvailable.Name = "lbMemAvailable"
        Me.lbMemAvailable.Size = New System.Drawing.Size(225, 14)
        Me.lbMemAvailable.Text = "Available"
        Me.lbMemAvailable.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tabUsbSync
        '
        Me.tabUsbSync.Controls.Add(Me.Panel8)
        Me.tabUsbSync.Location = New System.Drawing.Point(4, 25)
        Me.tabUsbSync.Name = "tabUsbSync"
        Me.tabUsbSync.Size = New System.Drawing.Size(232, 227)
        Me.tabUsbSync.Text = "Sync"
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.radUseEmail2)
        Me.Panel8.Controls.Add(Me.radPickTcpIpOrUSB)
        Me.Panel8.Controls.Add(Me.radUsb)
        Me.Panel8.Controls.Add(Me.radTcpIp)
        Me.Panel8.Controls.Add(Me.Label13)
        Me.Panel8.Controls.Add(Me.Label14)
        Me.Panel8.Location = New System.Drawing.Point(1, 0)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(232, 197)
        '
        'radUseEmail2
        '
        Me.radUseEmail2.Location = New System.Drawing.Point(20, 60)
        Me.radUseEmail2.Name = "radUseEmail2"
        Me.radUseEmail2.Size = New System.Drawing.Size(201, 20)
        Me.radUseEmail2.TabIndex = 19
        Me.radUseEmail2.TabStop = False
        Me.radUseEmail2.Text = "Email (configure in Email tab)"
        '
        'radPickTcpIpOrUSB
        '
        Me.radPickTcpIpOrUSB.Location = New System.Drawing.Point(20, 80)
        Me.radPickTcpIpOrUSB.Name = "radPickTcpIpOrUSB"
        Me.radPickTcpIpOrUSB.Size = New System.Drawing.Size(140, 20)
        Me.radPickTcpIpOrUSB.TabIndex = 16
        Me.radPickTcpIpOrUSB.TabStop = False
        Me.radPickTcpIpOrUSB.Text = "Allow user to pick"
        '
        'radUsb
        '
        Me.radUsb.Location = New System.Drawing.Point(20, 40)
        Me.radUsb.Name = "radUsb"
        Me.radUsb.Size = New System.Drawing.Size(124, 20)
        Me.radUsb.TabIndex = 2
        Me.radUsb.TabStop = False
        Me.radUsb.Text = "USB (MPD)"
        '
        'radTcpIp
        '
        Me.radTcpIp.Checked = True
        Me.radTcpIp.Location = New System.Drawing.Point(20, 20)
        Me.radTcpIp.Name = "radTcpIp"
        Me.radTcpIp.Size = New System.Drawing.Size(140, 20)
        Me.radTcpIp.TabIndex = 0
        Me.radTcpIp.Text = "Network (WMDC)"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(3, 101)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(225, 96)
        Me.Label13.Text = "Network sync requires Windows Mobile Device Center (WMDC) with a cradle but not w" & _
            "ith WIFI. USB requires a cradle. Email not always available."
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(7, 5)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(81, 18)
        Me.Label14.Text = "Sync method:"
        '
        'mnuAbout
        '
        Me.mnuAbout.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = ""
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(16, 51)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(207, 23)
        Me.TextBox1.TabIndex = 21
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(7, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(206, 18)
        Me.Label2.Text = "E-mail Address to send data to:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(6, 3)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(221, 33)
        Me.Label3.Text = "To use Email enter the two addresses below."
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(16, 89)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(207, 23)
        Me.TextBox2.TabIndex = 15
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(7, 74)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(206, 18)
        Me.Label7.Text = "E-mail Address for this device:"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(5, 110)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(223, 49)
        Me.Label8.Text = "This information has been set by your IxnoTor administrator. do not adjust unles" & _
            "s instructed to do so."
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(37, 118)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(186, 35)
        Me.Label6.Text = "Send/Clear Only Completed Service Orders"
        '
        'CheckBox1
        '
        Me.CheckBox1.Location = New System.Drawing.Point(12, 116)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(21, 20)
        Me.CheckBox1.TabIndex = 11
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(37, 59)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(186, 47)
        Me.Label9.Text = "When entering or scanning a value with 'fill in' fields, ask if it is ok to fill t" & _
            "hem in."
        '
        'CheckBox2
        '
        Me.CheckBox2.Checked = True
        Me.CheckBox2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox2.Location = New System.Drawing.Point(12, 59)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(26, 21)
        Me.CheckBox2.TabIndex = 2
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(4, 23)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(226, 32)
        Me.Label10.Text = "\Aplication\DraraDor\Data\"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(4, 5)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(214, 14)
        Me.Label11.Text = "Data Folder"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.TabControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.mnuAbout
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.Text = "IxnoTor"
        Me.TabControl1.ResumeLayout(False)
        Me.tabTCP.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.tabDevice.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.tabConfig.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.tabCopyright.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.tabEmail.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.TabMisc.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.tabMemory.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        Me.tabUsbSync.ResumeLayout(False)
        Me.Panel8.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
