Namespace TeltaLio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmParentChild
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Me.ReaderFormEventHandler IsNot Nothing Then
                Me.ReaderFormEventHandler = Nothing
            End If
            Me.lstParent = Nothing
            Me.spLstParent = Nothing
            Me.dgChild = Nothing
            Me.dgParentSingleton = Nothing
            Me.spParent = Nothing
            Me.grdLookupWm = Nothing
            Me.grdLookupWd = Nothing
            Me.spInstructions = Nothing
            Me.txtInstructions = Nothing
            Me.ReaderFormEventHandler = Nothing

            Me.InpPanelPc.Dispose()
            Me.InpPanelPc = Nothing
            Me.mnuParentChild.MenuItems.Clear()
            Me.mnuParentChild.Dispose()
        End If
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmParentChild))
        Me.mnuParentChild = New System.Windows.Forms.MainMenu()
        Me.mnuPcSave = New System.Windows.Forms.MenuItem()
        Me.mnuPcCancel = New System.Windows.Forms.MenuItem()
        Me.mnuPcTools = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsView = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsViewAll = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsViewList = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsViewParent = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsViewChild = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsAdd = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsAddSvc = New System.Windows.Forms.MenuItem()
        Me.mnuPcToolsAddLine = New System.Windows.Forms.MenuItem()
        Me.mnuToolsSet = New System.Windows.Forms.MenuItem()
        Me.mnuToolsSetScan = New System.Windows.Forms.MenuItem()
        Me.mnuToolsSetScanFind = New System.Windows.Forms.MenuItem()
        Me.mnuToolsSetScanData = New System.Windows.Forms.MenuItem()
        Me.mnuToolsSetScanCompletion = New System.Windows.Forms.MenuItem()
        Me.mnuPcFont = New System.Windows.Forms.MenuItem()
        Me.mnuPcFont12 = New System.Windows.Forms.MenuItem()
        Me.mnuPcFont10 = New System.Windows.Forms.MenuItem()
        Me.mnuPcFont8 = New System.Windows.Forms.MenuItem()
        Me.InpPanelPc = New Microsoft.WindowsCE.Forms.InputPanel()
        Me.SuspendLayout()
        '
        'mnuParentChild
        '
        Me.mnuParentChild.MenuItems.Add(Me.mnuPcSave)
        Me.mnuParentChild.MenuItems.Add(Me.mnuPcCancel)
        Me.mnuParentChild.MenuItems.Add(Me.mnuPcTools)
        Me.mnuParentChild.MenuItems.Add(Me.mnuPcFont)
        '
        'mnuPcSave
        '
        Me.mnuPcSave.Text = "&Save"
        '
        'mnuPcCancel
        '
        Me.mnuPcCancel.Text = "&Cancel"
        '
        'mnuPcTools
        '
        Me.mnuPcTools.MenuItems.Add(Me.mnuPcToolsView)
        Me.mnuPcTools.MenuItems.Add(Me.mnuPcToolsAdd)
        Me.mnuPcTools.MenuItems.Add(Me.mnuToolsSet)
        Me.mnuPcTools.Text = "&Tools"
        '
        'mnuPcToolsView
        '
        Me.mnuPcToolsView.MenuItems.Add(Me.mnuPcToolsViewAll)
        Me.mnuPcToolsView.MenuItems.Add(Me.mnuPcToolsViewList)
        Me.mnuPcToolsView.MenuItems.Add(Me.mnuPcToolsViewParent)
        Me.mnuPcToolsView.MenuItems.Add(Me.mnuPcToolsViewChild)
        Me.mnuPcToolsView.Text = "View"
        '
        'mnuPcToolsViewAll
        '
        Me.mnuPcToolsViewAll.Text = "All"
        '
        'mnuPcToolsViewList
        '
        Me.mnuPcToolsViewList.Text = "Service Order List"
        '
        'mnuPcToolsViewParent
        '
        Me.mnuPcToolsViewParent.Text = "Current Service Order"
        '
        'mnuPcToolsViewChild
        '
        Me.mnuPcToolsViewChild.Text = "Line Items"
        '
        'mnuPcToolsAdd
        '
        Me.mnuPcToolsAdd.MenuItems.Add(Me.mnuPcToolsAddSvc)
        Me.mnuPcToolsAdd.MenuItems.Add(Me.mnuPcToolsAddLine)
        Me.mnuPcToolsAdd.Text = "Add"
        '
        'mnuPcToolsAddSvc
        '
        Me.mnuPcToolsAddSvc.Text = "Service Order"
        '
        'mnuPcToolsAddLine
        '
        Me.mnuPcToolsAddLine.Text = "Line Item"
        '
        'mnuToolsSet
        '
        Me.mnuToolsSet.MenuItems.Add(Me.mnuToolsSetScan)
        Me.mnuToolsSet.Text = "Set"
        '
        'mnuToolsSetScan
        '
        Me.mnuToolsSetScan.MenuItems.Add(Me.mnuToolsSetScanFind)
        Me.mnuToolsSetScan.MenuItems.Add(Me.mnuToolsSetScanData)
        Me.mnuToolsSetScan.MenuItems.Add(Me.mnuToolsSetScanCompletion)
        Me.mnuToolsSetScan.Text = "Scan"
        '
        'mnuToolsSetScanFind
        '
        Me.mnuToolsSetScanFind.Checked = True
        Me.mnuToolsSetScanFind.Text = "As 'Find'"
        '
        'mnuToolsSetScanData
        '
        Me.mnuToolsSetScanData.Text = "As 'Data'"
        '
        'mnuToolsSetScanCompletion
        '
        Me.mnuToolsSetScanCompletion.Text = "As Completion Toggle"
        '
        'mnuPcFont
        '
        Me.mnuPcFont.MenuItems.Add(Me.mnuPcFont12)
        Me.mnuPcFont.MenuItems.Add(Me.mnuPcFont10)
        Me.mnuPcFont.MenuItems.Add(Me.mnuPcFont8)
        Me.mnuPcFont.Text = "&Font"
        '
        'mnuPcFont12
        '
        Me.mnuPcFont12.Text = "12"
        '
        'mnuPcFont10
        '
        Me.mnuPcFont10.Text = "10"
        '
        'mnuPcFont8
        '
        Me.mnuPcFont8.Checked = True
        Me.mnuPcFont8.Text = "8"
        '
        'frmParentChild
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mnuParentChild
        Me.MinimizeBox = False
        Me.Name = "frmParentChild"
        Me.Text = "Bar|Scan"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents mnuParentChild As System.Windows.Forms.MainMenu
    Friend WithEvents mnuPcSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcCancel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcTools As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcToolsView As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcToolsViewAll As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcToolsViewParent As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcToolsViewChild As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcFont As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcFont12 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcFont10 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcFont8 As System.Windows.Forms.MenuItem
    Friend WithEvents InpPanelPc As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents mnuPcToolsViewList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcToolsAdd As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcToolsAddSvc As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPcToolsAddLine As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsSet As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsSetScan As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsSetScanFind As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsSetScanData As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsSetScanCompletion As System.Windows.Forms.MenuItem
    Friend WithEvents lstParent As TeltaLio.bsEditGridClass
    Friend WithEvents dgParentSingleton As TeltaLio.bsInputGridClass
    Friend WithEvents dgChild As TeltaLio.bsEditGridClass
    Public WithEvents grdLookupWm As TeltaLio.bsLookupGridClass
    Public WithEvents grdLookupWd As TeltaLio.bsLookupGridClass
    Friend WithEvents spLstParent As System.Windows.Forms.Splitter
    Friend WithEvents spParent As System.Windows.Forms.Splitter
    Friend WithEvents txtInstructions As System.Windows.Forms.TextBox
    Friend WithEvents spInstructions As System.Windows.Forms.Splitter
    Friend WithEvents pnlWoAs As System.Windows.Forms.Panel
    Friend WithEvents btnWoAsRgt As System.Windows.Forms.Button
    Friend WithEvents btnWoAsLft As System.Windows.Forms.Button
    Friend WithEvents splWoAs As System.Windows.Forms.Splitter
    Friend WithEvents lbWoAs As bslabel
End Class
End Namespace
