Imports System.Windows.Forms
Partial Class ctrlPWBase
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_PWBase = Nothing
            m_PWBaseDesc = Nothing
            m_PWBaseInfo = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctrlPWBase))
        Me.SuspendLayout()
        '
        'ctrlPWBase
        '
        MyBase.Name = "ctrlPWBase"
        Me.ResumeLayout(False)

    End Sub

End Class
