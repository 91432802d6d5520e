' Tests the bottom tabs and the symbol panel on the UI thread that StartTests shares among all
' tests. WithMain sets the command line to the temporary folder, makes the main window, checks the
' chosen DEBUG items before it is shown, waits for the project to open and then gives the test
' body a lookup of controls by name. Each test keeps what it read in locals and asserts after
' OnUiThread returns, so the assertions run on the test thread. Row turns one ListView item into
' its column texts.
Imports System.IO

''' <summary>The bottom tabs, present as their DEBUG checks say, show the project's data; the symbol
''' panel shows a function's articles and their details.</summary>
Public Class TabsTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()
    ''' <summary>
    ''' All five items are cleared after every test, whichever ones it checked.
    ''' </summary>
    Private Shared ReadOnly DebugTabs As String() = {"_miDebugProperties", "_miDebugDevices", "_miDebugArticles", "_miDebugDatabase", "_miDebugForms"}

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.ReadArguments({})
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Makes FrmMain (UI thread, beta notice answered) with the given DEBUG items checked as
    ''' RestoreMenu checks them, opens the project in _dir and runs body once it is shown; the checks are
    ''' cleared again before closing, so the saved config keeps none.</summary>
    Private Sub WithMain(checks As String(), body As Action(Of Func(Of String, Control)))
        ' This is set before the window is made so that it opens _dir; Dispose sets it back to
        ' empty for later tests.
        Program.ReadArguments({_dir})
        StartTests.OnUiThread(
            Sub()
                Using main = StartTests.NewMainWindow()
                    Dim menu = DirectCast(main.Controls.Find("_menu", True).Single(), MenuStrip)
                    Dim debug = DirectCast(menu.Items.Cast(Of ToolStripItem).Single(Function(i) i.Name = "DEBUGmenu"), ToolStripMenuItem)
                    Dim item = Function(name As String) DirectCast(debug.DropDownItems(name), ToolStripMenuItem)
                    Try
                        ' Checks are set before Show, in the same state RestoreMenu would leave
                        ' them in, so the tabs are chosen as the window first shows.
                        For Each c In checks
                            item(c).Checked = True
                        Next
                        main.Show()
                        ' A title containing a dash means the project has been opened; the result
                        ' is not checked, and after 30 seconds the body runs anyway.
                        StartTests.Pump(30, Function() main.Text.Contains(" - "))
                        ' One more pass lets messages posted while the project was loading run
                        ' before the controls are read.
                        Application.DoEvents()
                        ' Find searches all child controls, and Single throws when a name is
                        ' missing or appears twice.
                        body(Function(name) main.Controls.Find(name, True).Single())
                    Finally
                        ' This runs even when the body throws, so the saved config keeps no DEBUG
                        ' check.
                        For Each c In DebugTabs
                            item(c).Checked = False
                        Next
                        main.Close()
                    End Try
                End Using
            End Sub)
    End Sub

    Private Shared Function Row(lv As Control, text As String) As String()
        ' First throws when no item starts with the text; StartsWith matches a prefix, so the
        ' first item whose text begins with it wins.
        Dim item = DirectCast(lv, ListView).Items.Cast(Of ListViewItem).First(Function(i) i.Text.StartsWith(text))
        ' The first element is the item's own text, so index 2 is the third column.
        Return item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()
    End Function

    <Fact>
    Public Sub DevicesTabListsK1WithPagesAndPartNumber()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        Dim tabs As String() = Nothing, k1 As String() = Nothing
        WithMain({"_miDebugDevices"},
                 Sub(find)
                     Dim tc = DirectCast(find("_bottomTabs"), TabControl)
                     tabs = tc.TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray()
                     k1 = Row(find("_lvDevices"), "-K1")
                 End Sub)
        ' Only the Devices item was checked, so it must be the only tab.
        Assert.Equal({"Devices"}, tabs)
        ' The third column holds the pages where -K1 appears, and the fourth holds its part
        ' number.
        Assert.Equal("1, 2", k1(2))
        Assert.Equal("PN-001", k1(3))
    End Sub

    <Fact>
    Public Sub ArticlesTabListsPartNumberAndDescription()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        Dim art As String() = Nothing
        WithMain({"_miDebugArticles"}, Sub(find) art = Row(find("_lvArticles"), "PN-001"))
        Assert.Contains("Contactor 3P 24V", art)
    End Sub

    <Fact>
    Public Sub DatabaseTabListsTablesAndARecordsProperties()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        Dim tables As List(Of String) = Nothing, desc As String() = Nothing
        WithMain({"_miDebugDatabase"},
                 Sub(find)
                     Dim cb = DirectCast(find("_cbTables"), ComboBox)
                     tables = cb.Items.Cast(Of EdbTable).Select(Function(x) x.Name).ToList()
                     ' Choosing the Article table fills _lvRecords, and its first record is then
                     ' selected.
                     cb.SelectedItem = cb.Items.Cast(Of EdbTable).First(Function(x) x.Name = "Article")
                     DirectCast(find("_lvRecords"), ListView).SelectedIndices.Add(0)
                     ' Pending messages run here so that the selection can fill _lvRecordProps
                     ' before it is read.
                     Application.DoEvents()
                     desc = Row(find("_lvRecordProps"), "22004")
                 End Sub)
        Assert.Contains("Function", tables)
        Assert.Contains("Contactor 3P 24V", desc)
    End Sub

    <Fact>
    Public Sub FormsOnlyProjectOpensOnTheFormsTabAndChoosingAFormShowsIt()
        ' This project has only two Form records and none of the sample's tables.
        Dim db As New EdbWriter(Path.Combine(_dir, "Forms.edb"))
        db.Add("Form", 11, 701, New Props From {{60902, "FRAME1"}})
        db.Add("Form", 11, 702, New Props From {{60902, "FRAME2"}})
        db.Write()
        Dim forms As List(Of String) = Nothing, selected As String = Nothing, shown As Sheet = Nothing
        ' No DEBUG item is checked, yet the Forms tab is expected to be selected.
        WithMain({},
                 Sub(find)
                     selected = DirectCast(find("_bottomTabs"), TabControl).SelectedTab.Text
                     Dim tree = DirectCast(find("_formsPanel").Controls.Find("_tree", True).Single(), TreeView)
                     ' Only top-level nodes are read, and each one must carry a Sheet in its Tag
                     ' or the cast throws.
                     forms = tree.Nodes.Cast(Of TreeNode).Select(Function(n) DirectCast(n.Tag, Sheet).Name).ToList()
                     ' The canvas is read right after the selection changes, so the second form
                     ' must be shown without pumping messages.
                     tree.SelectedNode = tree.Nodes(1)
                     shown = DirectCast(find("_canvas"), UI.PageCanvas).Sheet
                 End Sub)
        Assert.Equal("Forms", selected)
        Assert.Equal({"FRAME1", "FRAME2"}, forms)
        Assert.Equal("FRAME2", shown.Name)
    End Sub

    <Fact>
    Public Sub SymbolPanelListsTheArticleAndItsDetails()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        ' The project is opened directly, not through the main window, and stays open until the
        ' assertions below have run.
        Using project = EplanProject.Open(_dir)
            Dim articles As String() = Nothing, details As List(Of TreeNode) = Nothing
            StartTests.OnUiThread(Sub()
                             Using host As New Form, panel As New UI.SymbolPanel With {.Project = project, .Dock = DockStyle.Fill}
                                 host.Controls.Add(panel)
                                 host.Show()
                                 ' The sample has exactly one device; Single throws otherwise, and
                                 ' its first function is shown.
                                 panel.ShowFunction(project.Devices.Single().Functions.First())
                                 articles = Row(panel.ArticleList, "PN-001")
                                 details = StartTests.Nodes(DirectCast(panel.Controls.Find("_tvDetails", True).Single(), TreeView).Nodes).ToList()
                             End Using
                         End Sub)
            ' The article row is compared column by column: part number, then 1, then description.
            Assert.Equal({"PN-001", "1", "Contactor 3P 24V"}, articles)
            ' Nodes whose Tag is not a DetailNode give Nothing and count as no match.
            Assert.Contains(details, Function(n) TryCast(n.Tag, DetailNode)?.Value = "ACME")
        End Using
    End Sub

End Class
