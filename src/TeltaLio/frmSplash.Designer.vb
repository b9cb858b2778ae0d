Namespace TeltaLio
Partial Class frmsplash
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lbLicense As System.Windows.Forms.Label
    Friend WithEvents lbSendStatus As System.Windows.Forms.Label
    Friend WithEvents lbNumScanned As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents pbLogo As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmsplash))
        Me.pbLogo = New System.Windows.Forms.PictureBox
        Me.lbLicense = New System.Windows.Forms.Label
        Me.lbSendStatus = New System.Windows.Forms.Label
        Me.lbNumScanned = New System.Windows.Forms.Label
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'pbLogo
        '
        Me.pbLogo.Image = CType(resources.GetObject("pbLogo.Image"), System.Drawing.Image)
        Me.pbLogo.Location = New System.Drawing.Point(29, 24)
        Me.pbLogo.Name = "pbLogo"
        Me.pbLogo.Size = New System.Drawing.Size(176, 88)
        Me.pbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'lbLicense
        '
        Me.lbLicense.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lbLicense.ForeColor = System.Drawing.Color.Black
        Me.lbLicense.Location = New System.Drawing.Point(8, 150)
        Me.lbLicense.Name = "lbLicense"
        Me.lbLicense.Size = New System.Drawing.Size(216, 32)
        Me.lbLicense.Text = "Loading..."
        Me.lbLicense.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbSendStatus
        '
        Me.lbSendStatus.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lbSendStatus.ForeColor = System.Drawing.Color.Black
        Me.lbSendStatus.Location = New System.Drawing.Point(8, 176)
        Me.lbSendStatus.Name = "lbSendStatus"
        Me.lbSendStatus.Size = New System.Drawing.Size(216, 58)
        Me.lbSendStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbNumScanned
        '
        Me.lbNumScanned.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lbNumScanned.ForeColor = System.Drawing.Color.Black
        Me.lbNumScanned.Location = New System.Drawing.Point(8, 120)
        Me.lbNumScanned.Name = "lbNumScanned"
        Me.lbNumScanned.Size = New System.Drawing.Size(216, 26)
        Me.lbNumScanned.Text = "#Assets:0   Tags:0   Takes:0"
        Me.lbNumScanned.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 272)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(221, 20)
        Me.ProgressBar1.Visible = False
        '
        'frmsplash
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lbNumScanned)
        Me.Controls.Add(Me.lbSendStatus)
        Me.Controls.Add(Me.lbLicense)
        Me.Controls.Add(Me.pbLogo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmsplash"
        Me.Text = "Bar|Scan"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
