Option Strict On
''' <summary>
''' Eventargs für OnDiagnosisUpdateSchemaFinished
''' </summary>
''' <remarks></remarks>
Public Class OnDiagnosisUpdateFinishedEventArgs
    Inherits System.EventArgs

    Implements PWID.IOnDiagnosisUpdateFinishedEventArgs

    ''' <summary>
    ''' The collection reference is kept as passed, not copied, and may be Nothing.
    ''' </summary>
    Private mNodes As PWID.IPACTwareProjectNodeCollection = Nothing
    ''' <summary>
    ''' This default never shows, because the constructor always sets it.
    ''' </summary>
    Private mSuccess As Boolean = True

    ''' <summary>
    ''' Liste aller Knoten, die das update abgeschlossen haben
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Nodes() As PWID.IPACTwareProjectNodeCollection Implements PWID.IOnDiagnosisUpdateFinishedEventArgs.Nodes
        Get
            Return mNodes
        End Get
    End Property

    ''' <summary>
    ''' True, wenn das update erfolgreich durchgeführt wurde.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Success() As Boolean Implements PWID.IOnDiagnosisUpdateFinishedEventArgs.Success
        Get
            Return mSuccess
        End Get
    End Property

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="nodes">Liste der Knoten, die das update abgeschlossen haben</param>
    ''' <param name="success">true, wenn das update erfolgreich durchgeführt wurde</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal nodes As PWID.IPACTwareProjectNodeCollection, ByVal success As Boolean)
        MyBase.New()
        ' Both values are stored unchanged and cannot be altered afterwards.
        mNodes = nodes
        mSuccess = success
    End Sub


End Class
