Imports System.IO

''' <summary>A folder project changed on disk is noticed (ProjectWatcher), read again, compared by page
''' fingerprints and offered in the change bar above the page; Reload shows the new reading on the same page.</summary>
Public Class WatchTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()
    Private ReadOnly _edb As String = Path.Combine(_dir, "Sample.edb")

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.ReadArguments({})
        Directory.Delete(_dir, True)
        If Directory.Exists(_dir & "-other") Then Directory.Delete(_dir & "-other", True)
    End Sub

    Private Shared Function Find(Of T As Control)(main As Form, name As String) As T
        Return DirectCast(main.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub WatcherReportsATableChangeButNotALockFile()
        SampleProject.Build(_edb).Write()
        Dim reported As New List(Of String)
        StartTests.OnUiThread(
            Sub()
                Using owner As New Form, watcher As New UI.ProjectWatcher(_edb, owner)
                    Dim h = owner.Handle
                    AddHandler watcher.Changed, Sub(f) reported.Add(f)
                    StartTests.Pump(1)                                   ' the first table sample is the baseline
                    File.WriteAllText(Path.Combine(_edb, "Sample.lck"), "locked")
                    StartTests.Pump((UI.ProjectWatcher.PollMs + watcher.QuietMs) / 1000.0 + 1)
                    Assert.Empty(reported)
                    File.AppendAllText(Path.Combine(_edb, "Page.eod"), "x")
                    Assert.True(StartTests.Pump(20, Function() reported.Count > 0), "no Changed after Page.eod changed")
                End Using
            End Sub)
        Assert.Equal("Page.eod", Path.GetFileName(reported.Single()))
    End Sub

    ''' <summary>Opens the sample in FrmMain as the start does, shows page 1, lets <paramref name="change"/> rewrite
    ''' the project and waits for the change bar; <paramref name="check"/> gets the window and the bar.</summary>
    Private Sub WhenChanged(change As Action, check As Action(Of Form, UI.ChangeBar))
        SampleProject.Build(_edb).Write()
        Program.ReadArguments({_dir})
        StartTests.OnUiThread(
            Sub()
                Using main = StartTests.NewMainWindow()
                    main.Show()
                    Dim tree = Find(Of TreeView)(main, "_tvPages")
                    Dim page1 = Function() StartTests.Nodes(tree.Nodes).FirstOrDefault(Function(n) TypeOf n.Tag Is Sheet AndAlso DirectCast(n.Tag, Sheet).Name = "1")
                    Assert.True(StartTests.Pump(30, Function() page1() IsNot Nothing), "the project did not open")
                    tree.SelectedNode = page1()
                    Dim file = Find(Of MenuStrip)(main, "_menu").Items.OfType(Of ToolStripMenuItem).First()
                    file.DropDownItems.OfType(Of ToolStripMenuItem).Single(Function(m) m.Name = "_miAutoReload").Checked = False
                    StartTests.Pump(1)                                   ' the watcher's baseline sample
                    change()
                    Dim bar = Find(Of UI.ChangeBar)(main, "_changeBar")
                    Assert.True(StartTests.Pump(25, Function() bar.Visible), "no change bar")
                    check(main, bar)
                    main.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub ChangedPageIsNamedAndReloadKeepsThePageShown()
        WhenChanged(
            Sub()
                ' One more line on page 2 only, written elsewhere and copied over the open project.
                Dim other = Path.Combine(_dir & "-other", "Sample.edb")
                Dim db = SampleProject.Build(other)
                db.Add("Instance", 31, 108, New Props From {{60402, SampleProject.Page2}, {60531, Pt(10, 50)}, {60532, Pt(50, 10)}})
                db.Write()
                For Each f In Directory.GetFiles(other)
                    Dim bytes = File.ReadAllBytes(f)
                    Using dst = Open(Path.Combine(_edb, Path.GetFileName(f)), FileMode.Create)
                        dst.Write(bytes, 0, bytes.Length)
                    End Using
                Next
            End Sub,
            Sub(main, bar)
                Dim links = AllControls(bar).OfType(Of LinkLabel).Select(Function(l) l.Text)
                Assert.Equal({"=A1/2"}, links)
                Dim canvas = Find(Of UI.PageCanvas)(main, "_canvas")
                Dim before = canvas.Sheet
                Dim zoomed = (canvas.SaveView().Scale * 2, 5.0, 7.0)
                canvas.RestoreView(zoomed)
                AllControls(bar).OfType(Of Button).Single(Function(b) b.Text = "Reload").PerformClick()
                StartTests.Pump(1)
                Assert.Equal("P=A1/1", canvas.Sheet.StableKey)
                Assert.NotSame(before, canvas.Sheet)
                Assert.Equal(zoomed, canvas.SaveView())
                ' The changed page is marked in the tree until it is visited.
                Dim marked = StartTests.Nodes(Find(Of TreeView)(main, "_tvPages").Nodes).Where(Function(n) n.ForeColor.ToArgb() = Color.FromArgb(235, 120, 0).ToArgb())
                Assert.Equal({"P=A1/2"}, marked.Select(Function(n) DirectCast(n.Tag, Sheet).StableKey))
            End Sub)
    End Sub

    <Fact>
    Public Sub RemovedPageIsCountedAsRemoved()
        WhenChanged(
            Sub()
                ' Page 2 is the first slot of Page.eod: zeroing its first bytes frees the slot.
                Using eod = Open(Path.Combine(_edb, "Page.eod"), FileMode.Open)
                    eod.Write(New Byte(5) {}, 0, 6)
                End Using
            End Sub,
            Sub(main, bar)
                Assert.Contains("1 removed.", AllControls(bar).OfType(Of Label).Select(Function(l) l.Text))
                Assert.Empty(AllControls(bar).OfType(Of LinkLabel))
            End Sub)
    End Sub

    ''' <summary>Opens a table for writing while the program has it open (Mono checks sharing within a process).</summary>
    Private Shared Function Open(file As String, mode As FileMode) As FileStream
        Return New FileStream(file, mode, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete)
    End Function

    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each d In AllControls(c)
                Yield d
            Next
        Next
    End Function

End Class
