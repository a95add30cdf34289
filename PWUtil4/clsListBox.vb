''' <summary>
''' Shared helpers that store clsDataItem objects in a ListBox and map between an item's numeric id
''' and the list selection.
''' </summary>
Public Class clsListBox

    Public Shared Sub AddListItem(ByVal lst As ListBox, ByVal data As String, ByVal item As Long, Optional ByVal tag As Object = Nothing)
        lst.Items.Add(New clsDataItem(data, item, tag))
    End Sub

    ''' <summary>
    ''' Selects the first item whose id equals value and returns its position. With ids 5, 7 and 9,
    ''' a value of 7 gives 1. If nothing matches, defindex is selected and returned.
    ''' </summary>
    Public Shared Function SetListItemData(ByVal lst As ListBox, ByVal value As Long, Optional ByVal defindex As Long = 0, Optional ByVal setflag As Boolean = True) As Long

        Dim DefaultIndex As Long = defindex
        Dim ItemData As clsDataItem

        For i As Long = 0 To lst.Items.Count - 1
            ItemData = CType(lst.Items.Item(i), clsDataItem)
            If ItemData.id = value Then
                DefaultIndex = i
                Exit For
            End If
        Next

        If setflag Then
            If (lst.Items.Count > 0) Then lst.SelectedIndex = DefaultIndex
        End If

        Return DefaultIndex
    End Function

    ''' <summary>
    ''' Returns -1 when nothing is selected or the selected item is not a clsDataItem.
    ''' </summary>
    Public Shared Function GetListItemData(ByVal cmb As ListBox, Optional ByRef tag As Object = Nothing) As Long
        Try
            Dim ItemData As clsDataItem = CType(cmb.SelectedItem, clsDataItem)
            tag = ItemData.Tag
            Return ItemData.id
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class
