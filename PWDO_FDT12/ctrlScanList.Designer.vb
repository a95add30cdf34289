Partial Class ctrlScanList
    Inherits PWUtil4.ctrlPWBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_ChannelCol = Nothing
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents lblModuleDesc As System.Windows.Forms.Label
    Public WithEvents lblHelp As System.Windows.Forms.Label
    Public WithEvents picHelp As System.Windows.Forms.Panel
    Public WithEvents cmbChannel As System.Windows.Forms.ComboBox
    Public WithEvents lblChannel As System.Windows.Forms.Label
    Public WithEvents picNoHtml As System.Windows.Forms.PictureBox
    Public WithEvents lblModule As System.Windows.Forms.Label
    Friend WithEvents tabData As System.Windows.Forms.TabControl
    Public WithEvents btRefresh As System.Windows.Forms.Button
    Friend WithEvents tabDataPage1 As System.Windows.Forms.TabPage
    Friend WithEvents tabDataPage2 As System.Windows.Forms.TabPage
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btCancel As System.Windows.Forms.Button
    Public WithEvents lblScan As System.Windows.Forms.Label
    Friend WithEvents panelLeft As System.Windows.Forms.Panel
    Public WithEvents treeScan As System.Windows.Forms.TreeView
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents pnlRight As System.Windows.Forms.Panel
    Public WithEvents lsvScan As PWUtil4.ctrlListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.picHelp = New System.Windows.Forms.Panel
        Me.btCancel = New System.Windows.Forms.Button
        Me.lblScan = New System.Windows.Forms.Label
        Me.lblHelp = New System.Windows.Forms.Label
        Me.cmbChannel = New System.Windows.Forms.ComboBox
        Me.lblChannel = New System.Windows.Forms.Label
        Me.btRefresh = New System.Windows.Forms.Button
        Me.picNoHtml = New System.Windows.Forms.PictureBox
        Me.tabData = New System.Windows.Forms.TabControl
        Me.tabDataPage1 = New System.Windows.Forms.TabPage
        Me.pnlRight = New System.Windows.Forms.Panel
        Me.lsvScan = New PWUtil4.ctrlListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.panelLeft = New System.Windows.Forms.Panel
        Me.treeScan = New System.Windows.Forms.TreeView
        Me.tabDataPage2 = New System.Windows.Forms.TabPage
        Me.Label1 = New System.Windows.Forms.Label
        Me.picHelp.SuspendLayout()
        CType(Me.picNoHtml, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabData.SuspendLayout()
        Me.tabDataPage1.SuspendLayout()
        Me.pnlRight.SuspendLayout()
        Me.panelLeft.SuspendLayout()
        Me.SuspendLayout()
        '
        'picHelp
        '
        Me.picHelp.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.picHelp.BackColor = System.Drawing.SystemColors.Info
        Me.picHelp.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picHelp.Controls.Add(Me.btCancel)
        Me.picHelp.Controls.Add(Me.lblScan)
        Me.picHelp.Controls.Add(Me.lblHelp)
        Me.picHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.picHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picHelp.Location = New System.Drawing.Point(156, 140)
        Me.picHelp.Name = "picHelp"
        Me.picHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picHelp.Size = New System.Drawing.Size(292, 92)
        Me.picHelp.TabIndex = 12
        Me.picHelp.Visible = False
        '
        'btCancel
        '
        Me.btCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btCancel.Location = New System.Drawing.Point(200, 58)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(80, 22)
        Me.btCancel.TabIndex = 14
        Me.btCancel.TabStop = False
        Me.btCancel.Text = "&Abbruch"
        Me.btCancel.Visible = False
        '
        'lblScan
        '
        Me.lblScan.BackColor = System.Drawing.Color.Transparent
        Me.lblScan.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblScan.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblScan.Location = New System.Drawing.Point(18, 18)
        Me.lblScan.Name = "lblScan"
        Me.lblScan.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblScan.Size = New System.Drawing.Size(249, 28)
        Me.lblScan.TabIndex = 15
        Me.lblScan.Text = "Scan aktiv. Bitte haben Sie einen Moment Geduld."
        Me.lblScan.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblScan.UseMnemonic = False
        Me.lblScan.Visible = False
        '
        'lblHelp
        '
        Me.lblHelp.BackColor = System.Drawing.Color.Transparent
        Me.lblHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblHelp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblHelp.Location = New System.Drawing.Point(20, 20)
        Me.lblHelp.Name = "lblHelp"
        Me.lblHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHelp.Size = New System.Drawing.Size(249, 28)
        Me.lblHelp.TabIndex = 13
        Me.lblHelp.Text = "Um den Scanvorgang zu starten, drücken Sie <Aktualisieren>."
        Me.lblHelp.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbChannel
        '
        Me.cmbChannel.BackColor = System.Drawing.SystemColors.Window
        Me.cmbChannel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbChannel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbChannel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbChannel.Location = New System.Drawing.Point(80, 4)
        Me.cmbChannel.Name = "cmbChannel"
        Me.cmbChannel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbChannel.Size = New System.Drawing.Size(161, 21)
        Me.cmbChannel.TabIndex = 0
        Me.cmbChannel.Tag = "NOLANG"
        '
        'lblChannel
        '
        Me.lblChannel.BackColor = System.Drawing.SystemColors.Control
        Me.lblChannel.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblChannel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblChannel.Location = New System.Drawing.Point(4, 8)
        Me.lblChannel.Name = "lblChannel"
        Me.lblChannel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblChannel.Size = New System.Drawing.Size(129, 17)
        Me.lblChannel.TabIndex = 4
        Me.lblChannel.Text = "Kanal"
        '
        'btRefresh
        '
        Me.btRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btRefresh.BackColor = System.Drawing.SystemColors.Control
        Me.btRefresh.Cursor = System.Windows.Forms.Cursors.Default
        Me.btRefresh.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btRefresh.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btRefresh.Location = New System.Drawing.Point(528, 324)
        Me.btRefresh.Name = "btRefresh"
        Me.btRefresh.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btRefresh.Size = New System.Drawing.Size(80, 22)
        Me.btRefresh.TabIndex = 4
        Me.btRefresh.Text = "&Aktualisieren"
        Me.btRefresh.UseVisualStyleBackColor = False
        '
        'picNoHtml
        '
        Me.picNoHtml.BackColor = System.Drawing.SystemColors.Window
        Me.picNoHtml.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picNoHtml.Cursor = System.Windows.Forms.Cursors.Default
        Me.picNoHtml.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picNoHtml.Location = New System.Drawing.Point(0, 0)
        Me.picNoHtml.Name = "picNoHtml"
        Me.picNoHtml.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picNoHtml.Size = New System.Drawing.Size(133, 129)
        Me.picNoHtml.TabIndex = 14
        Me.picNoHtml.TabStop = False
        '
        'tabData
        '
        Me.tabData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabData.Controls.Add(Me.tabDataPage1)
        Me.tabData.Controls.Add(Me.tabDataPage2)
        Me.tabData.Location = New System.Drawing.Point(4, 32)
        Me.tabData.Name = "tabData"
        Me.tabData.SelectedIndex = 0
        Me.tabData.Size = New System.Drawing.Size(608, 284)
        Me.tabData.TabIndex = 1
        '
        'tabDataPage1
        '
        Me.tabDataPage1.Controls.Add(Me.pnlRight)
        Me.tabDataPage1.Controls.Add(Me.Splitter1)
        Me.tabDataPage1.Controls.Add(Me.panelLeft)
        Me.tabDataPage1.Location = New System.Drawing.Point(4, 22)
        Me.tabDataPage1.Name = "tabDataPage1"
        Me.tabDataPage1.Size = New System.Drawing.Size(600, 258)
        Me.tabDataPage1.TabIndex = 0
        Me.tabDataPage1.Text = "Quelldaten"
        '
        'pnlRight
        '
        Me.pnlRight.Controls.Add(Me.lsvScan)
        Me.pnlRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRight.Location = New System.Drawing.Point(152, 0)
        Me.pnlRight.Name = "pnlRight"
        Me.pnlRight.Size = New System.Drawing.Size(448, 258)
        Me.pnlRight.TabIndex = 13
        '
        'lsvScan
        '
        Me.lsvScan.BackColor = System.Drawing.SystemColors.Control
        Me.lsvScan.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lsvScan.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvScan.Location = New System.Drawing.Point(0, 0)
        Me.lsvScan.Name = "lsvScan"
        Me.lsvScan.Size = New System.Drawing.Size(448, 258)
        Me.lsvScan.TabIndex = 3
        Me.lsvScan.UseCompatibleStateImageBehavior = False
        Me.lsvScan.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Beschreibung"
        Me.ColumnHeader1.Width = 171
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Wert"
        Me.ColumnHeader2.Width = 273
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(148, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(4, 258)
        Me.Splitter1.TabIndex = 12
        Me.Splitter1.TabStop = False
        '
        'panelLeft
        '
        Me.panelLeft.Controls.Add(Me.treeScan)
        Me.panelLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.panelLeft.Location = New System.Drawing.Point(0, 0)
        Me.panelLeft.Name = "panelLeft"
        Me.panelLeft.Size = New System.Drawing.Size(148, 258)
        Me.panelLeft.TabIndex = 11
        '
        'treeScan
        '
        Me.treeScan.Dock = System.Windows.Forms.DockStyle.Fill
        Me.treeScan.FullRowSelect = True
        Me.treeScan.HideSelection = False
        Me.treeScan.Location = New System.Drawing.Point(0, 0)
        Me.treeScan.Name = "treeScan"
        Me.treeScan.Size = New System.Drawing.Size(148, 258)
        Me.treeScan.TabIndex = 2
        '
        'tabDataPage2
        '
        Me.tabDataPage2.Location = New System.Drawing.Point(4, 22)
        Me.tabDataPage2.Name = "tabDataPage2"
        Me.tabDataPage2.Size = New System.Drawing.Size(600, 258)
        Me.tabDataPage2.TabIndex = 1
        Me.tabDataPage2.Text = "Geräteliste"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(0, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(249, 41)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Um den Scanvorgang zu starten, drücken Sie <Aktualisieren>."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ctrlScanList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.picHelp)
        Me.Controls.Add(Me.tabData)
        Me.Controls.Add(Me.cmbChannel)
        Me.Controls.Add(Me.lblChannel)
        Me.Controls.Add(Me.btRefresh)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Name = "ctrlScanList"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(616, 352)
        Me.picHelp.ResumeLayout(False)
        CType(Me.picNoHtml, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabData.ResumeLayout(False)
        Me.tabDataPage1.ResumeLayout(False)
        Me.pnlRight.ResumeLayout(False)
        Me.panelLeft.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
