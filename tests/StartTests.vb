Imports System.IO
Imports System.Threading

''' <summary>The program starts. FrmMain, made as Sub Main makes it, opens the project given on the
''' command line and lists its pages in the page tree.</summary>
Public Class StartTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.ReadArguments({})
        Directory.Delete(_dir, True)
    End Sub

    ' Mono posts every WinForms synchronization context to the thread that made the first one, so the
    ' windows of all tests live on one STA thread that stays for the whole run.
    Private Shared ReadOnly UiWork As New Concurrent.BlockingCollection(Of Action)
    Private Shared ReadOnly UiThread As Thread = StartUiThread()

    Private Shared Function StartUiThread() As Thread
        Dim t As New Thread(Sub()
                                For Each a In UiWork.GetConsumingEnumerable()
                                    a()
                                Next
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    ''' <summary>FrmMain made as the start makes it, the beta notice (a message box before the window
    ''' shows) answered with OK. Call on the UI thread.</summary>
    Friend Shared Function NewMainWindow() As UI.FrmMain
        Dim answer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler answer.Tick, Sub()
                                    For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) TypeOf x IsNot UI.FrmMain).ToList()
                                        f.DialogResult = DialogResult.OK
                                    Next
                                End Sub
        answer.Start()
        Try
            Return New UI.FrmMain()
        Finally
            answer.Stop()
        End Try
    End Function

    ''' <summary>Runs <paramref name="body"/> on the tests' UI thread (STA, WinForms' own synchronization
    ''' context) and rethrows what it threw.</summary>
    Friend Shared Sub OnUiThread(body As Action)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            UiWork.Add(Sub()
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

    ''' <summary>Pumps messages until <paramref name="done"/> or the time is up; returns done().</summary>
    Friend Shared Function Pump(seconds As Double, Optional done As Func(Of Boolean) = Nothing) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        While Date.Now < until AndAlso (done Is Nothing OrElse Not done())
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return done IsNot Nothing AndAlso done()
    End Function

    ''' <summary>Every node of a tree, depth first.</summary>
    Friend Shared Iterator Function Nodes(items As TreeNodeCollection) As IEnumerable(Of TreeNode)
        For Each n As TreeNode In items
            Yield n
            For Each c In Nodes(n.Nodes)
                Yield c
            Next
        Next
    End Function

    Private Shared Function Sheets(items As TreeNodeCollection) As IEnumerable(Of Sheet)
        Return Nodes(items).Select(Function(n) TryCast(n.Tag, Sheet)).Where(Function(x) x IsNot Nothing)
    End Function

    <Fact>
    Public Sub ProjectOnTheCommandLineFillsThePageTree()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        Program.ReadArguments({_dir})
        Dim names As List(Of String) = Nothing
        OnUiThread(
            Sub()
                Using main = NewMainWindow()
                    main.Show()
                    Dim tree = DirectCast(main.Controls.Find("_tvPages", True).Single(), TreeView)
                    Pump(30, Function() Sheets(tree.Nodes).Count() >= 2)
                    names = Sheets(tree.Nodes).Select(Function(s) s.Name).ToList()
                    main.Close()
                End Using
            End Sub)
        Assert.Equal({"1", "2"}, names)
    End Sub

End Class
