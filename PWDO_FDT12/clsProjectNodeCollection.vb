' Keeps project nodes in an internal keyed collection. Friend code adds and removes nodes by their
' descriptor id, and callers get a count and a lookup through the project node collection
' interface. Lookup takes either a string, matched against each node's id in order, or a numeric
' position checked against the count. Option Strict Off permits the late-bound comparisons of the
' index in Item.
Option Strict Off
Option Explicit On 

Public Class clsProjectNodeCollection
    Inherits PWUtil4.clsPWBaseNoDispose
    Implements PWID.IPACTwareProjectNodeCollection


    ''' <summary>
    ''' Nodes are keyed by descriptor id, so Add and Remove both require each node to also implement
    ''' the descriptor interface.
    ''' </summary>
    Private m_ProjectNodeCol As New PWUtil4.clsCollection

    Friend Sub Add(ByVal ProjectNode As PWID.IPACTwareProjectNode, Optional ByVal before As Object = Nothing)
        ' 기능정의: 프로젝트 노드 추가
        '----------------------------------------------------------------------------------------------------------
        m_ProjectNodeCol.Add(ProjectNode, CType(ProjectNode, PWID.IPACTwareDescriptor).id, before, Nothing)

    End Sub

    Friend Sub Remove(ByVal ProjectNode As PWID.IPACTwareProjectNode)
        ' 기능정의: 프로젝트 노드 삭제
        '----------------------------------------------------------------------------------------------------------
        m_ProjectNodeCol.Remove(CType(ProjectNode, PWID.IPACTwareDescriptor).id)

    End Sub

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareProjectNodeCollection.Count
        ' 기능정의: 전체 개체수 반환
        '----------------------------------------------------------------------------------------------------------
        Get
            Count = m_ProjectNodeCol.Count()
        End Get
    End Property

    Public Function Item(ByVal index As Object) As PWID.IPACTwareProjectNode Implements PWID.IPACTwareProjectNodeCollection.Item
        ' 기능정의: 인덱스에 해당하는 개체 반환
        '----------------------------------------------------------------------------------------------------------
        Dim ProjectNode As PWID.IPACTwareDescriptor
        Dim i As Long

        Item = Nothing
        
        ' A string index scans positions 1 through Count and returns the first node whose id
        ' equals it; no match leaves Nothing.
        If TypeOf index Is String Then
            ' By Id Or IdentificationString
            For i = 1 To m_ProjectNodeCol.Count
                ProjectNode = CType(m_ProjectNodeCol.Item(i, Nothing), PWID.IPACTwareDescriptor)
                If ProjectNode Is Nothing Then Continue For
                If ProjectNode.id = index Then
                    Item = CType(ProjectNode, PWID.IPACTwareProjectNode)
                    Exit For
                End If
            Next i
        ElseIf (index > 0) And (index <= m_ProjectNodeCol.Count) Then
            Item = CType(m_ProjectNodeCol.Item(index, Nothing), PWID.IPACTwareProjectNode)
        End If
    End Function

End Class
