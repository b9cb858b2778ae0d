Namespace TeltaLio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSignature
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSignature))
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.lbTitle = New System.Windows.Forms.Label
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnClear = New System.Windows.Forms.Button
        Me.lbValue = New System.Windows.Forms.Label
        Me.InpPanelAbout = New Microsoft.WindowsCE.Forms.InputPanel
        Me.pnOkClear = New System.Windows.Forms.Panel
        Me.lbPleaseSignBelow = New System.Windows.Forms.Label
        Me.pnOkClear.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbTitle
        '
        Me.lbTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbTitle.Location = New System.Drawing.Point(0, 0)
        Me.lbTitle.Name = "lbTitle"
        Me.lbTitle.Size = New System.Drawing.Size(240, 20)
        Me.lbTitle.Text = "lbTitle"
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(37, 6)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(72, 22)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Text = "Ok"
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Location = New System.Drawing.Point(132, 6)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 22)
        Me.btnClear.TabIndex = 6
        Me.btnClear.Text = "Clear"
        '
        'lbValue
        '
        Me.lbValue.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbValue.Location = New System.Drawing.Point(0, 20)
        Me.lbValue.Name = "lbValue"
        Me.lbValue.Size = New System.Drawing.Size(240, 30)
        Me.lbValue.Text = "lbValue"
        '
        'pnOkClear
        '
        Me.pnOkClear.Controls.Add(Me.btnOk)
        Me.pnOkClear.Controls.Add(Me.btnClear)
        Me.pnOkClear.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnOkClear.Location = New System.Drawing.Point(0, 262)
        Me.pnOkClear.Name = "pnOkClear"
        Me.pnOkClear.Size = New System.Drawing.Size(240, 32)
        '
        'lbPleaseSignBelow
        '
        Me.lbPleaseSignBelow.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbPleaseSignBelow.Location = New System.Drawing.Point(0, 50)
        Me.lbPleaseSignBelow.Name = "lbPleaseSignBelow"
        Me.lbPleaseSignBelow.Size = New System.Drawing.Size(240, 20)
        Me.lbPleaseSignBelow.Text = "Please Sign Below"
        Me.lbPleaseSignBelow.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmSignature
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.pnOkClear)
        Me.Controls.Add(Me.lbPleaseSignBelow)
        Me.Controls.Add(Me.lbValue)
        Me.Controls.Add(Me.lbTitle)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmSignature"
        Me.Text = "Bar|Scan"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnOkClear.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents InpPanelAbout As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents pnOkClear As System.Windows.Forms.Panel
    Public WithEvents lbTitle As System.Windows.Forms.Label
    Public WithEvents lbValue As System.Windows.Forms.Label
    Friend WithEvents lbPleaseSignBelow As System.Windows.Forms.Label
End Class
End Namespace
