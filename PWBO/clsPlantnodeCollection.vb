' Holds the child plant nodes of one node, keyed by each node's descriptor ID. The Friend Add and
' Remove methods are used by clsPlantNode.AddChild and RemoveChild, while the public Count and
' Item give read access. Item accepts either an id string or a 1-based position.
Imports PWID
Imports PWUtil4

Public Class clsPlantNodeCollection
    Inherits clsPWBase
    Implements IPACTwarePlantNodeCollection3
    Private m_PlantNodeCol As clsCollection


#Region "public interface IPACTwarePlantNodeCollection"

    Sub New()
        MyBase.New()
        m_PlantNodeCol = New clsCollection
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = False
        Dim ret As Boolean = False
        ret = True
        If ret Then
            m_PlantNodeCol = Nothing
        End If
        Return ret
    End Function

#Region "implemented helper functions"
    ''' <summary>
    ''' Adds the given PlantNode to the collection.
    ''' </summary>
    ''' <param name="node">PlantNode to add.</param>
    Friend Sub Add(ByVal node As IPACTwarePlantNode3)
        Dim desc As IPACTwareDescriptor = node
        ' Nodes must be descriptors, since the ID is the key.
        m_PlantNodeCol.Add(node, desc.ID)
    End Sub

    ''' <summary>
    ''' Removes the given PlantNode from the collection.
    ''' </summary>
    ''' <param name="node">PlantNode to remove.</param>
    Friend Sub Remove(ByVal node As IPACTwarePlantNode3)
        Dim desc As IPACTwareDescriptor = node
        m_PlantNodeCol.Remove(desc.ID)
    End Sub

#End Region

    Public ReadOnly Property Count() As Integer Implements IPACTwarePlantNodeCollection3.Count
        Get
            Return m_PlantNodeCol.Count
        End Get
    End Property

    ''' <summary>
    ''' A string index is matched by id in a linear scan, and any other index is a 1-based position.
    ''' An unmatched id or a position out of range gives Nothing: with Count 3, index 0 or 4 returns
    ''' Nothing.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwarePlantNode3 Implements IPACTwarePlantNodeCollection3.Item
        Dim i As Integer
        Dim ret As IPACTwarePlantNode3 = Nothing
        If TypeOf (index) Is String Then
            For i = 1 To m_PlantNodeCol.Count
                If CType(m_PlantNodeCol.Item(i), IPACTwareDescriptor).id = index Then
                    ret = m_PlantNodeCol.Item(i)
                    Exit For
                End If
            Next i
        Else
            If index > 0 And index <= m_PlantNodeCol.Count Then
                ret = m_PlantNodeCol.Item(index)
            End If
        End If
        Return ret
    End Function


#End Region
End Class
