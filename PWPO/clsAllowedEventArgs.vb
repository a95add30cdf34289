''' <summary>Arguments of the UI kernel's *Allowed events.</summary>
Friend Class clsAllowedEventArgs
    Implements IShowWindowAllowedEventArgs
    Implements IShowMessageBoxAllowedEventArgs
    Implements IShowNonModalProgressWindowEventArgs

    ''' <summary>
    ''' One instance serves all three event kinds. Fields that a kind does not use keep the
    ''' constructor's defaults, 0 or "".
    ''' </summary>
    Private ReadOnly m_Source As IPACTwareDescriptor
    Private ReadOnly m_UiTyp As PACTwareEnumUserinterfaceType
    Private ReadOnly m_TypInfo As String
    Private ReadOnly m_Message As String
    Private ReadOnly m_Title As String
    Private ReadOnly m_MessageTyp As PACTwareEnumMessageTypes
    ''' <summary>
    ''' Allowed starts as True, so the action goes ahead unless some handler sets it to False.
    ''' </summary>
    Private m_Allowed As Boolean = True
    ''' <summary>
    ''' Only frmMain.ShowMessageBox reads this. When it is True, the box is not shown and
    ''' MessageReturn is returned in its place.
    ''' </summary>
    Private m_Handled As Boolean
    ''' <summary>
    ''' This stays at the enum's zero value unless a handler sets it. That value is what a refused
    ''' or handled message box returns to its caller.
    ''' </summary>
    Private m_MessageReturn As PACTwareEnumMessageReturn

    ''' <summary>
    ''' Callers pass only what their event needs, by name. For example, ShowMessageBox passes
    ''' message:=, title:= and messageTyp:=, and ShowNonModalProgressWindow passes only title:=.
    ''' </summary>
    Friend Sub New(ByVal source As IPACTwareDescriptor, _
                   Optional ByVal uiTyp As PACTwareEnumUserinterfaceType = 0, _
                   Optional ByVal typInfo As String = "", _
                   Optional ByVal message As String = "", _
                   Optional ByVal title As String = "", _
                   Optional ByVal messageTyp As PACTwareEnumMessageTypes = 0)
        m_Source = source
        m_UiTyp = uiTyp
        m_TypInfo = typInfo
        m_Message = message
        m_Title = title
        m_MessageTyp = messageTyp
    End Sub

    ''' <summary>
    ''' Source, Allowed and Handled implement IActionAllowedEventArgs. The class does not list that
    ''' interface itself, so it comes in through the interfaces it does implement.
    ''' </summary>
    Public ReadOnly Property Source() As IPACTwareDescriptor Implements IActionAllowedEventArgs.Source
        Get
            Return m_Source
        End Get
    End Property

    Public Property Allowed() As Boolean Implements IActionAllowedEventArgs.Allowed
        Get
            Return m_Allowed
        End Get
        Set(ByVal value As Boolean)
            m_Allowed = value
        End Set
    End Property

    Public Property Handled() As Boolean Implements IActionAllowedEventArgs.Handled
        Get
            Return m_Handled
        End Get
        Set(ByVal value As Boolean)
            m_Handled = value
        End Set
    End Property

    Public ReadOnly Property UiTyp() As PACTwareEnumUserinterfaceType Implements IShowWindowAllowedEventArgs.UiTyp
        Get
            Return m_UiTyp
        End Get
    End Property

    Public ReadOnly Property TypInfo() As String Implements IShowWindowAllowedEventArgs.TypInfo
        Get
            Return m_TypInfo
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements IShowMessageBoxAllowedEventArgs.Message
        Get
            Return m_Message
        End Get
    End Property

    ''' <summary>
    ''' One Title serves two events: the message box and the non-modal progress window.
    ''' </summary>
    Public ReadOnly Property Title() As String Implements IShowMessageBoxAllowedEventArgs.Title, IShowNonModalProgressWindowEventArgs.Title
        Get
            Return m_Title
        End Get
    End Property

    Public ReadOnly Property Typ() As PACTwareEnumMessageTypes Implements IShowMessageBoxAllowedEventArgs.Typ
        Get
            Return m_MessageTyp
        End Get
    End Property

    ''' <summary>
    ''' A handler sets this when it answers a message box itself. It is returned only when Handled
    ''' is True or Allowed is False.
    ''' </summary>
    Public Property MessageReturn() As PACTwareEnumMessageReturn Implements IShowMessageBoxAllowedEventArgs.MessageReturn
        Get
            Return m_MessageReturn
        End Get
        Set(ByVal value As PACTwareEnumMessageReturn)
            m_MessageReturn = value
        End Set
    End Property
End Class
