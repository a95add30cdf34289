''' <summary>
''' Stores numeric ids on ComboBox entries by wrapping each display string in a clsDataItem, then
''' maps between entries and their ids. Lookups assume every entry is a clsDataItem, and
''' GetComboItemData returns -1 when nothing is selected or the cast fails.
''' </summary>
Public Class clsComboBox

    Public Shared Sub AddComboItem(ByVal cmb As System.Windows.Forms.ComboBox, ByVal data As String, ByVal item As Long)

        cmb.Items.Add(New clsDataItem(data, item, Nothing))

    End Sub

    ''' <summary>
    ''' Returns the index of the first entry whose Id equals value, or defindex if none match; with
    ''' ids 5, 7, 9 and value 7 it returns 1. When setflag is set and the list is not empty, that
    ''' index is also selected.
    ''' </summary>
    Public Shared Function SetComboItemData(ByVal cmb As System.Windows.Forms.ComboBox, ByVal value As Long, Optional ByVal defindex As Long = 0, Optional ByVal setflag As Boolean = True) As Long
        Dim ItemData As clsDataItem

        SetComboItemData = defindex
        For c As Long = 0 To cmb.Items.Count - 1
            ItemData = CType(cmb.Items(c), clsDataItem)
            If ItemData.Id = value Then
                SetComboItemData = c
                Exit For
            End If
        Next

        If setflag Then
            If cmb.Items.Count > 0 Then cmb.SelectedIndex = SetComboItemData
        End If

    End Function

    Public Shared Function GetComboItemData(ByVal cmb As System.Windows.Forms.ComboBox) As Integer
        Dim ItemData As clsDataItem


        Try
            ItemData = CType(cmb.SelectedItem, clsDataItem)
            GetComboItemData = ItemData.Id
        Catch ex As Exception
            GetComboItemData = -1
        End Try

    End Function

End Class
