Partial Public Class ctrlDTMVersionInfo
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents frameDtm As System.Windows.Forms.GroupBox
    Friend WithEvents txtDtmVersion As System.Windows.Forms.TextBox
    Friend WithEvents txtDtmVendor As System.Windows.Forms.TextBox
    Friend WithEvents txtDtm As System.Windows.Forms.TextBox
    Public WithEvents lblDtmVersion As System.Windows.Forms.Label
    Public WithEvents lblDtm As System.Windows.Forms.Label
    Public WithEvents lblDTMVendor As System.Windows.Forms.Label
    Friend WithEvents txtFdtVersion As System.Windows.Forms.TextBox
    Public WithEvents lblFDTVersion As System.Windows.Forms.Label
    Public WithEvents frameDevice As System.Windows.Forms.GroupBox
    Public WithEvents txtVariants As System.Windows.Forms.TextBox
    Public WithEvents lblVariants As System.Windows.Forms.Label
    Friend WithEvents txtVersion As System.Windows.Forms.TextBox
    Public WithEvents txtInfo As System.Windows.Forms.TextBox
    Public WithEvents lblVendor As System.Windows.Forms.Label
    Public WithEvents lblDevice As System.Windows.Forms.Label
    Public WithEvents lblInfo As System.Windows.Forms.Label
    Public WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents txtVendor As System.Windows.Forms.TextBox
    Friend WithEvents txtDevice As System.Windows.Forms.TextBox
    Friend WithEvents pnlPicDevice As System.Windows.Forms.Panel
    Friend WithEvents picDevice As System.Windows.Forms.PictureBox
    Friend WithEvents txtComponent As System.Windows.Forms.TextBox
    Public WithEvents lblComponent As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents panelTop As System.Windows.Forms.Panel
    Friend WithEvents panelBottom As System.Windows.Forms.Panel
    Public WithEvents lblFile As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.frameDtm = New System.Windows.Forms.GroupBox
        Me.txtFile = New System.Windows.Forms.TextBox
        Me.lblFile = New System.Windows.Forms.Label
        Me.txtComponent = New System.Windows.Forms.TextBox
        Me.lblComponent = New System.Windows.Forms.Label
        Me.txtFdtVersion = New System.Windows.Forms.TextBox
        Me.lblFDTVersion = New System.Windows.Forms.Label
        Me.txtDtmVersion = New System.Windows.Forms.TextBox
        Me.txtDtmVendor = New System.Windows.Forms.TextBox
        Me.txtDtm = New System.Windows.Forms.TextBox
        Me.lblDtmVersion = New System.Windows.Forms.Label
        Me.lblDtm = New System.Windows.Forms.Label
        Me.lblDTMVendor = New System.Windows.Forms.Label
        Me.frameDevice = New System.Windows.Forms.GroupBox
        Me.pnlPicDevice = New System.Windows.Forms.Panel
        Me.picDevice = New System.Windows.Forms.PictureBox
        Me.txtVariants = New System.Windows.Forms.TextBox
        Me.lblVariants = New System.Windows.Forms.Label
        Me.txtVersion = New System.Windows.Forms.TextBox
        Me.txtInfo = New System.Windows.Forms.TextBox
        Me.lblVendor = New System.Windows.Forms.Label
        Me.lblDevice = New System.Windows.Forms.Label
        Me.lblInfo = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.txtVendor = New System.Windows.Forms.TextBox
        Me.txtDevice = New System.Windows.Forms.TextBox
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.panelTop = New System.Windows.Forms.Panel
        Me.panelBottom = New System.Windows.Forms.Panel
        Me.frameDtm.SuspendLayout()
        Me.frameDevice.SuspendLayout()
        Me.pnlPicDevice.SuspendLayout()
        CType(Me.picDevice, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panelTop.SuspendLayout()
        Me.panelBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'frameDtm
        '
        Me.frameDtm.BackColor = System.Drawing.SystemColors.Control
        Me.frameDtm.Controls.Add(Me.txtFile)
        Me.frameDtm.Controls.Add(Me.lblFile)
        Me.frameDtm.Controls.Add(Me.txtComponent)
        Me.frameDtm.Controls.Add(Me.lblComponent)
        Me.frameDtm.Controls.Add(Me.txtFdtVersion)
        Me.frameDtm.Controls.Add(Me.lblFDTVersion)
        Me.frameDtm.Controls.Add(Me.txtDtmVersion)
        Me.frameDtm.Controls.Add(Me.txtDtmVendor)
        Me.frameDtm.Controls.Add(Me.txtDtm)
        Me.frameDtm.Controls.Add(Me.lblDtmVersion)
        Me.frameDtm.Controls.Add(Me.lblDtm)
        Me.frameDtm.Controls.Add(Me.lblDTMVendor)
        Me.frameDtm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.frameDtm.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.frameDtm.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameDtm.Location = New System.Drawing.Point(0, 0)
        Me.frameDtm.Name = "frameDtm"
        Me.frameDtm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameDtm.Size = New System.Drawing.Size(497, 158)
        Me.frameDtm.TabIndex = 21
        Me.frameDtm.TabStop = False
        Me.frameDtm.Text = " DTM  "
        '
        'txtFile
        '
        Me.txtFile.BackColor = System.Drawing.SystemColors.Control
        Me.txtFile.Location = New System.Drawing.Point(96, 126)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.ReadOnly = True
        Me.txtFile.Size = New System.Drawing.Size(248, 20)
        Me.txtFile.TabIndex = 28
        Me.txtFile.TabStop = False
        Me.txtFile.Tag = "NOLANG"
        '
        'lblFile
        '
        Me.lblFile.BackColor = System.Drawing.SystemColors.Control
        Me.lblFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFile.Location = New System.Drawing.Point(8, 129)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFile.Size = New System.Drawing.Size(84, 17)
        Me.lblFile.TabIndex = 27
        Me.lblFile.Text = "Datei"
        '
        'txtComponent
        '
        Me.txtComponent.BackColor = System.Drawing.SystemColors.Control
        Me.txtComponent.Location = New System.Drawing.Point(96, 104)
        Me.txtComponent.Name = "txtComponent"
        Me.txtComponent.ReadOnly = True
        Me.txtComponent.Size = New System.Drawing.Size(248, 20)
        Me.txtComponent.TabIndex = 26
        Me.txtComponent.TabStop = False
        Me.txtComponent.Tag = "NOLANG"
        '
        'lblComponent
        '
        Me.lblComponent.BackColor = System.Drawing.SystemColors.Control
        Me.lblComponent.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblComponent.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblComponent.Location = New System.Drawing.Point(8, 107)
        Me.lblComponent.Name = "lblComponent"
        Me.lblComponent.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblComponent.Size = New System.Drawing.Size(84, 17)
        Me.lblComponent.TabIndex = 25
        Me.lblComponent.Text = "Komponente"
        '
        'txtFdtVersion
        '
        Me.txtFdtVersion.BackColor = System.Drawing.SystemColors.Control
        Me.txtFdtVersion.Location = New System.Drawing.Point(96, 82)
        Me.txtFdtVersion.Name = "txtFdtVersion"
        Me.txtFdtVersion.ReadOnly = True
        Me.txtFdtVersion.Size = New System.Drawing.Size(248, 20)
        Me.txtFdtVersion.TabIndex = 24
        Me.txtFdtVersion.TabStop = False
        Me.txtFdtVersion.Tag = "NOLANG"
        '
        'lblFDTVersion
        '
        Me.lblFDTVersion.BackColor = System.Drawing.SystemColors.Control
        Me.lblFDTVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFDTVersion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFDTVersion.Location = New System.Drawing.Point(8, 85)
        Me.lblFDTVersion.Name = "lblFDTVersion"
        Me.lblFDTVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFDTVersion.Size = New System.Drawing.Size(84, 17)
        Me.lblFDTVersion.TabIndex = 23
        Me.lblFDTVersion.Text = "FDT Version"
        '
        'txtDtmVersion
        '
        Me.txtDtmVersion.BackColor = System.Drawing.SystemColors.Control
        Me.txtDtmVersion.Location = New System.Drawing.Point(96, 60)
        Me.txtDtmVersion.Name = "txtDtmVersion"
        Me.txtDtmVersion.ReadOnly = True
        Me.txtDtmVersion.Size = New System.Drawing.Size(248, 20)
        Me.txtDtmVersion.TabIndex = 22
        Me.txtDtmVersion.TabStop = False
        Me.txtDtmVersion.Tag = "NOLANG"
        '
        'txtDtmVendor
        '
        Me.txtDtmVendor.BackColor = System.Drawing.SystemColors.Control
        Me.txtDtmVendor.Location = New System.Drawing.Point(96, 38)
        Me.txtDtmVendor.Name = "txtDtmVendor"
        Me.txtDtmVendor.ReadOnly = True
        Me.txtDtmVendor.Size = New System.Drawing.Size(248, 20)
        Me.txtDtmVendor.TabIndex = 21
        Me.txtDtmVendor.TabStop = False
        Me.txtDtmVendor.Tag = "NOLANG"
        '
        'txtDtm
        '
        Me.txtDtm.BackColor = System.Drawing.SystemColors.Control
        Me.txtDtm.Location = New System.Drawing.Point(96, 16)
        Me.txtDtm.Name = "txtDtm"
        Me.txtDtm.ReadOnly = True
        Me.txtDtm.Size = New System.Drawing.Size(248, 20)
        Me.txtDtm.TabIndex = 20
        Me.txtDtm.TabStop = False
        Me.txtDtm.Tag = "NOLANG"
        '
        'lblDtmVersion
        '
        Me.lblDtmVersion.BackColor = System.Drawing.SystemColors.Control
        Me.lblDtmVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDtmVersion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDtmVersion.Location = New System.Drawing.Point(8, 63)
        Me.lblDtmVersion.Name = "lblDtmVersion"
        Me.lblDtmVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDtmVersion.Size = New System.Drawing.Size(84, 17)
        Me.lblDtmVersion.TabIndex = 16
        Me.lblDtmVersion.Text = "Version"
        '
        'lblDtm
        '
        Me.lblDtm.BackColor = System.Drawing.SystemColors.Control
        Me.lblDtm.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDtm.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDtm.Location = New System.Drawing.Point(8, 19)
        Me.lblDtm.Name = "lblDtm"
        Me.lblDtm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDtm.Size = New System.Drawing.Size(86, 17)
        Me.lblDtm.TabIndex = 14
        Me.lblDtm.Text = "DTM"
        '
        'lblDTMVendor
        '
        Me.lblDTMVendor.BackColor = System.Drawing.SystemColors.Control
        Me.lblDTMVendor.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDTMVendor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDTMVendor.Location = New System.Drawing.Point(8, 41)
        Me.lblDTMVendor.Name = "lblDTMVendor"
        Me.lblDTMVendor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDTMVendor.Size = New System.Drawing.Size(86, 17)
        Me.lblDTMVendor.TabIndex = 12
        Me.lblDTMVendor.Text = "Hersteller"
        '
        'frameDevice
        '
        Me.frameDevice.BackColor = System.Drawing.SystemColors.Control
        Me.frameDevice.Controls.Add(Me.pnlPicDevice)
        Me.frameDevice.Controls.Add(Me.txtVariants)
        Me.frameDevice.Controls.Add(Me.lblVariants)
        Me.frameDevice.Controls.Add(Me.txtVersion)
        Me.frameDevice.Controls.Add(Me.txtInfo)
        Me.frameDevice.Controls.Add(Me.lblVendor)
        Me.frameDevice.Controls.Add(Me.lblDevice)
        Me.frameDevice.Controls.Add(Me.lblInfo)
        Me.frameDevice.Controls.Add(Me.lblVersion)
        Me.frameDevice.Controls.Add(Me.txtVendor)
        Me.frameDevice.Controls.Add(Me.txtDevice)
        Me.frameDevice.Dock = System.Windows.Forms.DockStyle.Fill
        Me.frameDevice.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.frameDevice.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameDevice.Location = New System.Drawing.Point(0, 0)
        Me.frameDevice.Name = "frameDevice"
        Me.frameDevice.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameDevice.Size = New System.Drawing.Size(497, 266)
        Me.frameDevice.TabIndex = 21
        Me.frameDevice.TabStop = False
        Me.frameDevice.Text = "Gerät"
        '
        'pnlPicDevice
        '
        Me.pnlPicDevice.Controls.Add(Me.picDevice)
        Me.pnlPicDevice.Location = New System.Drawing.Point(352, 16)
        Me.pnlPicDevice.Name = "pnlPicDevice"
        Me.pnlPicDevice.Size = New System.Drawing.Size(115, 115)
        Me.pnlPicDevice.TabIndex = 25
        '
        'picDevice
        '
        Me.picDevice.Location = New System.Drawing.Point(2, 2)
        Me.picDevice.Name = "picDevice"
        Me.picDevice.Size = New System.Drawing.Size(115, 115)
        Me.picDevice.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picDevice.TabIndex = 25
        Me.picDevice.TabStop = False
        '
        'txtVariants
        '
        Me.txtVariants.AcceptsReturn = True
        Me.txtVariants.BackColor = System.Drawing.SystemColors.Control
        Me.txtVariants.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtVariants.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtVariants.HideSelection = False
        Me.txtVariants.Location = New System.Drawing.Point(96, 38)
        Me.txtVariants.MaxLength = 0
        Me.txtVariants.Multiline = True
        Me.txtVariants.Name = "txtVariants"
        Me.txtVariants.ReadOnly = True
        Me.txtVariants.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtVariants.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtVariants.Size = New System.Drawing.Size(248, 50)
        Me.txtVariants.TabIndex = 23
        Me.txtVariants.TabStop = False
        Me.txtVariants.Tag = "NOLANG"
        '
        'lblVariants
        '
        Me.lblVariants.BackColor = System.Drawing.SystemColors.Control
        Me.lblVariants.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblVariants.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblVariants.Location = New System.Drawing.Point(8, 40)
        Me.lblVariants.Name = "lblVariants"
        Me.lblVariants.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblVariants.Size = New System.Drawing.Size(88, 17)
        Me.lblVariants.TabIndex = 22
        Me.lblVariants.Text = "Varianten"
        '
        'txtVersion
        '
        Me.txtVersion.BackColor = System.Drawing.SystemColors.Control
        Me.txtVersion.Location = New System.Drawing.Point(96, 116)
        Me.txtVersion.Name = "txtVersion"
        Me.txtVersion.ReadOnly = True
        Me.txtVersion.Size = New System.Drawing.Size(248, 20)
        Me.txtVersion.TabIndex = 21
        Me.txtVersion.TabStop = False
        Me.txtVersion.Tag = "NOLANG"
        '
        'txtInfo
        '
        Me.txtInfo.AcceptsReturn = True
        Me.txtInfo.BackColor = System.Drawing.SystemColors.Control
        Me.txtInfo.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtInfo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtInfo.HideSelection = False
        Me.txtInfo.Location = New System.Drawing.Point(96, 140)
        Me.txtInfo.MaxLength = 0
        Me.txtInfo.Multiline = True
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ReadOnly = True
        Me.txtInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtInfo.Size = New System.Drawing.Size(248, 64)
        Me.txtInfo.TabIndex = 18
        Me.txtInfo.TabStop = False
        Me.txtInfo.Tag = "NOLANG"
        '
        'lblVendor
        '
        Me.lblVendor.BackColor = System.Drawing.SystemColors.Control
        Me.lblVendor.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblVendor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblVendor.Location = New System.Drawing.Point(8, 94)
        Me.lblVendor.Name = "lblVendor"
        Me.lblVendor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblVendor.Size = New System.Drawing.Size(88, 17)
        Me.lblVendor.TabIndex = 10
        Me.lblVendor.Text = "Hersteller"
        '
        'lblDevice
        '
        Me.lblDevice.BackColor = System.Drawing.SystemColors.Control
        Me.lblDevice.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDevice.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDevice.Location = New System.Drawing.Point(8, 20)
        Me.lblDevice.Name = "lblDevice"
        Me.lblDevice.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDevice.Size = New System.Drawing.Size(88, 17)
        Me.lblDevice.TabIndex = 8
        Me.lblDevice.Text = "Gerät"
        '
        'lblInfo
        '
        Me.lblInfo.BackColor = System.Drawing.SystemColors.Control
        Me.lblInfo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblInfo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInfo.Location = New System.Drawing.Point(8, 142)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblInfo.Size = New System.Drawing.Size(88, 17)
        Me.lblInfo.TabIndex = 6
        Me.lblInfo.Text = "Info"
        '
        'lblVersion
        '
        Me.lblVersion.BackColor = System.Drawing.SystemColors.Control
        Me.lblVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblVersion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblVersion.Location = New System.Drawing.Point(8, 112)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblVersion.Size = New System.Drawing.Size(88, 28)
        Me.lblVersion.TabIndex = 5
        Me.lblVersion.Text = "Erweiterte Version"
        '
        'txtVendor
        '
        Me.txtVendor.BackColor = System.Drawing.SystemColors.Control
        Me.txtVendor.Location = New System.Drawing.Point(96, 92)
        Me.txtVendor.Name = "txtVendor"
        Me.txtVendor.ReadOnly = True
        Me.txtVendor.Size = New System.Drawing.Size(248, 20)
        Me.txtVendor.TabIndex = 20
        Me.txtVendor.TabStop = False
        Me.txtVendor.Tag = "NOLANG"
        '
        'txtDevice
        '
        Me.txtDevice.BackColor = System.Drawing.SystemColors.Control
        Me.txtDevice.Location = New System.Drawing.Point(96, 16)
        Me.txtDevice.Name = "txtDevice"
        Me.txtDevice.ReadOnly = True
        Me.txtDevice.Size = New System.Drawing.Size(248, 20)
        Me.txtDevice.TabIndex = 19
        Me.txtDevice.TabStop = False
        Me.txtDevice.Tag = "NOLANG"
        '
        'panelTop
        '
        Me.panelTop.Controls.Add(Me.frameDevice)
        Me.panelTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelTop.Location = New System.Drawing.Point(0, 0)
        Me.panelTop.Name = "panelTop"
        Me.panelTop.Size = New System.Drawing.Size(497, 266)
        Me.panelTop.TabIndex = 22
        '
        'panelBottom
        '
        Me.panelBottom.Controls.Add(Me.frameDtm)
        Me.panelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panelBottom.Location = New System.Drawing.Point(0, 266)
        Me.panelBottom.Name = "panelBottom"
        Me.panelBottom.Size = New System.Drawing.Size(497, 158)
        Me.panelBottom.TabIndex = 23
        '
        'ctrlDTMVersionInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.panelTop)
        Me.Controls.Add(Me.panelBottom)
        Me.Name = "ctrlDTMVersionInfo"
        Me.Size = New System.Drawing.Size(497, 424)
        Me.frameDtm.ResumeLayout(False)
        Me.frameDtm.PerformLayout()
        Me.frameDevice.ResumeLayout(False)
        Me.frameDevice.PerformLayout()
        Me.pnlPicDevice.ResumeLayout(False)
        CType(Me.picDevice, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panelTop.ResumeLayout(False)
        Me.panelBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
