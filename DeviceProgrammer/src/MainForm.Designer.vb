<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.components = New System.ComponentModel.Container()
        Me.pnlMain = New System.Windows.Forms.FlowLayoutPanel()
        Me.pnlTop = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblProduct = New System.Windows.Forms.Label()
        Me.cboProduct = New System.Windows.Forms.ComboBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.pnlButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.btnRead = New System.Windows.Forms.Button()
        Me.btnWrite = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnInstructions = New System.Windows.Forms.Button()
        Me.pnlSet = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblParamSet = New System.Windows.Forms.Label()
        Me.cboParamSet = New System.Windows.Forms.ComboBox()
        Me.pnlPrimary = New System.Windows.Forms.Panel()
        Me.grpSecondary = New System.Windows.Forms.GroupBox()
        Me.pnlSecondary = New System.Windows.Forms.Panel()
        Me.statusStrip = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.prgStatus = New System.Windows.Forms.ToolStripProgressBar()
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.programmer = New Global.DeviceProgrammer.Core.DeviceIO.DeviceProgrammer()
        Me.components.Add(Me.programmer)
        Me.pnlMain.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.pnlSet.SuspendLayout()
        Me.grpSecondary.SuspendLayout()
        Me.statusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.AutoScroll = True
        Me.pnlMain.Controls.Add(Me.pnlTop)
        Me.pnlMain.Controls.Add(Me.pnlButtons)
        Me.pnlMain.Controls.Add(Me.pnlSet)
        Me.pnlMain.Controls.Add(Me.pnlPrimary)
        Me.pnlMain.Controls.Add(Me.grpSecondary)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.WrapContents = False
        '
        'pnlTop
        '
        Me.pnlTop.AutoSize = True
        Me.pnlTop.Controls.Add(Me.lblProduct)
        Me.pnlTop.Controls.Add(Me.cboProduct)
        Me.pnlTop.Controls.Add(Me.lblPort)
        Me.pnlTop.Controls.Add(Me.txtPort)
        Me.pnlTop.Name = "pnlTop"
        '
        'lblProduct
        '
        Me.lblProduct.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblProduct.AutoSize = True
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Text = "Product:"
        '
        'cboProduct
        '
        Me.cboProduct.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProduct.Name = "cboProduct"
        Me.cboProduct.Size = New System.Drawing.Size(220, 21)
        '
        'lblPort
        '
        Me.lblPort.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblPort.AutoSize = True
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Text = "Serial port:"
        '
        'txtPort
        '
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(160, 20)
        Me.txtPort.Text = "COM1"
        '
        'pnlButtons
        '
        Me.pnlButtons.AutoSize = True
        Me.pnlButtons.Controls.Add(Me.btnFind)
        Me.pnlButtons.Controls.Add(Me.btnRead)
        Me.pnlButtons.Controls.Add(Me.btnWrite)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Controls.Add(Me.btnOpen)
        Me.pnlButtons.Controls.Add(Me.btnSave)
        Me.pnlButtons.Controls.Add(Me.btnInstructions)
        Me.pnlButtons.Name = "pnlButtons"
        '
        'btnFind
        '
        Me.btnFind.AutoSize = True
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Text = "Find Device"
        '
        'btnRead
        '
        Me.btnRead.AutoSize = True
        Me.btnRead.Name = "btnRead"
        Me.btnRead.Text = "Read"
        '
        'btnWrite
        '
        Me.btnWrite.AutoSize = True
        Me.btnWrite.Name = "btnWrite"
        Me.btnWrite.Text = "Write"
        '
        'btnCancel
        '
        Me.btnCancel.AutoSize = True
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Text = "Cancel"
        '
        'btnOpen
        '
        Me.btnOpen.AutoSize = True
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Text = "Open..."
        '
        'btnSave
        '
        Me.btnSave.AutoSize = True
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Text = "Save..."
        '
        'btnInstructions
        '
        Me.btnInstructions.AutoSize = True
        Me.btnInstructions.Name = "btnInstructions"
        Me.btnInstructions.Text = "Instructions"
        '
        'pnlSet
        '
        Me.pnlSet.AutoSize = True
        Me.pnlSet.Controls.Add(Me.lblParamSet)
        Me.pnlSet.Controls.Add(Me.cboParamSet)
        Me.pnlSet.Name = "pnlSet"
        '
        'lblParamSet
        '
        Me.lblParamSet.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblParamSet.AutoSize = True
        Me.lblParamSet.Name = "lblParamSet"
        '
        'cboParamSet
        '
        Me.cboParamSet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboParamSet.Name = "cboParamSet"
        Me.cboParamSet.Size = New System.Drawing.Size(160, 21)
        '
        'pnlPrimary
        '
        Me.pnlPrimary.AutoSize = True
        Me.pnlPrimary.Name = "pnlPrimary"
        '
        'grpSecondary
        '
        Me.grpSecondary.AutoSize = True
        Me.grpSecondary.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpSecondary.Controls.Add(Me.pnlSecondary)
        Me.grpSecondary.Name = "grpSecondary"
        '
        'pnlSecondary
        '
        Me.pnlSecondary.AutoSize = True
        Me.pnlSecondary.Location = New System.Drawing.Point(3, 16)
        Me.pnlSecondary.Name = "pnlSecondary"
        '
        'statusStrip
        '
        Me.statusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.prgStatus})
        Me.statusStrip.Name = "statusStrip"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Spring = True
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'prgStatus
        '
        Me.prgStatus.Name = "prgStatus"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 640)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.statusStrip)
        Me.Name = "MainForm"
        Me.Text = "Device Programmer"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlButtons.PerformLayout()
        Me.pnlSet.ResumeLayout(False)
        Me.pnlSet.PerformLayout()
        Me.grpSecondary.ResumeLayout(False)
        Me.grpSecondary.PerformLayout()
        Me.statusStrip.ResumeLayout(False)
        Me.statusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents pnlMain As System.Windows.Forms.FlowLayoutPanel
    Private WithEvents pnlTop As System.Windows.Forms.FlowLayoutPanel
    Private WithEvents lblProduct As System.Windows.Forms.Label
    Private WithEvents cboProduct As System.Windows.Forms.ComboBox
    Private WithEvents lblPort As System.Windows.Forms.Label
    Private WithEvents txtPort As System.Windows.Forms.TextBox
    Private WithEvents pnlButtons As System.Windows.Forms.FlowLayoutPanel
    Private WithEvents btnFind As System.Windows.Forms.Button
    Private WithEvents btnRead As System.Windows.Forms.Button
    Private WithEvents btnWrite As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOpen As System.Windows.Forms.Button
    Private WithEvents btnSave As System.Windows.Forms.Button
    Private WithEvents btnInstructions As System.Windows.Forms.Button
    Private WithEvents pnlSet As System.Windows.Forms.FlowLayoutPanel
    Private WithEvents lblParamSet As System.Windows.Forms.Label
    Private WithEvents cboParamSet As System.Windows.Forms.ComboBox
    Private WithEvents pnlPrimary As System.Windows.Forms.Panel
    Private WithEvents grpSecondary As System.Windows.Forms.GroupBox
    Private WithEvents pnlSecondary As System.Windows.Forms.Panel
    Private WithEvents statusStrip As System.Windows.Forms.StatusStrip
    Private WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents prgStatus As System.Windows.Forms.ToolStripProgressBar
    Private WithEvents errorProvider As System.Windows.Forms.ErrorProvider
    Private WithEvents programmer As Global.DeviceProgrammer.Core.DeviceIO.DeviceProgrammer
End Class
