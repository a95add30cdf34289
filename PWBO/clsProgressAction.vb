Imports PWID
Imports PWUtil4

''' <summary>
''' Runs an action callback, with or without a progress display, and keeps the user's cancel
''' state for the action to poll through SetState.
''' </summary>
Public Class clsProgressAction
    Inherits clsPWBase
    Implements IPACTwareWindowEvents, IPACTwareControlInformation
    Public Enum CALLBACK_TYPE
        START = 1
        STOPVALID = 2
    End Enum
    ''' <summary>
    ''' Gets START when the work should begin and STOPVALID when the window asks to close. For
    ''' STOPVALID, the return value decides whether it may.
    ''' </summary>
    Public Delegate Function ActionCallback(ByVal state As CALLBACK_TYPE, ByVal data As Object) As Boolean

    Private m_UsePACTwareProgress As Boolean
    Private m_ActionCallback As ActionCallback
    Private m_Title As String
    Private m_Verbose As Boolean
    Private m_CallbackData As Object
    Private m_PWWindow As IPACTwareWindow
    Private m_MaxVal As Long
    Private m_CurrentVal As Long

    Private m_Cancel As Boolean
    Private m_ProgressCtrl As ctrlProgress = Nothing

    ''' <summary>
    ''' Starts this progressaction
    ''' </summary>
    ''' <param name="callback">this callbackfunction is processing the progress</param>
    ''' <param name="data">the datae to process</param>
    ''' <param name="title">the title for the progress bar</param>
    ''' <param name="verbose">Indicates if a progress bar has to be shown</param>
    Public Sub New(ByVal callback As ActionCallback, ByVal data As Object, ByVal title As String, Optional ByVal usepactwareprogress As Boolean = True, Optional ByVal verbose As Boolean = True)
        MyBase.New()
        m_UsePACTwareProgress = usepactwareprogress
        m_ActionCallback = callback
        m_CallbackData = data
        m_Title = title
        m_Verbose = verbose
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = False
        Dim ret As Boolean = False
        ret = True
        If ret Then
            m_ActionCallback = Nothing
            m_CallbackData = Nothing
            m_ProgressCtrl = Nothing
            m_PWWindow = Nothing
        End If
        Return ret
    End Function

    ReadOnly Property WindowTitle() As String
        Get
            Return m_Title
        End Get
    End Property

    Public Sub OnProgressControlInitialised(ByVal ctrl As ctrlProgress)
        m_ProgressCtrl = ctrl
    End Sub

    ''' <summary>
    ''' Returns the current value of the progress
    ''' </summary>
    ''' <value>The current value.</value>
    ReadOnly Property CurrentValue() As Long
        Get
            Return m_CurrentVal
        End Get
    End Property

    Public Function UnloadWindow() As Boolean
        Dim ret As Boolean = False
        If Not m_PWWindow Is Nothing Then
            ret = m_PWWindow.Unload
        Else
            ret = True
        End If
        Return ret
    End Function


    ''' <summary>
    ''' shows the progressbar and starts the process
    ''' </summary>
    ''' <returns>False, if any windows cannot be shown </returns>
    ''' <remarks>Core of this clsProgress class.
    ''' Shows a progress window, or invokes the specified callbackfunction directly if no progress is to be shown.</remarks>
    Public Function Start() As Boolean
        Start = False
        ' Three paths: the PACTware progress window, a modal progress dialog, or no UI at all.
        ' Each returns True only when the window or invoke call reports success.
        If m_Verbose Then
            If m_UsePACTwareProgress Then
                If PWPOUiKernel.ShowProgressWindow(Me, m_Title) <> "" Then
                    Start = True
                End If
            Else
                If PWPOUiKernel.ShowModalWindow(Me, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, PWID.PACTWareConstants.PROGRESSDIALOG) <> "" Then
                    Start = True
                End If
            End If
        Else
            ' Without UI the callback is queued through BeginInvoke. Only START is ever sent
            ' on this path, never STOPVALID.
            If PWPOGuiInvoke.BeginInvoke(m_ActionCallback, New Object() {CALLBACK_TYPE.START, m_CallbackData}) IsNot Nothing Then Start = True
        End If

    End Function

    ''' <summary>
    ''' Specifies the maximum value for the progressbar.
    ''' </summary>
    ''' <value>Max value.</value>
    WriteOnly Property Max() As Long
        Set(ByVal Value As Long)
            m_MaxVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Defines a new state of the progressbar.
    ''' Call this function to reflect progress of the processing function.
    ''' </summary>
    ''' <param name="Value">Indicates the current progress. Can be any value larger than Zero.</param>
    ''' <param name="statestr">Describes the current state of the process.</param>
    ''' <returns>True, if process should continue, False, if processing function should be quit, because user selected cancel.</returns>
    Public Function SetState(ByRef Value As Long, ByRef statestr As String) As Boolean
        m_CurrentVal = Value
        If m_Verbose Then
            If m_UsePACTwareProgress Then
                If Not m_PWWindow Is Nothing Then
                    ' Percent of Max, for example Max 200 and Value 50 give 25. Max must be
                    ' set before the first call. A False answer from OnProgress is read as a
                    ' cancel.
                    If Not m_PWWindow.OnProgress(CSng((Value / m_MaxVal) * 100), statestr) Then m_Cancel = True
                Else
                    ' Without a window yet, the call counts as cancelled, so SetState before
                    ' OnLoad returns False.
                    m_Cancel = True
                End If
            Else
                If Not m_ProgressCtrl Is Nothing Then
                    If Not m_ProgressCtrl.OnProgress(CSng((Value / m_MaxVal) * 100), statestr) Then m_Cancel = True
                Else
                    m_Cancel = True
                End If
            End If
        End If
        ' m_Cancel is never cleared here. Once set, every later call returns False until
        ' UnloadValid resets it. Without UI this returns True unless the flag was already set.
        Return Not m_Cancel
    End Function

    ''' <summary>
    ''' Indicates, if user pressed cancel button.
    ''' </summary>
    ReadOnly Property UserCancel() As Boolean
        Get
            Return m_Cancel
        End Get
    End Property


    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        Dim ret As String = ""
        Try
            TraceIn()
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED
                    Select Case typinfo
                        Case PACTWareConstants.SAVEDIALOG
                            ' Maps the dialog kinds to control names. Any other combination
                            ' gives an empty string.
                            ret = "ctrlChanged"
                        Case PACTWareConstants.PROGRESSDIALOG
                            ret = "ctrlProgress"
                    End Select
            End Select
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Sub OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        If IsDisposed Then Exit Sub
        Try
            TraceIn()
            ' The window is stored before the callback runs, so SetState inside the callback
            ' can report to it.
            m_PWWindow = wnd
            m_ActionCallback.Invoke(CALLBACK_TYPE.START, m_CallbackData)
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
        ' Closing the window disposes the action. Later events see IsDisposed.
        Me.Dispose()
    End Sub

    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        UnloadValid = False
        If Not m_Cancel Then
            ' The window is asked once more, and a False answer sets the cancel flag before
            ' the callback decides.
            m_Cancel = Not wnd.OnProgress(-1, "")
        End If
        If IsDisposed Then Exit Function
        ' The callback decides whether the window may close. A refusal clears the cancel flag,
        ' so the processing goes on.
        UnloadValid = m_ActionCallback.Invoke(CALLBACK_TYPE.STOPVALID, m_CallbackData)
        If UnloadValid = False Then
            m_Cancel = False
        End If
    End Function


End Class
