Partial Class ctrlProperties
#Region "Vom Windows Form-Designer generierter Code "
    Inherits PWUtil4.ctrlPWBase
    'Das Formular überschreibt den Löschvorgang der Basisklasse und führt Bereinigungen durch.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Friend WithEvents lblModuleDesc As System.Windows.Forms.Label
    Friend WithEvents lblModule As System.Windows.Forms.Label
    Friend WithEvents tabData As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents txtDesc As System.Windows.Forms.TextBox
    Friend WithEvents lblProjectOnly As System.Windows.Forms.Label
    Friend WithEvents imgCompany As System.Windows.Forms.PictureBox
    Friend WithEvents lblLastChanged As System.Windows.Forms.Label
    Friend WithEvents lblGenerated As System.Windows.Forms.Label
    Friend WithEvents lblComment As System.Windows.Forms.Label
    Friend WithEvents txtCreationDate As System.Windows.Forms.TextBox
    Friend WithEvents txtChangeDate As System.Windows.Forms.TextBox
    Friend WithEvents ctrlDTMVersionInfo As PWDO_FDT12.ctrlDTMVersionInfo
    Friend WithEvents panelButtons As PWUtil4.ButtonLibrary.ButtonBar
    Friend WithEvents btClose As PWUtil4.ButtonLibrary.CommandButton
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblModuleDesc = New System.Windows.Forms.Label
        Me.lblModule = New System.Windows.Forms.Label
        Me.tabData = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.ctrlDTMVersionInfo = New PWDO_FDT12.ctrlDTMVersionInfo
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.txtDesc = New System.Windows.Forms.TextBox
        Me.lblComment = New System.Windows.Forms.Label
        Me.txtChangeDate = New System.Windows.Forms.TextBox
        Me.txtCreationDate = New System.Windows.Forms.TextBox
        Me.lblProjectOnly = New System.Windows.Forms.Label
        Me.imgCompany = New System.Windows.Forms.PictureBox
        Me.lblLastChanged = New System.Windows.Forms.Label
        Me.lblGenerated = New System.Windows.Forms.Label
        Me.panelButtons = New PWUtil4.ButtonLibrary.ButtonBar
        Me.btClose = New PWUtil4.ButtonLibrary.CommandButton
        Me.tabData.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.imgCompany, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panelButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblModuleDesc
        '
        Me.lblModuleDesc.BackColor = System.Drawing.SystemColors.Control
        Me.lblModuleDesc.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblModuleDesc.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblModuleDesc.Location = New System.Drawing.Point(12, 21)
        Me.lblModuleDesc.Name = "lblModuleDesc"
        Me.lblModuleDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblModuleDesc.Size = New System.Drawing.Size(85, 17)
        Me.lblModuleDesc.TabIndex = 49
        '
        'lblModule
        '
        Me.lblModule.BackColor = System.Drawing.SystemColors.Control
        Me.lblModule.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblModule.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblModule.Location = New System.Drawing.Point(12, 5)
        Me.lblModule.Name = "lblModule"
        Me.lblModule.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblModule.Size = New System.Drawing.Size(49, 17)
        Me.lblModule.TabIndex = 48
        '
        'tabData
        '
        Me.tabData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabData.Controls.Add(Me.TabPage1)
        Me.tabData.Controls.Add(Me.TabPage2)
        Me.tabData.Location = New System.Drawing.Point(4, 4)
        Me.tabData.Name = "tabData"
        Me.tabData.SelectedIndex = 0
        Me.tabData.Size = New System.Drawing.Size(566, 376)
        Me.tabData.TabIndex = 8
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.ctrlDTMVersionInfo)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(558, 350)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "DTM Info"
        '
        'ctrlDTMVersionInfo
        '
        Me.ctrlDTMVersionInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctrlDTMVersionInfo.Location = New System.Drawing.Point(0, 0)
        Me.ctrlDTMVersionInfo.Name = "ctrlDTMVersionInfo"
        Me.ctrlDTMVersionInfo.Size = New System.Drawing.Size(558, 350)
        Me.ctrlDTMVersionInfo.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.txtDesc)
        Me.TabPage2.Controls.Add(Me.lblComment)
        Me.TabPage2.Controls.Add(Me.txtChangeDate)
        Me.TabPage2.Controls.Add(Me.txtCreationDate)
        Me.TabPage2.Controls.Add(Me.lblProjectOnly)
        Me.TabPage2.Controls.Add(Me.imgCompany)
        Me.TabPage2.Controls.Add(Me.lblLastChanged)
        Me.TabPage2.Controls.Add(Me.lblGenerated)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(558, 350)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Historie"
        Me.TabPage2.Visible = False
        '
        'txtDesc
        '
        Me.txtDesc.AcceptsReturn = True
        Me.txtDesc.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDesc.BackColor = System.Drawing.SystemColors.Window
        Me.txtDesc.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDesc.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDesc.Location = New System.Drawing.Point(119, 84)
        Me.txtDesc.MaxLength = 0
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDesc.Size = New System.Drawing.Size(437, 262)
        Me.txtDesc.TabIndex = 34
        Me.txtDesc.Tag = "NOLANG"
        '
        'lblComment
        '
        Me.lblComment.BackColor = System.Drawing.SystemColors.Control
        Me.lblComment.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblComment.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblComment.Location = New System.Drawing.Point(8, 88)
        Me.lblComment.Name = "lblComment"
        Me.lblComment.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblComment.Size = New System.Drawing.Size(94, 17)
        Me.lblComment.TabIndex = 18
        Me.lblComment.Text = "Kommentar"
        '
        'txtChangeDate
        '
        Me.txtChangeDate.BackColor = System.Drawing.SystemColors.Control
        Me.txtChangeDate.Location = New System.Drawing.Point(119, 27)
        Me.txtChangeDate.Name = "txtChangeDate"
        Me.txtChangeDate.ReadOnly = True
        Me.txtChangeDate.Size = New System.Drawing.Size(132, 20)
        Me.txtChangeDate.TabIndex = 38
        Me.txtChangeDate.TabStop = False
        '
        'txtCreationDate
        '
        Me.txtCreationDate.BackColor = System.Drawing.SystemColors.Control
        Me.txtCreationDate.Location = New System.Drawing.Point(119, 3)
        Me.txtCreationDate.Name = "txtCreationDate"
        Me.txtCreationDate.ReadOnly = True
        Me.txtCreationDate.Size = New System.Drawing.Size(132, 20)
        Me.txtCreationDate.TabIndex = 37
        Me.txtCreationDate.TabStop = False
        '
        'lblProjectOnly
        '
        Me.lblProjectOnly.BackColor = System.Drawing.SystemColors.Control
        Me.lblProjectOnly.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProjectOnly.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProjectOnly.Location = New System.Drawing.Point(6, 58)
        Me.lblProjectOnly.Name = "lblProjectOnly"
        Me.lblProjectOnly.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProjectOnly.Size = New System.Drawing.Size(400, 18)
        Me.lblProjectOnly.TabIndex = 36
        Me.lblProjectOnly.Text = "Eingaben, die Sie auf dieser Seite machen, werden nicht im Gerät gespeichert."
        Me.lblProjectOnly.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'imgCompany
        '
        Me.imgCompany.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.imgCompany.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgCompany.Location = New System.Drawing.Point(520, 8)
        Me.imgCompany.Name = "imgCompany"
        Me.imgCompany.Size = New System.Drawing.Size(32, 32)
        Me.imgCompany.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgCompany.TabIndex = 47
        Me.imgCompany.TabStop = False
        '
        'lblLastChanged
        '
        Me.lblLastChanged.BackColor = System.Drawing.SystemColors.Control
        Me.lblLastChanged.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLastChanged.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLastChanged.Location = New System.Drawing.Point(6, 28)
        Me.lblLastChanged.Name = "lblLastChanged"
        Me.lblLastChanged.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLastChanged.Size = New System.Drawing.Size(119, 30)
        Me.lblLastChanged.TabIndex = 19
        Me.lblLastChanged.Text = "Letzte Änderung"
        '
        'lblGenerated
        '
        Me.lblGenerated.BackColor = System.Drawing.SystemColors.Control
        Me.lblGenerated.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblGenerated.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblGenerated.Location = New System.Drawing.Point(6, 8)
        Me.lblGenerated.Name = "lblGenerated"
        Me.lblGenerated.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblGenerated.Size = New System.Drawing.Size(119, 16)
        Me.lblGenerated.TabIndex = 17
        Me.lblGenerated.Text = "Erfasst"
        '
        'panelButtons
        '
        Me.panelButtons.Controls.Add(Me.btClose)
        Me.panelButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panelButtons.Location = New System.Drawing.Point(0, 379)
        Me.panelButtons.Name = "panelButtons"
        Me.panelButtons.Size = New System.Drawing.Size(576, 33)
        Me.panelButtons.TabIndex = 9
        Me.panelButtons.UseMaxLeftOffset = False
        '
        'btClose
        '
        Me.btClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btClose.BackColor = System.Drawing.SystemColors.Control
        Me.btClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.btClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btClose.Location = New System.Drawing.Point(488, 6)
        Me.btClose.Name = "btClose"
        Me.btClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btClose.Size = New System.Drawing.Size(80, 22)
        Me.btClose.TabIndex = 6
        Me.btClose.Text = "&Schließen"
        Me.btClose.UseVisualStyleBackColor = False
        '
        'ctrlProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.panelButtons)
        Me.Controls.Add(Me.tabData)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Name = "ctrlProperties"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(576, 412)
        Me.tabData.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.imgCompany, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panelButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
