' Implements the descriptor and information interfaces for objects that also need clsBase's
' disposal support. Every member is Overridable. Apart from id and version, each returns a fixed
' value, so derived classes override only what they describe differently.
Imports PWID
Public Class clsPWBase : Inherits clsBase
    Implements IPACTwareDescriptor, IPACTwareInfomation

#Region "Deklarationen"
    'PACTware 3.0 Base Object Implementation
    Private m_Id As String

#End Region

#Region "Initialization / Termination"
    Public Sub New()
    End Sub

    Public Sub New(ByVal id As String)
        m_Id = id
    End Sub

#End Region

#Region "Properties"

#Region "IPACTwareRtti"
    ''' <summary>
    ''' The id is created lazily. The first read on an object built with no id, or an empty one,
    ''' generates a GUID through clsGuid and stores it, so later reads return the same value.
    ''' </summary>
    Public Overridable ReadOnly Property IPACTwareDescriptor_id() As String Implements IPACTwareDescriptor.id
        Get
            If m_Id = "" Then
                m_Id = clsGuid.GetGuid()
            End If
            Return m_Id
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_OTHERS
        End Get
    End Property

#End Region

#Region "IPACTwareVersion"
    Public Overridable ReadOnly Property IPACTwareDescriptor_version() As String Implements IPACTwareDescriptor.version
        Get
            ' The version is taken from the assembly that declares the runtime type of this
            ' object, which may be a derived class.
            Return Me.GetType().Assembly.GetName().Version.ToString()
        End Get
    End Property

#End Region

#Region "IPACTwareCompany"
    ''' <summary>
    ''' Company, name and description are constant strings and both icons are Nothing. Callers must
    ''' handle a Nothing icon unless a derived class supplies one.
    ''' </summary>
    Public Overridable ReadOnly Property IPACTwareInfomation_Company() As String Implements IPACTwareInfomation.Company
        Get
            Return "PACTware Consrtium e.V."
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_CompanyIcon() As System.Drawing.Icon Implements IPACTwareInfomation.CompanyIcon
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "IPACTwareDataelement"
    Public Overridable ReadOnly Property IPACTwareInfomation_Description() As String Implements IPACTwareInfomation.Description
        Get
            Return "PACtware 3.0 General object"
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon Implements IPACTwareInfomation.Icon
        Get
            Return Nothing
        End Get
    End Property


    Public Overridable ReadOnly Property IPACTwareInfomation_Name() As String Implements IPACTwareInfomation.Name
        Get
            Return "PW Object"
        End Get
    End Property

#End Region
#End Region
End Class
