' Defines an abstract action whose work runs on the GUI thread. StartAction queues the derived
' class's DoStartAction through the UI kernel's IPACTwareGUIThreadInvoker, and the derived class
' reports progress by calling SetState, which raises StateChanged. A start is accepted only in the
' INITIALIZED state when no start is already queued. The state field and the queued flag are both
' guarded by m_LockObject.
Imports PWID

Public MustInherit Class clsPWBaseAction : Inherits clsPWBase


#Region "Private Declarations"
    Private m_State As enumPWActionState = enumPWActionState.INITIALIZED
    Private m_ErrorStr As String = ""
    Private m_LockObject As New Object
    Private m_UIKernel As IPACTwareUIKernel = Nothing
    ''' <summary>
    ''' Set when a start is queued and cleared by SetState, so a second StartAction is refused until
    ''' DoStartAction changes the state.
    ''' </summary>
    Private m_StartQueued As Boolean = False

#End Region

#Region "Events"

    Public Delegate Sub DelgateStateChangedEvent(ByVal sender As Object, ByVal newstate As enumPWActionState)

    Public Event StateChanged As DelgateStateChangedEvent

#End Region

#Region "Private Methods"
    Private Delegate Sub InvokeDelegate()

    Protected MustOverride Sub DoStartAction()
#End Region

#Region "Public Methods"

    Public Sub New(ByVal uikernel As IPACTwareUIKernel)
        m_UIKernel = uikernel
    End Sub

    Protected Overloads Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_UIKernel = Nothing
        Return MyBase.Dispose(disposing)
    End Function

    Public Function StartAction() As Boolean
        Dim Result As Boolean = False
        SyncLock m_LockObject
            ' If the kernel lacks the invoker interface, the method returns False without queueing
            ' and leaves an error in ErrorText. The state stays INITIALIZED, so a later start can
            ' still be attempted.
            If m_State = enumPWActionState.INITIALIZED AndAlso Not m_StartQueued Then
                Dim Inv As IPACTwareGUIThreadInvoker = TryCast(m_UIKernel, IPACTwareGUIThreadInvoker)
                If Inv IsNot Nothing Then
                    Result = True
                    m_StartQueued = True
                    Inv.BeginInvoke(New InvokeDelegate(AddressOf DoStartAction))
                Else
                    SetErrorText("IPACTwareGUIThreadInvoker not available!")
                End If
            End If
        End SyncLock
        Return Result
    End Function

    Public Overridable Function CancelAction() As Boolean
        Return False
    End Function

#End Region

#Region "Public Properties"

    Public ReadOnly Property State() As enumPWActionState
        Get
            Return m_State
        End Get
    End Property

    Public ReadOnly Property ErrorText() As String
        Get
            Return m_ErrorStr
        End Get
    End Property
#End Region


#Region "Protected Properties"

    Protected ReadOnly Property UIKernel() As IPACTwareUIKernel
        Get
            Return m_UIKernel
        End Get
    End Property

#End Region

#Region "Protected Methodes"
    Protected Sub SetState(ByVal state As enumPWActionState)
        SyncLock m_LockObject
            m_State = state
            m_StartQueued = False
        End SyncLock
        ' Raised after the lock is released, so handlers never run while holding it. Setting
        ' INITIALIZED again makes the action startable anew.
        RaiseEvent StateChanged(Me, m_State)
    End Sub


    Protected Sub SetErrorText(ByVal errorstr As String)
        m_ErrorStr = errorstr
    End Sub
#End Region
End Class
