''' <summary>
''' Carries one question about whether an exchange project node may be used. The constructor fixes
''' the source descriptor, the catalogue node, the exchange project node and a reference id, and
''' these are read-only afterwards. Allowed starts True, so a caller that reads it after no handler
''' changed it gets permission. Handled starts False, and handlers set either flag through the
''' writable properties. Because the same instance is passed around, a handler's changes are seen by
''' the code that created it and by any later handler.
''' </summary>
Public Class clsExchangeProjectNodeAllowedEventArgs : Inherits PWUtil4.clsBase : Implements PWID.IExchangeProjectNodeAllowedEventArgs
    Private m_Allowed As Boolean = True
    Private m_Handled As Boolean = False
    Private m_Source As PWID.IPACTwareDescriptor = Nothing
    Private m_CatalogueNode As PWID.IPACTwareCatalogueNode = Nothing
    Private m_ExchangeNode As PWID.IPACTwareProjectNode = Nothing
    Private m_RefId As String = ""

    Public Sub New(ByVal source As PWID.IPACTwareDescriptor, ByVal cataloguenode As PWID.IPACTwareCatalogueNode, _
                   ByVal exchangenode As PWID.IPACTwareProjectNode, ByVal refid As String)
        m_Source = source
        m_CatalogueNode = cataloguenode
        m_ExchangeNode = exchangenode
        m_RefId = refid
    End Sub

    Public Property Allowed() As Boolean Implements PWID.IExchangeProjectNodeAllowedEventArgs.Allowed
        Get
            Return m_Allowed
        End Get
        Set(ByVal value As Boolean)
            m_Allowed = value
        End Set
    End Property

    Public Property Handled() As Boolean Implements PWID.IExchangeProjectNodeAllowedEventArgs.Handled
        Get
            Return m_Handled
        End Get
        Set(ByVal value As Boolean)
            m_Handled = value
        End Set
    End Property

    Public ReadOnly Property Source() As PWID.IPACTwareDescriptor Implements PWID.IExchangeProjectNodeAllowedEventArgs.Source
        Get
            Return m_Source
        End Get
    End Property

    Public ReadOnly Property CatalogueNode() As PWID.IPACTwareCatalogueNode Implements PWID.IExchangeProjectNodeAllowedEventArgs.CatalogueNode
        Get
            Return m_CatalogueNode
        End Get
    End Property

    Public ReadOnly Property ExchangeNode() As PWID.IPACTwareProjectNode Implements PWID.IExchangeProjectNodeAllowedEventArgs.ExchangeNode
        Get
            Return m_ExchangeNode
        End Get
    End Property

    Public ReadOnly Property RefId() As String Implements PWID.IExchangeProjectNodeAllowedEventArgs.RefId
        Get
            Return m_RefId
        End Get
    End Property
End Class
