''' <summary>
''' Pairs a key string with a data string, both fixed by the constructor and read back unchanged
''' through read-only properties; nothing is checked, so empty, null or repeated keys pass through
''' as given.
''' </summary>
Public Class clsDataSet


    '******************************************************************************************
    'class name:    clsDataSet
    '
    'descrpiption:  enthält 1 datenset
    '
    'Language:      english
    '******************************************************************************************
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

    Public Sub New(ByVal key As String, ByVal data As String)

        MyBase.New()
        m_Key = key
        m_Data = data

    End Sub
End Class
