Option Strict Off
Option Explicit On

Imports PWID

''' <summary>
''' Base user control for plug-in windows. Descriptor and info members are forwarded to an internal
''' clsPWBase; only typ and Description are fixed here.
''' </summary>
Public Class ctrlPWBase
    Implements IPACTwareDescriptor
    Implements IPACTwareInfomation
    Implements IPACTwareControl

    ''' <summary>
    ''' Created once in the constructor. The two interface fields below refer to this same object,
    ''' and all three are released in Dispose.
    ''' </summary>
    Private m_PWBase As clsPWBase
    Private m_PWBaseDesc As IPACTwareDescriptor
    Private m_PWBaseInfo As IPACTwareInfomation

    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents

    Private m_Language As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_PWBase = New clsPWBase
        ' Both fields point to m_PWBase through its two interfaces, so each property forwards
        ' without a cast.
        m_PWBaseDesc = m_PWBase
        m_PWBaseInfo = m_PWBase
    End Sub

    ''' <summary>
    ''' IPACTwareDescriptor.id
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareDescriptor_id() As String Implements IPACTwareDescriptor.id
        Get
            Return m_PWBaseDesc.id
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareDescriptor.typ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            ' Always UserInterface, whatever clsPWBase reports.
            Return PACTwareEnumObjectTyp.ID_PWUSERINTERFACE
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareDescriptor.version
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareDescriptor_version() As String Implements IPACTwareDescriptor.version
        Get
            Return m_PWBaseDesc.version
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareInfo.Company
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareInfomation_Company() As String Implements IPACTwareInfomation.Company
        Get
            Return m_PWBaseInfo.Company
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareInfo.CompanyIcon
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareInfomation_CompanyIcon() As System.Drawing.Icon Implements IPACTwareInfomation.CompanyIcon
        Get
            Return m_PWBaseInfo.CompanyIcon
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareInfo.Description
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareInfomation_Description() As String Implements IPACTwareInfomation.Description
        Get
            Return "PACtware 3.0 Window"
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareInfo.Icon
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon Implements IPACTwareInfomation.Icon
        Get
            Return m_PWBaseInfo.Icon
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareInfo.Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable ReadOnly Property IPACTwareInfomation_Name() As String Implements IPACTwareInfomation.Name
        Get
            Return m_PWBaseInfo.Name
        End Get
    End Property

    ''' <summary>
    ''' IPACTwareControl.Initialise
    ''' </summary>
    ''' <param name="eventsink"></param>
    ''' <param name="srcobj"></param>
    ''' <param name="typ"></param>
    ''' <param name="typinfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function IPACTwareControl_Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements IPACTwareControl.Initialise
        m_PWEvent = eventsink
        ' The event sink must also implement IPACTwareWindow. Otherwise the cast throws, and
        ' Initialise fails with an exception rather than returning False.
        m_PWWindow = CType(eventsink, IPACTwareWindow)
        Return True
    End Function

    ''' <summary>
    ''' IPACTwareControl.Language
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property IPACTwareControl_Language() As Integer Implements IPACTwareControl.Language
        Get
            Return m_Language
        End Get
        Set(ByVal Value As Integer)
            ' The value is only stored; nothing is reloaded here.
            m_Language = Value
        End Set
    End Property

    ''' <summary>
    ''' Entladen der Active-X-Komponente (wg.optimierung des Controlloadings)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function IPACTwareControl_Unload() As Boolean Implements IPACTwareControl.Unload

        ' The host is notified before the references are dropped. A second Unload does not call
        ' OnUnload again, and the control has no sink until Initialise is called again.
        If Not m_PWEvent Is Nothing Then
            m_PWEvent.OnUnload()
        End If

        m_PWEvent = Nothing
        m_PWWindow = Nothing
        Return True
    End Function


End Class
