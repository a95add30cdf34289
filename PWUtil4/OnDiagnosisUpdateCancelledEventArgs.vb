Option Strict Off
Option Explicit On

Imports PWID

''' <summary>
''' EventArgs für OnDiagnosisUpdateCancelled
''' </summary>
''' <remarks></remarks>
Public Class OnDiagnosisUpdateCancelledEventArgs
    Inherits System.EventArgs

    Implements IOnDiagnosisUpdateCancelledEventArgs

    ''' <summary>
    ''' The collection reference is kept as passed, not copied, and may be Nothing.
    ''' </summary>
    Private mNodes As IPACTwareProjectNodeCollection = Nothing

    ''' <summary>
    ''' Liste der Knoten, für die der Diagnosestart aborted wurde
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Nodes() As PWID.IPACTwareProjectNodeCollection Implements PWID.IOnDiagnosisUpdateCancelledEventArgs.Nodes
        Get
            Return mNodes
        End Get
    End Property

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="nodes">Liste der Knoten, für die der Diagnosestart aborted wurde</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal nodes As IPACTwareProjectNodeCollection)
        MyBase.New()

        ' No check is made here; nodes may be Nothing or empty.
        mNodes = nodes

    End Sub


End Class
