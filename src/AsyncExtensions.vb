Imports System.Threading.Tasks

Module AsyncExtensions
    ' you must adapt it for multiple T results
    Public Function AsApm(Of T)(task As Task(Of T), callback As AsyncCallback, state As Object) As IAsyncResult
        If task Is Nothing Then
            Throw New ArgumentNullException("Async Task: task parameter")
        Else
            ' The completion source is built with state so that the returned task's AsyncState
            ' holds the state object the APM caller passed in.
            Dim tcs = New TaskCompletionSource(Of T)(state)
            task.ContinueWith(Sub(temp)
                                  If temp.IsFaulted Then
                                      ' Passing InnerExceptions puts the original exceptions on
                                      ' the returned task instead of wrapping the
                                      ' AggregateException a second time.
                                      tcs.TrySetException(temp.Exception.InnerExceptions)
                                  ElseIf temp.IsCanceled Then
                                      tcs.TrySetCanceled()
                                  Else
                                      tcs.TrySetResult(temp.Result)
                                  End If
                                  ' The callback runs only after tcs has been completed, so an End
                                  ' method called inside it can read the result without blocking.
                                  If callback IsNot Nothing Then callback(tcs.Task)
                              End Sub, TaskScheduler.Default)
            Return tcs.Task
        End If
    End Function

End Module
