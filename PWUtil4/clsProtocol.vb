''' <summary>
''' Holds a protocol id and name fixed at construction, answering the protocol interface; id
''' overrides an inherited property and Name shadows one.
''' </summary>
Public Class clsProtocol
    Inherits clsPWBaseNoDispose
    Implements PWID.IPACTwareProtocol

    Private m_Id As String
    Private m_Name As String

    Public Overrides ReadOnly Property id() As String Implements PWID.IPACTwareProtocol.Id
        Get
            id = m_Id
        End Get
    End Property

    Public Shadows ReadOnly Property Name() As String Implements PWID.IPACTwareProtocol.Name
        Get
            Name = m_Name
        End Get
    End Property

    Public Sub New(ByVal id As String, ByVal name As String)
        m_Id = id
        m_Name = name
    End Sub

End Class
