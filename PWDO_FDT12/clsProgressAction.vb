''' <summary>
''' Runs a long job behind a progress window and lets the window cancel it. Start asks the UI kernel
''' to show the window with the stored title. The window then calls OnLoad, which keeps the window
''' and runs the callback with START, so the job runs inside that call and reports through SetState.
''' UnloadValid asks the callback, with STOPVALID, whether the window may close.
''' </summary>
Public Class clsProgressAction
    Inherits PWUtil4.clsPWBaseNoDispose
    Implements PWID.IPACTwareWindowEvents
    Enum CALLBACK_TYPE
        START = 1
        STOPVALID = 2
    End Enum

    ''' <summary>
    ''' The Boolean result counts only for STOPVALID, where it becomes UnloadValid's answer; the
    ''' result of the START call is ignored.
    ''' </summary>
    Delegate Function ActionCallback(ByVal state As CALLBACK_TYPE, ByVal data As Object) As Boolean

    'Private vars
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_MaxVal As Long
    Private m_CurrentVal As Long
    ''' <summary>
    ''' Once set, cancellation sticks: SetState returns False at once without updating the value,
    ''' and nothing here clears it.
    ''' </summary>
    Private m_Cancel As Boolean
    Private m_ActionCallback As ActionCallback
    Private m_CallbackData As Object
    Private m_Title As String

    Public ReadOnly Property CurrentValue() As Long
        Get
            CurrentValue = m_CurrentVal
        End Get
    End Property

    Public ReadOnly Property PWWindow() As PWID.IPACTwareWindow
        Get
            PWWindow = m_PWWindow
        End Get
    End Property

    'own functions
    Public Function Start() As Boolean
        Start = False
        If modGlobalVariables.PWPOUiKernel.ShowProgressWindow(Me, m_Title) <> "" Then
            Start = True
        End If
    End Function
    Public WriteOnly Property Max() As Long
        Set(ByVal Value As Long)
            m_MaxVal = Value
        End Set
    End Property
    Public Function SetState(ByRef Value As Long, Optional ByRef statestr As String = "") As Boolean
        If m_Cancel Then
            Return False
        End If
        ' DoEvents on both sides lets the window handle its own input, such as a cancel request,
        ' while the job keeps the thread busy.
        System.Windows.Forms.Application.DoEvents()
        m_CurrentVal = Value
        ' Max must be set to a nonzero value first; for example, 50 of 200 reports 25 percent.
        ' With no window loaded yet, the job is cancelled.
        If Not (m_PWWindow Is Nothing) Then
            'only set, if window is already loaded
            m_Cancel = Not m_PWWindow.OnProgress((CSng(Value / m_MaxVal * 100.0#)), statestr)
        Else
            m_Cancel = True
        End If
        System.Windows.Forms.Application.DoEvents()
        SetState = Not m_Cancel
    End Function


    Public Sub OnLoad(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnLoad
        m_PWWindow = wnd
        ' The window is stored before the callback runs, so SetState calls made from inside it
        ' reach the window instead of cancelling.
        m_ActionCallback.Invoke(CALLBACK_TYPE.START, m_CallbackData)
    End Sub
    Public Sub OnUnload(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnUnload
    End Sub
    Public Function UnloadValid(ByVal wnd As PWID.IPACTwareWindow) As Boolean Implements PWID.IPACTwareWindowEvents.UnloadValid
        UnloadValid = m_ActionCallback.Invoke(CALLBACK_TYPE.STOPVALID, m_CallbackData)
    End Function

    Public Sub New(ByVal callback As ActionCallback, ByVal data As Object, ByVal title As String)
        m_ActionCallback = callback
        m_CallbackData = data
        m_Title = title
    End Sub
End Class
