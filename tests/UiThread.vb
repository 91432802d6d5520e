Imports System.Threading

''' <summary>The one thread the tests show windows on, alive for the whole run. Under Mono, WinForms posts
''' every await continuation to the thread that made its first control, so a window made on a later
''' thread would wait for its project for ever.</summary>
Public Module UiThread
    Private _control As Control

    ''' <summary>Runs body on the UI thread (STA, message loop running) and rethrows what it threw.</summary>
    Public Sub Run(body As Action)
        If _control Is Nothing Then
            Dim ready As New ManualResetEventSlim()
            Dim t As New Thread(Sub()
                                    SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                    _control = New Control()
                                    _control.CreateControl()
                                    ready.Set()
                                    Application.Run()
                                End Sub) With {.IsBackground = True}
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ready.Wait()
        End If
        Dim failure As Exception = Nothing
        _control.Invoke(Sub()
                            Try
                                body()
                            Catch ex As Exception
                                failure = ex
                            End Try
                        End Sub)
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub
End Module
