' Implements IPACTwareMenu over a VB Collection keyed by each item's descriptor id. Every item
' must therefore also implement IPACTwareDescriptor and carry a unique id, because Collection.Add
' rejects a duplicate key.
Imports PWID

Public Class clsMenu : Inherits clsPWBaseNoDispose : Implements IPACTwareMenu
    Private m_Col As New Collection

    Public Sub Add(ByVal menuitem As IPACTwareMenuItem)
        m_Col.Add(menuitem, CType(menuitem, IPACTwareDescriptor).id)
    End Sub

    Public Sub Remove(ByVal index As Integer)
        m_Col.Remove(index)
    End Sub

    Public Sub Remove(ByVal menuitem As IPACTwareMenuItem)
        m_Col.Remove(CType(menuitem, IPACTwareDescriptor).id)
    End Sub

    Public ReadOnly Property Count() As Long Implements IPACTwareMenu.Count
        Get
            Return m_Col.Count
        End Get
    End Property

    ''' <summary>
    ''' Accepts a 1-based position or an id key. A failed lookup is reported through modDebug and
    ''' returns Nothing.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwareMenuItem Implements IPACTwareMenu.Item
        Dim Result As IPACTwareMenuItem = Nothing
        Try
            Result = CType(m_Col.Item(index), IPACTwareMenuItem)
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return Result
    End Function

End Class
