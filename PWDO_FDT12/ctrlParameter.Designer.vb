<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlParameter
    Inherits PWUtil4.ctrlPWBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        m_CreateFDTControlDelegate = Nothing
        m_UpdateSizeableStateDelegate = Nothing
        mThread = Nothing

        m_Language = Nothing
        m_Xml = Nothing

        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents lblModuleDesc As System.Windows.Forms.Label
    Public WithEvents lblModule As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblModuleDesc = New System.Windows.Forms.Label
        Me.lblModule = New System.Windows.Forms.Label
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
        'ctrlParameter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Name = "ctrlParameter"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(482, 284)
        Me.ResumeLayout(False)

    End Sub

End Class
