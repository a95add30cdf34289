' Carries the result of a project node exchange to event handlers: the new node, a reference id, a
' success code and an error reason. All four are set once by the constructor and exposed read-only
' through the interface. Dispose drops the node reference before handing on to the base class.
Option Strict Off
Option Explicit On
''' <summary>
''' Eventargs für OnExchangeProjectNodeEvent
''' </summary>
''' <remarks></remarks>
Public Class clsOnExchangeProjectNodeEventArgs
    Inherits clsBase

    Implements PWID.IOnExchangeProjectNodeEventArgs

    Private m_NewProjectNode As PWID.IPACTwareProjectNode = Nothing
    ''' <summary>
    ''' The ID_OK default never shows, because the only constructor always overwrites it.
    ''' </summary>
    Private m_Success As PWID.PACTwareEnumSuccess = PWID.PACTwareEnumSuccess.ID_OK
    Private m_RefId As String = ""
    ''' <summary>
    ''' There is no default here, so ErrorReason returns exactly what the caller passed, Nothing
    ''' included.
    ''' </summary>
    Private m_ErrorReason As String

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="newprjnode">Projectnode</param>
    ''' <param name="refid">jobid</param>
    ''' <param name="success">erfolgreich</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal newprjnode As PWID.IPACTwareProjectNode, ByVal refid As String, ByVal success As PWID.PACTwareEnumSuccess, ByVal errorreason As String)
        MyBase.New()

        m_NewProjectNode = newprjnode
        m_Success = success
        m_RefId = refid
        m_ErrorReason = errorreason

    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        ' Clearing the reference stops this object from holding the node after disposal; the base
        ' class's result is then returned unchanged.
        m_NewProjectNode = Nothing
        Return MyBase.Dispose(disposing)
    End Function

    ''' <summary>
    ''' IOnExchangeProjectNodeEventArgs.NewProjectNode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NewProjectNode() As PWID.IPACTwareProjectNode Implements PWID.IOnExchangeProjectNodeEventArgs.NewProjectNode
        Get
            ' After Dispose has run, this returns Nothing instead of the node passed to the
            ' constructor.
            Return m_NewProjectNode
        End Get
    End Property

    ''' <summary>
    ''' IOnExchangeProjectNodeEventArgs.RefId
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property RefId() As String Implements PWID.IOnExchangeProjectNodeEventArgs.RefId
        Get
            Return m_RefId
        End Get
    End Property

    ''' <summary>
    ''' IOnExchangeProjectNodeEventArgs.Success
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Success() As PWID.PACTwareEnumSuccess Implements PWID.IOnExchangeProjectNodeEventArgs.Success
        Get
            Return m_Success
        End Get
    End Property

    ReadOnly Property ErrorReason() As String Implements PWID.IOnExchangeProjectNodeEventArgs.ErrorReason
        Get
            Return m_ErrorReason
        End Get
    End Property

End Class
