' Carries the result of an action on a project node, namely the node's descriptor and a
' PACTwareEnumSuccess value. Both are fixed at construction and can only be read afterwards.
' Dispose releases the descriptor, so Source then returns Nothing, while Success keeps its value.
Imports PWUtil4

Public Class clsProjectNodeActionEventArgs
    Inherits clsBase
    Implements PWID.IProjectNodeActionEventArgs


    Private m_Source As PWID.IPACTwareDescriptor
    Private m_Success As PWID.PACTwareEnumSuccess

#Region "construction/destruction"
    'constructor
    Public Sub New(ByVal source As PWID.IPACTwareDescriptor, ByVal success As PWID.PACTwareEnumSuccess)

        ' The source is stored as given with no check, so a Nothing source is kept as Nothing.
        m_Source = source

        m_Success = success

    End Sub
    'destruktor
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean

        m_Source = Nothing

        Return True

    End Function
#End Region

#Region " ----------------------------------------- interface implementation -----------------------------------------"
    Public ReadOnly Property Source() As PWID.IPACTwareDescriptor Implements PWID.IProjectNodeActionEventArgs.Source
        Get
            Return m_Source
        End Get
    End Property
    '---------------------------------------------------------------------------
    Public ReadOnly Property Success() As PWID.PACTwareEnumSuccess Implements PWID.IProjectNodeActionEventArgs.Success
        Get
            Return m_Success
        End Get
    End Property
#End Region
End Class
