' Keeps async action providers in a keyed collection, using each provider's descriptor id as the
' key. Add and Remove are visible only inside the assembly and return the collection's Boolean
' result. Item finds a provider either by id string, with a linear scan, or by 1-based position.
' Dispose releases the collection.
Option Explicit On
Option Compare Binary

Imports PWID

Public Class clsAsyncActionProviderCollection : Inherits PWUtil4.clsPWBase : Implements IPACTwareAsyncActionProviderCollection

    Private m_Col As PWUtil4.clsCollection = New PWUtil4.clsCollection()

#Region "abstracte Methoden"
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ret As Boolean = False
        ret = True

        If ret Then
            m_Col = Nothing
        End If
        Return ret
    End Function
#End Region

#Region "internal Methoden"

    Friend Function Add(ByVal provider As IPACTwareAsyncActionProvider) As Boolean
        ' The provider is read through its descriptor interface only to get the id used as the
        ' collection key.
        Dim d As IPACTwareDescriptor = provider
        Return m_Col.Add(provider, d.id)
    End Function

    Friend Function Remove(ByVal provider As IPACTwareAsyncActionProvider) As Boolean
        Dim d As IPACTwareDescriptor = provider
        Return m_Col.Remove(d.id)
    End Function


#End Region

#Region "IPACTwareAsyncActionProviderCollection"
    Public ReadOnly Property Count() As Integer Implements IPACTwareAsyncActionProviderCollection.Count
        Get
            Return m_Col.Count
        End Get
    End Property

    ''' <summary>
    ''' A String index is compared with each provider's id, case-sensitively under Option Compare
    ''' Binary, and the first match wins. Any other index is taken as a 1-based position. An unknown
    ''' id or an out-of-range position returns Nothing instead of throwing; with 3 providers, both 0
    ''' and 4 give Nothing.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwareAsyncActionProvider Implements IPACTwareAsyncActionProviderCollection.Item
        Dim i As Integer
        Dim ret As IPACTwareAsyncActionProvider = Nothing

        If TypeOf index Is String Then
            For i = 1 To m_Col.Count
                If CType(m_Col.Item(i), IPACTwareDescriptor).id = index Then
                    ret = CType(m_Col.Item(i), IPACTwareAsyncActionProvider)
                    Exit For
                End If
            Next
        Else
            ' The comparisons are late-bound on the Object index, so numeric types other than
            ' Integer also work here.
            If (index > 0) And (index <= m_Col.Count) Then
                ret = CType(m_Col.Item(index), IPACTwareAsyncActionProvider)
            End If
        End If
        Return ret
    End Function

#End Region

End Class
