Namespace TeltaLio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgInputBox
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dlgInputBox))
        Me.btnInputBoxOk = New System.Windows.Forms.Button
        Me.btnInputBoxCancel = New System.Windows.Forms.Button
        Me.txtInput = New System.Windows.Forms.TextBox
        Me.lbInputBox = New System.Windows.Forms.Label
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnInputBoxOk
        '
        Me.btnInputBoxOk.Location = New System.Drawing.Point(16, 17)
        Me.btnInputBoxOk.Name = "btnInputBoxOk"
        Me.btnInputBoxOk.Size = New System.Drawing.Size(72, 22)
        Me.btnInputBoxOk.TabIndex = 0
        Me.btnInputBoxOk.Text = "&Ok"
        '
        'btnInputBoxCancel
        '
        Me.btnInputBoxCancel.Location = New System.Drawing.Point(130, 17)
        Me.btnInputBoxCancel.Name = "btnInputBoxCancel"
        Me.btnInputBoxCancel.Size = New System.Drawing.Size(72, 22)
        Me.btnInputBoxCancel.TabIndex = 1
        Me.btnInputBoxCancel.Text = "&Cancel"
        '
        'txtInput
        '
        Me.txtInput.Dock = System.Windows.Forms.DockStyle.Top
        Me.txtInput.Location = New System.Drawing.Point(11, 91)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(218, 21)
        Me.txtInput.TabIndex = 2
        Me.txtInput.Text = "txtInputBox"
        '
        'lbInputBox
        '
        Me.lbInputBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbInputBox.Location = New System.Drawing.Point(11, 12)
        Me.lbInputBox.Name = "lbInputBox"
        Me.lbInputBox.Size = New System.Drawing.Size(218, 79)
        Me.lbInputBox.Text = "lbMsg"
        '
        'InputPanel1
        '
        Me.InputPanel1.Enabled = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnInputBoxOk)
        Me.Panel1.Controls.Add(Me.btnInputBoxCancel)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(11, 112)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(218, 55)
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel2.Location = New System.Drawing.Point(0, 12)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(11, 256)
        '
        'Panel3
        '
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel3.Location = New System.Drawing.Point(229, 12)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(11, 256)
        '
        'Panel4
        '
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(240, 12)
        '
        'dlgInputBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.txtInput)
        Me.Controls.Add(Me.lbInputBox)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel4)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "dlgInputBox"
        Me.Text = "Bar|Scan-Input"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnInputBoxOk As System.Windows.Forms.Button
    Friend WithEvents btnInputBoxCancel As System.Windows.Forms.Button
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Public WithEvents txtInput As System.Windows.Forms.TextBox
    Public WithEvents lbInputBox As System.Windows.Forms.Label
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
End Class
End Namespace
