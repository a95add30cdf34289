''' <summary>
''' A worker thread (STA) that runs the delegates handed to Invoke (waiting for the result) and
''' BeginInvoke (returning at once) one after another, like ISynchronizeInvoke.
''' </summary>
Public Class clsSynchronizer
    Implements IDisposable

    Private ReadOnly m_Queue As New System.Collections.Concurrent.BlockingCollection(Of Action)
    Private ReadOnly m_Thread As Threading.Thread

    Public Sub New(ByVal name As String)
        m_Thread = New Threading.Thread(Sub()
                                            For Each work In m_Queue.GetConsumingEnumerable()
                                                work()
                                            Next
                                        End Sub)
        m_Thread.Name = name
        m_Thread.IsBackground = True
        m_Thread.SetApartmentState(Threading.ApartmentState.STA)
        m_Thread.Start()
    End Sub

    Public ReadOnly Property Thread() As Threading.Thread
        Get
            Return m_Thread
        End Get
    End Property

    Public Function BeginInvoke(ByVal dlgt As [Delegate], ByVal ParamArray args() As Object) As IAsyncResult
        Dim done As New Threading.Tasks.TaskCompletionSource(Of Object)
        m_Queue.Add(Sub()
                        Try
                            done.SetResult(dlgt.DynamicInvoke(args))
                        Catch ex As Reflection.TargetInvocationException
                            done.SetException(ex.InnerException)
                        Catch ex As Exception
                            done.SetException(ex)
                        End Try
                    End Sub)
        Return done.Task
    End Function

    ''' <summary>
    ''' Called on the worker thread itself, the delegate runs at once.
    ''' </summary>
    Public Function Invoke(ByVal dlgt As [Delegate], ByVal ParamArray args() As Object) As Object
        If Threading.Thread.CurrentThread Is m_Thread Then Return dlgt.DynamicInvoke(args)
        Try
            Return CType(BeginInvoke(dlgt, args), Threading.Tasks.Task(Of Object)).Result
        Catch ex As AggregateException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' The thread ends after the work already queued.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Queue.CompleteAdding()
    End Sub
End Class
