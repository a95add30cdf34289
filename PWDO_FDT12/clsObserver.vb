''' <summary>
''' Pairs a string id with an observer held as plain Object. Both are fixed at construction and
''' readable only inside the assembly, so users must cast the observer back.
''' </summary>
Friend Class clsObserver
#Region "Local Vars"
    Private m_Id As String
    Private m_Observer As Object
#End Region

#Region "Interface Functions"
    Friend ReadOnly Property Id() As String
        Get
            Id = m_Id
        End Get
    End Property

    Friend ReadOnly Property Observer() As Object
        Get
            Observer = m_Observer
        End Get
    End Property
#End Region

#Region "Init"
    Public Sub New(ByVal id As String, ByVal observer As Object)
        MyBase.New()
        m_Id = id
        m_Observer = observer
    End Sub
#End Region

End Class
