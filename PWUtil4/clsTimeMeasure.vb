Option Strict On
Option Explicit On
''' <summary>
''' Klasse für Messung der zwischenzeit ab Instanzierung
''' </summary>
''' <remarks></remarks>
Public Class clsTimeMeasure
    ''' <summary>
    ''' Start point for the elapsed time, taken from the local clock when the instance is created.
    ''' </summary>
    Private m_CreationTime As Date

    ''' <summary>
    ''' erzeugt den zwischenzeitstring
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ToString() As String
        ' The parts are not zero-padded and whole days are not shown. For example, 1 min 5.007 s
        ' gives "0:1:5:7".
        Dim span As System.TimeSpan = Now() - m_CreationTime
        Return span.Hours.ToString & ":" & span.Minutes.ToString & ":" & _
        span.Seconds.ToString & ":" & span.Milliseconds.ToString
    End Function

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        m_CreationTime = Now
    End Sub
End Class
