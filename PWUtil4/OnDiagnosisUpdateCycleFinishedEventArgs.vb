Option Strict On
''' <summary>
''' Eventargs für OnDiagnosisUpdateCycleFinished
''' </summary>
''' <remarks></remarks>
Public Class OnDiagnosisUpdateCycleFinishedEventArgs
    Inherits System.EventArgs

    Implements PWID.IOnDiagnosisUpdateCycleFinishedEventArgs

    ''' <summary>
    ''' The collection reference is kept as passed, not copied, and may be Nothing.
    ''' </summary>
    Private mNodes As PWID.IPACTwareProjectNodeCollection = Nothing
    ''' <summary>
    ''' Both times are stored as given. Nothing checks that they are non-negative or how they
    ''' compare.
    ''' </summary>
    Private mCycleTimeReallyRequired As Integer
    Private mInitialCycleTime As Integer
    Private mSuccess As Boolean

    ''' <summary>
    ''' Liste der Knoten, die in diesem zyklus ein update bekamen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Nodes() As PWID.IPACTwareProjectNodeCollection Implements PWID.IOnDiagnosisUpdateCycleFinishedEventArgs.Nodes
        Get
            Return mNodes
        End Get
    End Property

    ''' <summary>
    ''' Returns the value passed as initialCycleTime.
    ''' </summary>
    ReadOnly Property InitialCycleTime() As Integer Implements PWID.IOnDiagnosisUpdateCycleFinishedEventArgs.InitialCycleTime
        Get
            Return mInitialCycleTime
        End Get
    End Property

    ''' <summary>
    ''' Returns the value passed as cycleTimeReallyRequired.
    ''' </summary>
    ReadOnly Property CycleTimeReallyRequired() As Integer Implements PWID.IOnDiagnosisUpdateCycleFinishedEventArgs.CycleTimeReallyRequired
        Get
            Return mCycleTimeReallyRequired
        End Get
    End Property

    ''' <summary>
    ''' True, Wenn der Eventzyklus regulär durchgelaufen ist. false, wenn der Event aborted wurde
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Success() As Boolean Implements PWID.IOnDiagnosisUpdateCycleFinishedEventArgs.Success
        Get
            Return mSuccess
        End Get
    End Property

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="nodes"></param>
    ''' <param name="initialCycleTime"></param>
    ''' <param name="cycleTimeReallyRequired"></param>
    ''' <param name="success"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal nodes As PWID.IPACTwareProjectNodeCollection, ByVal initialCycleTime As Integer, ByVal cycleTimeReallyRequired As Integer, ByVal success As Boolean)
        MyBase.New()
        ' Every field is set once here and never changes afterwards.
        mNodes = nodes
        mInitialCycleTime = initialCycleTime
        mCycleTimeReallyRequired = cycleTimeReallyRequired
        mSuccess = success
    End Sub


End Class
