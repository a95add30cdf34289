Imports PWUtil4

''' <summary>
''' Collection von clsDataSetFormat
''' </summary>
Public Class clsDatasetFormatCollection


  Inherits PWUtil4.clsPWBaseNoDispose

  Implements PWID.IPACTwareDatasetFormatCollection

  ''' <summary>
  ''' new collection with Keys as expected: Class is read only -> clear and Add methods are implemented by Friend
  ''' </summary>
  Private m_DatasetCol As New clsCollection

  ''' <summary>
  ''' The key is the descriptor id, so the item must also implement IPACTwareDescriptor or the cast
  ''' throws before anything is stored.
  ''' </summary>
  Friend Sub Add(ByVal var As PWID.IPACTwareDatasetFormat)

    m_DatasetCol.Add(var, DirectCast(var, PWID.IPACTwareDescriptor).id)

  End Sub

  Public Overloads ReadOnly Property Count() As Integer Implements PWID.IPACTwareDatasetFormatCollection.Count
    Get
      Count = m_DatasetCol.Count
    End Get
  End Property

  ''' <summary>
  ''' Die Dataset Id ist der Key im Dataset (index)
  ''' </summary>
  Overloads Function Item(ByVal index As Object) As PWID.IPACTwareDatasetFormat Implements PWID.IPACTwareDatasetFormatCollection.Item

    ' Add only accepts IPACTwareDatasetFormat, so this cast holds for every stored item.
    Return DirectCast(m_DatasetCol.Item(index), PWID.IPACTwareDatasetFormat)

  End Function


End Class
