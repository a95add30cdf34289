' Describes a protocol by an identifier and a name, set once through the constructor and read
' through the PWID protocol interface.
Imports PWID

Partial Public Class clsProtocol
    Inherits PWUtil4.clsPWBaseNoDispose
    Implements PWID.IPACTwareProtocol

    Public Overrides ReadOnly Property id() As String
        Get
            Return m_Id
        End Get
    End Property

    ''' <summary>
    ''' Reads the same field as the overridden id, so the base-class identifier and the interface Id
    ''' always agree.
    ''' </summary>
    Public ReadOnly Property ProtocolId() As String Implements PWID.IPACTwareProtocol.Id
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements PWID.IPACTwareProtocol.Name
        Get
            Return m_Name
        End Get
    End Property

    Public Sub New(ByVal id As String, ByVal name As String)
        m_Id = id
        m_Name = name
    End Sub
End Class
