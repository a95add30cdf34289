' Holds a reference id, a project node id and a success flag together as one read-only object.
' Dispose clears both ids to empty strings, leaves Success as it was, and then runs the base
' disposal.
Imports PWUtil4

Public Class clsProjectnodeCallbackDataSet
    Inherits clsBase

    Private m_Refid As String = ""
    Private m_PrjnodeId As String = ""
    Private m_Success As Boolean = False

    Public Sub New(ByVal refid As String, _
                    ByVal prjnodeid As String, _
                    ByVal success As Boolean)
        MyBase.New()

        ' Each field is set from the arguments here, so the empty defaults in the declarations
        ' only reappear after Dispose.
        m_Refid = refid

        m_PrjnodeId = prjnodeid

        m_Success = success

    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean

        m_PrjnodeId = ""

        m_Refid = ""

        Return MyBase.Dispose(disposing)

    End Function

    Public ReadOnly Property Refid() As String
        Get
            Return m_Refid
        End Get
    End Property
    Public ReadOnly Property Success() As Boolean
        Get
            Return m_Success
        End Get
    End Property
    Public ReadOnly Property PrjNodeId() As String
        Get
            Return m_PrjnodeId
        End Get
    End Property
End Class
