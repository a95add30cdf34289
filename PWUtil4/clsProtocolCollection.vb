' Holds protocol objects in a clsCollection keyed by their descriptor id, so Add and Remove need
' each item to also implement IPACTwareDescriptor.
Imports PWID

Public Class clsProtocolCollection : Inherits clsPWBaseNoDispose : Implements IPACTwareProtocolCollection

    Private m_ProtocolCol As New clsCollection()

    Public Sub Add(ByVal item As IPACTwareProtocol)
        ' This is an implicit interface conversion, so it fails at run time if the protocol does
        ' not implement IPACTwareDescriptor.
        Dim Descriptor As IPACTwareDescriptor = item
        m_ProtocolCol.Add(item, Descriptor.id, Nothing, Nothing)
    End Sub

    Public Sub Remove(ByVal item As IPACTwareProtocol)
        Dim Descriptor As IPACTwareDescriptor = item
        m_ProtocolCol.Remove(Descriptor.id)
    End Sub

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareProtocolCollection.Count
        Get
            Return m_ProtocolCol.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As IPACTwareProtocol Implements PWID.IPACTwareProtocolCollection.Item
        Return CType(m_ProtocolCol.Item(index, Nothing), IPACTwareProtocol)
    End Function

End Class
