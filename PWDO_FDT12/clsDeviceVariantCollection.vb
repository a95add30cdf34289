Imports PWUtil4

Public Class clsDeviceVariantCollection


  Inherits PWUtil4.clsPWBaseNoDispose

  Implements PWID.IPACTwareDeviceVariantCollection

  ''' <summary>
  ''' new collection with Keys as expected: Class is read only -> clear and Add methods are implemented by Friend
  ''' </summary>
  Private m_VariantCol As New clsCollection

  ''' <summary>
  ''' The key is the descriptor id, so the variant must also implement IPACTwareDescriptor or the
  ''' cast throws before anything is stored.
  ''' </summary>
  Friend Sub Add(ByVal var As PWID.IPACTwareDeviceVariant)

    m_VariantCol.Add(var, DirectCast(var, PWID.IPACTwareDescriptor).id)

  End Sub

  Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareDeviceVariantCollection.Count
    Get
      Count = m_VariantCol.Count
    End Get
  End Property

  ''' <summary>
  ''' Die id ist der Key in der Variant (index)
  ''' </summary>
  Public Function Item(ByVal index As Object) As PWID.IPACTwareDeviceVariant Implements PWID.IPACTwareDeviceVariantCollection.Item

    ' Add only stores IPACTwareDeviceVariant objects, so this cast holds for stored items.
    Return DirectCast(m_VariantCol.Item(index), PWID.IPACTwareDeviceVariant)

  End Function

End Class
