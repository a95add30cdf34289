Option Strict On
''' <summary>
''' Eventargs für OnDiagnosisUpdateEvent
''' </summary>
''' <remarks></remarks>
Public Class OnDiagnosisUpdateEventArgs
    Inherits System.EventArgs

    Implements PWID.IOnDiagnosisUpdateEventArgs

    Private mNode As PWID.IPACTwareProjectNodeDiagnosis = Nothing
    ''' <summary>
    ''' These defaults never show, because the constructor sets every field.
    ''' </summary>
    Private mSuccess As Boolean = True
    Private mState As PWID.PACTwareEnumProjectNodeDiagnosisState = PWID.PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED
    ''' <summary>
    ''' Supplied by the caller. Nothing reads the clock here, so the value is whatever the event
    ''' source passed.
    ''' </summary>
    Private mTimeStamp As Date

    ''' <summary>
    ''' Diagnoseknoten
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Node() As PWID.IPACTwareProjectNodeDiagnosis Implements PWID.IOnDiagnosisUpdateEventArgs.Node
        Get
            Return mNode
        End Get
    End Property

    ''' <summary>
    ''' Success = false, wenn das laden des Schemas fehlgeschlagrn ist
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Success() As Boolean Implements PWID.IOnDiagnosisUpdateEventArgs.Success
        Get
            Return mSuccess
        End Get
    End Property

    ''' <summary>
    ''' Status des Diagnoseobjekts
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property State() As PWID.PACTwareEnumProjectNodeDiagnosisState Implements PWID.IOnDiagnosisUpdateEventArgs.State
        Get
            Return mState
        End Get
    End Property

    ''' <summary>
    ''' Zeitmarke, wann dieses Objekt erzeugt wurde
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property TimeStamp() As Date Implements PWID.IOnDiagnosisUpdateEventArgs.TimeStamp
        Get
            ' Returns the timeStamp argument, not the creation time of this object.
            Return mTimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="node">Node, für den das Diagnoseupdate ausgelöst wurde</param>
    ''' <param name="success">Erfolg des Updates</param>
    ''' <param name="state">Status des Diaostiseknotens</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal node As PWID.IPACTwareProjectNodeDiagnosis, ByVal success As Boolean, ByVal state As PWID.PACTwareEnumProjectNodeDiagnosisState, ByVal timeStamp As Date)
        MyBase.New()

        ' node is not checked and may be Nothing.
        mNode = node
        mSuccess = success
        mState = state
        mTimeStamp = timeStamp

    End Sub


End Class
