Option Strict Off
Option Explicit On
''' <summary>
''' Eventargs für OnAddProjectNodeEvent und OnRemoveProjectNodeEvent
''' </summary>
''' <remarks></remarks>
Public Class clsProjectNodeActionEventArgs
    Inherits clsBase

    Implements PWID.IProjectNodeActionEventArgs

    Private m_Source As PWID.IPACTwareDescriptor = Nothing
    ''' <summary>
    ''' Kept as a Boolean but exposed as PACTwareEnumSuccess: Success gives ID_OK for True and
    ''' ID_FAILED for False.
    ''' </summary>
    Private m_Success As Boolean = False

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="source">Processview</param>
    ''' <param name="success">erfolgreich</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal source As PWID.IPACTwareDescriptor, ByVal success As Boolean)
        MyBase.New()

        m_Source = source
        m_Success = success
    End Sub

    ''' <summary>
    ''' Only the source reference is cleared, and the result is always True.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_Source = Nothing
        Return True
    End Function

    ''' <summary>
    ''' IprojectnodeActionEventArgs.Source
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Source() As PWID.IPACTwareDescriptor Implements PWID.IProjectNodeActionEventArgs.Source
        Get
            Return m_Source
        End Get
    End Property

    ''' <summary>
    ''' IProjectNodeActionEventArgs.Success
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Success() As PWID.PACTwareEnumSuccess Implements PWID.IProjectNodeActionEventArgs.Success
        Get
            Return If(m_Success, PWID.PACTwareEnumSuccess.ID_OK, PWID.PACTwareEnumSuccess.ID_FAILED)
        End Get
    End Property
End Class
