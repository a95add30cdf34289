' Stores a protocol's id and name, both fixed at construction. The same id is returned by the
' interface Id property and by the overridden descriptor id from the base class.
Imports PWID
''' <summary>
''' This class contains a PACTware definition of a Protocol.
''' </summary>
Public Class clsProtocol
    Inherits clsPWBase
    Implements PWID.IPACTwareProtocol

    Private m_Id As String
    Private m_Name As String

    Public ReadOnly Property ProtocolId As String Implements IPACTwareProtocol.Id
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IPACTwareProtocol.Name
        Get
            Return m_Name
        End Get
    End Property

    Public Sub New(id As String, _
                   name As String)
        m_Id = id
        m_Name = name
    End Sub

    ''' <summary>
    ''' Returns the same field as ProtocolId, so the base-class descriptor id and the protocol id
    ''' always match.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id As String
        Get
            Return m_Id
        End Get
    End Property
End Class
