Partial Class ctrlDtmUiContainer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_DtmUiControl = Nothing
        'if m_Control is not AxHost then disposing the control
        'could be done (maybe) while the Dispose() of the container
        'does it; with an AxHost it is simply wrong
        m_Control = Nothing

        If disposing Then
            If (components IsNot Nothing) Then
                components.Dispose()
            End If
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
        Me.SuspendLayout()
        '
        'ctrlDtmUiContainer
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Name = "ctrlDtmUiContainer"
        Me.ResumeLayout(False)

    End Sub

End Class
