''' =====================================================================
''' Class  : clsApplicationDataSet
''' <summary>
''' Class to provide a simple set of attributes from user interaction
''' elements to initialize with FDT standard
''' </summary>
''' =====================================================================
Friend Class clsApplicationDataSet
    ''' <summary>
    ''' Id of the element
    ''' </summary>
    ''' <remarks>This id is used to identify the control in the FDT method (event based)</remarks>
    Private m_Id As String

    ''' <summary>
    ''' True, if the element is a user interaction element. All user interaction elements are
    ''' generated into a "Id" corresponding template, so the generated FDT relevant items are
    ''' names $xxxx for the internal control and yyyy_xxxx for the user control (yyyy is the
    ''' ChannelId of the methods DTM connector)
    ''' </summary>
    Private m_IsUi As Boolean

    ''' <summary>
    ''' The reference to the control
    ''' </summary>
    ''' <remarks>This reference can be use to access the control or to get relevant information from it</remarks>
    Private m_Ctrl As Control

    ''' =====================================================================
    ''' Property : Ctrl
    ''' <summary>
    ''' The reference to the control
    ''' </summary>
    ''' =====================================================================
    Public ReadOnly Property Ctrl() As Control
        Get
            ' This can be Nothing, because the constructor does not reject a missing control.
            Return m_Ctrl
        End Get
    End Property
    ''' =====================================================================
    ''' Property : Id
    ''' <summary>
    ''' Id of the element
    ''' </summary>
    ''' <remarks>This id is used to identify the control in the FDT method (event based)</remarks>
    ''' =====================================================================
    Public ReadOnly Property Id() As String
        Get
            Return m_Id
        End Get
    End Property
    ''' =====================================================================
    ''' Property : IsUi
    ''' <summary>
    ''' True, if the element is a user interaction element. All user interaction elements are
    ''' generated into a "Id" corresponding template, so the generated FDT relevant items are
    ''' names $xxxx for the internal control and yyyy_xxxx for the user control (yyyy is the
    ''' ChannelId of the methods DTM connector)
    ''' </summary>
    ''' =====================================================================
    Public ReadOnly Property IsUi() As Boolean
        Get
            Return m_IsUi
        End Get
    End Property
    ''' =====================================================================
    ''' Method   : New
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' =====================================================================
    Public Sub New(ByVal id As String, ByVal isui As Boolean, ByVal ctrl As Control)
        ' Values are stored as passed, with no checks, so an empty or Nothing id and a Nothing
        ' control are accepted. Callers reading Id or Ctrl must allow for that.
        m_Id = id
        m_IsUi = isui
        ' These fields are assigned only in this constructor, so a data set cannot change after it
        ' is created.
        m_Ctrl = ctrl
    End Sub
End Class
