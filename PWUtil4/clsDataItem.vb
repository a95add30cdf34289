''' <summary>
''' An entry of a list or combo box: the shown text with an id and a tag.
''' </summary>
Public Class clsDataItem
    Private m_Data As String
    Private m_Id As Long
    Private m_Tag As Object

    Public Sub New(ByVal data As String, ByVal id As Long, ByVal tag As Object)
        m_Data = data
        m_Id = id
        m_Tag = tag
    End Sub

    Public ReadOnly Property Id() As Long
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Tag() As Object
        Get
            Return m_Tag
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_Data
    End Function
End Class
