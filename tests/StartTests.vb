Imports System.IO
Imports System.Threading

''' <summary>Issue 6: the program starts. FrmMain, made as Sub Main makes it, opens the project given on the
''' command line and lists its pages in the page tree.</summary>
Public Class StartTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.ReadArguments({})
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Runs <paramref name="body"/> on the tests' UI thread and rethrows what it threw.</summary>
    Private Shared Sub OnUiThread(body As Action)
        UiThread.Run(body)
    End Sub

    Private Shared Iterator Function Sheets(nodes As TreeNodeCollection) As IEnumerable(Of Sheet)
        For Each n As TreeNode In nodes
            If TypeOf n.Tag Is Sheet Then Yield DirectCast(n.Tag, Sheet)
            For Each s In Sheets(n.Nodes)
                Yield s
            Next
        Next
    End Function

    <Fact>
    Public Sub ProjectOnTheCommandLineFillsThePageTree()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        Program.ReadArguments({_dir})
        Dim names As List(Of String) = Nothing
        OnUiThread(
            Sub()
                ' The beta notice (a message box before the window shows) is answered with OK.
                Dim answer As New Windows.Forms.Timer With {.Interval = 100}
                AddHandler answer.Tick, Sub()
                                            For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) TypeOf x IsNot UI.FrmMain).ToList()
                                                f.DialogResult = DialogResult.OK
                                            Next
                                        End Sub
                answer.Start()
                Using main As New UI.FrmMain()
                    answer.Stop()
                    main.Show()
                    Dim tree = DirectCast(main.Controls.Find("_tvPages", True).Single(), TreeView)
                    Dim until = Date.Now.AddSeconds(30)
                    While Sheets(tree.Nodes).Count() < 2 AndAlso Date.Now < until
                        Application.DoEvents()
                        Thread.Sleep(20)
                    End While
                    names = Sheets(tree.Nodes).Select(Function(s) s.Name).ToList()
                    main.Close()
                End Using
            End Sub)
        Assert.Equal({"1", "2"}, names)
    End Sub

End Class
