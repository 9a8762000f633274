Imports System.Runtime.CompilerServices

''' <summary>
''' Offers a Task as the IAsyncResult of a Begin/End pair.
''' </summary>
Public Module TaskExtensions

    ''' <summary>
    ''' Returns a task whose AsyncState is state, which ends as task ends (result, fault or
    ''' cancellation) and then calls callback, when given, with itself.
    ''' </summary>
    <Extension()>
    Public Function AsApm(Of T)(task As Task(Of T), callback As AsyncCallback, state As Object) As Task(Of T)
        Dim source As New TaskCompletionSource(Of T)(state)
        task.ContinueWith(Sub(done)
                              If done.IsFaulted Then
                                  source.TrySetException(done.Exception.InnerExceptions)
                              ElseIf done.IsCanceled Then
                                  source.TrySetCanceled()
                              Else
                                  source.TrySetResult(done.Result)
                              End If
                              If callback IsNot Nothing Then callback(source.Task)
                          End Sub, TaskScheduler.Default)
        Return source.Task
    End Function

End Module
