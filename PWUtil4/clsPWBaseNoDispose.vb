' Provides the same descriptor and information implementation as clsPWBase, but stands alone
' instead of deriving from clsBase. Objects such as clsMenu and clsProtocolCollection build on it.
' All members are Overridable.
Imports PWID

Public Class clsPWBaseNoDispose : Implements IPACTwareDescriptor, IPACTwareInfomation

    'PACTware 3.0 Base Object Implementation
    Private m_Id As String


    Public Sub New()
    End Sub

    Public Sub New(ByVal id As String)
        m_Id = id
    End Sub


    ''' <summary>
    ''' An empty id, whether from the parameterless constructor or from New(""), is replaced by a
    ''' GUID from clsGuid on first read and then kept. This keeps the id stable, so collections
    ''' keyed by it stay consistent.
    ''' </summary>
    Public Overridable ReadOnly Property IPACTwareDescriptor_id() As String Implements PWID.IPACTwareDescriptor.id
        Get
            If m_Id = "" Then
                m_Id = clsGuid.GetGuid()
            End If
            Return m_Id
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp Implements PWID.IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_OTHERS
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareDescriptor_version() As String Implements PWID.IPACTwareDescriptor.version
        Get
            ' Reports the version of the assembly that declares the concrete type of this object.
            Return Me.GetType().Assembly.GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' The remaining members return constants or Nothing. Derived classes override them to describe
    ''' themselves.
    ''' </summary>
    Public Overridable ReadOnly Property IPACTwareInfomation_Company() As String Implements PWID.IPACTwareInfomation.Company
        Get
            Return "PACTware Consrtium e.V."
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_CompanyIcon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.CompanyIcon
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_Description() As String Implements PWID.IPACTwareInfomation.Description
        Get
            Return "PACtware 3.0 General object"
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.Icon
        Get
            Return Nothing
        End Get
    End Property


    Public Overridable ReadOnly Property IPACTwareInfomation_Name() As String Implements PWID.IPACTwareInfomation.Name
        Get
            Return "PW Object"
        End Get
    End Property
End Class
