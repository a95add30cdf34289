' Holds documents keyed by their descriptor id. Only Friend code can add, and each document goes
' in under the id from its PWID.IPACTwareDescriptor cast, while Count and Item read through to the
' wrapped clsCollection.
Option Strict On
Option Explicit On 

Imports PWUtil4

Public Class clsDocumentCollection


  Inherits PWUtil4.clsPWBaseNoDispose

  Implements PWID.IPACTwareDocumentCollection


  Private m_DocumentCol As New clsCollection

  Friend Sub Add(ByVal document As PWID.IPACTwareDocument)

    m_DocumentCol.Add(document, DirectCast(document, PWID.IPACTwareDescriptor).id)

  End Sub

  Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareDocumentCollection.Count
    Get

      Count = m_DocumentCol.Count

    End Get
  End Property


  Overloads Function Item(ByVal index As Object) As PWID.IPACTwareDocument Implements PWID.IPACTwareDocumentCollection.Item

    Return DirectCast(m_DocumentCol.Item(index), PWID.IPACTwareDocument)

  End Function


End Class
