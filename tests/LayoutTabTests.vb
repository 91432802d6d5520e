Imports System.IO
Imports System.Reflection
Imports GalriLia.UI

''' <summary>The Layout tab. The sample project gets a layout space "Cabinet" holding an enclosure
''' and, inside it, a part of device -K1 (whose main function 17:201 is on page 1); FrmMain, made as the
''' start makes it, reads the layout in the background into its LayoutPanel.</summary>
Public Class LayoutTabTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.ReadArguments({})
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>A Block box shape from (0,0,0) to <paramref name="hi"/> (as in Layout3DTests).</summary>
    Private Shared Function Box(ParamArray hi As Double()) As Byte()
        Dim b(157 + 2 * 52 - 1) As Byte
        b(0) = 17 : b(1) = 5 : b(2) = 13 : b(3) = 1
        For i = 0 To 2
            BitConverter.GetBytes(hi(i)).CopyTo(b, 161 + 52 + 8 * i)
        Next
        Return b
    End Function

    ''' <summary>Opens the project in FrmMain, waits for the layout tree, shows the Layout tab and runs
    ''' <paramref name="body"/> with the window, the layout tree and the 3D view.</summary>
    Private Sub WithLayoutTab(body As Action(Of FrmMain, TreeView, View3D))
        Dim db = SampleProject.Build(Path.Combine(_dir, "Sample.edb"))
        Dim space = db.Add("Function", 183, 901, New Props From {{36452, "Cabinet"}})
        Dim enc = db.Add("Function", 179, 902, New Props From {{62481, space},
            {60009, db.Add("Block", 161, 1, New Props From {{62491, Box(600, 400, 2000)}})}})
        db.Add("Function", 180, 903, New Props From {{62481, enc}, {62482, {100.0, 50, 1000}},
            {60009, db.Add("Block", 161, 2, New Props From {{62491, Box(45, 80, 90)}})}, {20012, ""}, {20013, "K"}, {20014, "1"}})
        db.Write()
        Program.ReadArguments({_dir})
        StartTests.OnUiThread(
            Sub()
                Using main = StartTests.NewMainWindow()
                    main.Show()
                    Dim tree = main.Controls.Find("_layoutPanel", True).Single().Controls.OfType(Of TreeView).Single()
                    StartTests.Pump(30, Function() tree.Nodes.Count > 0)
                    Dim tabs = DirectCast(main.Controls.Find("_navTabs", True).Single(), TabControl)
                    tabs.SelectedTab = DirectCast(main.Controls.Find("_tpLayout", True).Single(), TabPage)
                    StartTests.Pump(0.2)
                    body(main, tree, DirectCast(main.Controls.Find("_view3D", True).Single(), View3D))
                    main.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub TreeListsTheSpaceWithItsPartsAndTheViewShowsIt()
        Dim texts As New List(Of String), shown As LayoutSpace = Nothing, listed As Object = Nothing
        WithLayoutTab(Sub(main, tree, view)
                          Dim n = tree.Nodes(0)
                          texts.AddRange({n.Text, n.Nodes(0).Text, n.Nodes(0).Nodes(0).Text})
                          listed = n.Tag : shown = view.Space
                      End Sub)
        Assert.Equal({"Cabinet", "Enclosure", "K1  (Device)"}, texts)
        Assert.Same(listed, shown)
    End Sub

    <Fact>
    Public Sub UncheckedPartIsNotShownWithWhatItHolds()
        Dim enclosure As Part3D = Nothing, k1 As Part3D = Nothing
        WithLayoutTab(Sub(main, tree, view)
                          Dim n = tree.Nodes(0).Nodes(0)
                          enclosure = DirectCast(n.Tag, Part3D) : k1 = DirectCast(n.Nodes(0).Tag, Part3D)
                          Assert.True(k1.IsShown)
                          n.Checked = False
                      End Sub)
        Assert.False(enclosure.IsShown)
        Assert.False(k1.IsShown)
    End Sub

    <Fact>
    Public Sub PartActivatedInTheViewShowsThePageOfItsFunction()
        Dim page As String = Nothing, fn As EdbRecord = Nothing
        WithLayoutTab(Sub(main, tree, view)
                          ' chosen in the tree, double-clicked in the view
                          tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(0)
                          GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(
                              view, {New MouseEventArgs(MouseButtons.Left, 2, 10, 10, 0)})
                          Dim canvas = DirectCast(main.Controls.Find("_canvas", True).Single(), PageCanvas)
                          page = canvas.Sheet?.Name : fn = canvas.SelectedFunction
                      End Sub)
        Assert.Equal("1", page)
        Assert.Equal(201, fn?.Id)
    End Sub
End Class
