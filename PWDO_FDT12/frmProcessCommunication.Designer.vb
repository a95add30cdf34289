Partial Class frmProcessCommunication

    Inherits System.Windows.Forms.Form

    'Declaration for Windows Designer
    Private components As System.ComponentModel.IContainer

    'Dispose-Function is overrided to release resources
    Overloads Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        'Release callback
        m_Callback = Nothing
        MyBase.Dispose(disposing)
    End Sub

    'Hinweis: Die folgende Prozedur ist für den Windows-Formular-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows-Formular-Designer möglich.  
    'Das Bearbeiten innerhalb des Code-Editors ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'frmGuiThreadAction
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(104, 23)
        Me.ControlBox = False
        Me.Location = New System.Drawing.Point(-10000, -10000)
        Me.Name = "frmGuiThreadAction"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual

    End Sub

End Class
