''' <summary>
''' An immutable pair of a key string and a data string, set once in the constructor and only
''' readable afterwards.
''' </summary>
Public Class clsDataSet
    Private m_Key As String
    Private m_Data As String

    Public ReadOnly Property Key() As String
        Get
            Return m_Key
        End Get
    End Property

    Public ReadOnly Property Data() As String
        Get
            Return m_Data
        End Get
    End Property

#Region "Constructor"
    Public Sub New(ByVal key As String, ByVal data As String)
        m_Key = key
        m_Data = data
    End Sub

#End Region
End Class
