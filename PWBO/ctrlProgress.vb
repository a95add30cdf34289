Imports PWID
Imports PWUtil4

''' <summary>
''' Modal progress display of clsProgressAction when the frame's progress window is not used: bar and
''' current step; after Cancel, OnProgress answers False so the action stops.
''' </summary>
Public Class ctrlProgress
    Inherits ctrlPWBase

    Private m_Bar As New ProgressBar With {.Dock = DockStyle.Top}
    Private m_State As New Label With {.Dock = DockStyle.Top, .Height = 24}
    Private WithEvents m_Cancel As New Button With {.Dock = DockStyle.Bottom}
    Private m_Cancelled As Boolean

    Public Sub New()
        Controls.AddRange({m_Cancel, m_State, m_Bar})
        Size = New Size(320, 90)
    End Sub

    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        m_Cancel.Text = MainLanguage.GetString("ctrlProgress", "Cancel", "Abbrechen")
        CType(srcobj, clsProgressAction).OnProgressControlInitialised(Me)
        Return MyBase.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo)
    End Function

    ''' <summary>progress in percent (negative: only asks), state = text of the current step; False once cancelled.</summary>
    Public Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean
        If progress >= 0 Then
            m_Bar.Value = CInt(Math.Min(100, progress))
            m_State.Text = state
        End If
        Application.DoEvents()
        Return Not m_Cancelled
    End Function

    Private Sub m_Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_Cancel.Click
        m_Cancelled = True
    End Sub
End Class
