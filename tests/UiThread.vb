Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' One STA thread, kept for the whole test run, for every test that shows a window. Mono's WinForms posts
''' the continuations of Await (WindowsFormsSynchronizationContext) to a control of the thread that used it
''' first; a window on a later thread would never see its project opened.
''' </summary>
Public Module UiThread
    Private ReadOnly _work As New BlockingCollection(Of Action)
    Private _thread As Thread

    ''' <summary>Runs <paramref name="body"/> on the UI thread and rethrows what it threw.</summary>
    Public Sub Run(body As Action)
        SyncLock _work
            If _thread Is Nothing Then
                _thread = New Thread(Sub()
                                         For Each a In _work.GetConsumingEnumerable()
                                             a()
                                         Next
                                     End Sub) With {.IsBackground = True}
                _thread.SetApartmentState(ApartmentState.STA)
                _thread.Start()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            _work.Add(Sub()
                          Try
                              body()
                          Catch ex As Exception
                              failure = ex
                          Finally
                              done.Set()
                          End Try
                      End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub
End Module
