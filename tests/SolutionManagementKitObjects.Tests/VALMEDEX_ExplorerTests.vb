' The stand-in server's session table is shared by every test of the run.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class VALMEDEX_ExplorerTests
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each fact, so every test gets its own
    ''' explorer and empty tree. The split container and tree are found by type, and Single fails
    ''' construction unless the control holds exactly one of each.
    ''' </summary>
    Private ReadOnly oExplorer As New VALMEDEX_Explorer
    Private ReadOnly oSplit As SplitContainer = oExplorer.Controls.OfType(Of SplitContainer)().Single()
    Private ReadOnly oTree As TreeView = oSplit.Panel1.Controls.OfType(Of TreeView)().Single()

    ''' <summary>
    ''' Adds a server with the control's own menu item "Add Server", typing the name into the InputBox
    ''' and closing the message box that reports a failure.
    ''' </summary>
    Private Sub AddServer(ByVal ServerName As String)
        ' The InputBox and the message box are modal, so the menu click does not return until they
        ' close. The timer raises Tick on the UI thread, so it keeps ticking inside their message
        ' loop and answers them every 50 ms.
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    ' OpenForms is copied first because clicking OK closes a form,
                                    ' which would change the collection while it is enumerated.
                                    For Each oForm As Form In New ArrayList(Application.OpenForms)
                                        Dim oText As TextBox = oForm.Controls.OfType(Of TextBox)().FirstOrDefault()
                                        ' Only a form with a button captioned OK is answered. A
                                        ' text box, where present, gets the name before the click,
                                        ' so one tick handles both the InputBox (text box and OK)
                                        ' and the message box (OK alone).
                                        Dim oOK As Button = oForm.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "OK")
                                        If oOK IsNot Nothing Then
                                            If oText IsNot Nothing Then oText.Text = ServerName
                                            oOK.PerformClick()
                                        End If
                                    Next
                                End Sub
        ' The timer must already be running when the modal dialog opens, since nothing else runs
        ' the test's code until it closes.
        oTimer.Start()
        ' A click on the menu item, as the menu reports it.
        Dim oMenu As ContextMenuStrip = oTree.ContextMenuStrip
        ' ToolStrip.OnItemClicked is protected, so it is called by reflection to raise ItemClicked
        ' for the item keyed "AddServer" without showing the menu.
        GetType(ToolStrip).GetMethod("OnItemClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oMenu, {New ToolStripItemClickedEventArgs(oMenu.Items("AddServer"))})
        ' The timer stops only after the handler has returned and its dialogs are closed, so it
        ' cannot answer dialogs of a later step.
        oTimer.Stop()
    End Sub

    ''' <summary>
    ''' Expands each node down the path of node texts, as a user opens one level after another.
    ''' </summary>
    Private Function Open(ByVal ParamArray Path() As String) As TreeNode
        ' Each step searches only the children of the node opened before it, starting from the
        ' roots.
        Dim oNodes As TreeNodeCollection = oTree.Nodes
        Dim oNode As TreeNode = Nothing
        For Each sText As String In Path
            ' Single throws when no child or several carry the text, so a missing or duplicated
            ' node fails the test here. Expanding before descending lets the explorer fill the
            ' children the next step looks for. For example, ("localhost", "Databases", "Sales")
            ' opens three levels and returns Sales.
            oNode = oNodes.Cast(Of TreeNode)().Single(Function(n) n.Text = sText)
            oNode.Expand()
            oNodes = oNode.Nodes
        Next
        ' An empty path returns Nothing.
        Return oNode
    End Function

    ''' <summary>
    ''' Selects the node and returns the property page that the tab shows.
    ''' </summary>
    Private Function Page(ByVal oNode As TreeNode) As ListView
        ' Setting SelectedNode raises the tree's selection events, which the explorer answers by
        ' showing the node's page. The first tab's only ListView is returned, or Nothing when the
        ' tab holds none.
        oTree.SelectedNode = oNode
        Return oSplit.Panel2.Controls.OfType(Of TabControl)().Single().TabPages(0).Controls.OfType(Of ListView)().SingleOrDefault()
    End Function

    Private Shared Function Texts(ByVal oNode As TreeNode) As String()
        Return oNode.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    ''' <summary>
    ''' Index 0 is the item's own text, and later indexes are its subitems.
    ''' </summary>
    Private Shared Function Column(ByVal oPage As ListView, ByVal Index As Integer) As String()
        Return oPage.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(Index).Text).ToArray()
    End Function

    <Fact>
    Public Sub AddServerShowsTheServerWithItsFolders()
        AddServer("localhost")

        ' Exactly one root, named after the server, with its four folders in this order.
        Assert.Equal({"localhost"}, oTree.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
        Assert.Equal({"Databases", "Assemblies", "Traces", "Activities"}, Texts(oTree.Nodes(0)))

        ' A node assigned to a server gets its folders, and expanding the server fills them.
        Using oServer As New VALMEDEX_Explorer_Servers(1, "Data Source=localhost")
            oServer.SSAS_Server_Node = New TreeNode("localhost")
            oServer.Expand(0, {"localhost"})
            Assert.Equal({"Sales", "Inventory"}, Texts(oServer.SSAS_Server_Node.Nodes("Databases")))
        End Using
    End Sub

    <Fact>
    Public Sub AServerThatCannotBeReachedAddsNoNodeAndANameAddsOnlyOnce()
        ' A failed connection leaves the tree with no nodes.
        AddServer("nosuchserver")
        Assert.Empty(oTree.Nodes)

        AddServer("localhost")
        ' A second add of the same name leaves one root.
        AddServer("localhost")
        Assert.Single(oTree.Nodes)

        ' The older activities class reports the failure itself.
        Assert.Throws(Of AdomdClient.AdomdException)(Function() New VALMEDEX_Explorer_Server_Activities("Data Source=nosuchserver"))
    End Sub

    <Fact>
    Public Sub ExpandingFillsTheFolders()
        AddServer("localhost")

        ' Each Open walks again from the root, so every folder is expanded along its own path.
        Assert.Equal({"Sales", "Inventory"}, Texts(Open("localhost", "Databases")))
        Assert.Equal({"ExcelFunctions", "SpatialHelpers"}, Texts(Open("localhost", "Assemblies")))
        Assert.Equal({"FlightRecorder", "QueryAudit"}, Texts(Open("localhost", "Traces")))
        Assert.Equal({"Users"}, Texts(Open("localhost", "Activities")))
        Assert.Contains("CONTOSO\alice", Texts(Open("localhost", "Activities", "Users")))
        ' Bob's two child nodes match the session count of 2 that his Activities row shows.
        Assert.Equal(2, Open("localhost", "Activities", "Users", "CONTOSO\bob").Nodes.Count)
        Assert.Equal({"DataSource", "DataSourceView", "Dimensions", "Cubes", "MiningSTructure", "Roles", "Assemblies"}, Texts(Open("localhost", "Databases", "Sales")))
    End Sub

    <Fact>
    Public Sub TheDataSourceFolderListsTheDataSourcesAgainOnEachExpansion()
        AddServer("localhost")
        ' The server's own expansion and the Databases folder's each build the database nodes.
        Dim oFolder As TreeNode = Open("localhost", "Databases", "Sales", "DataSource")
        Assert.Equal({"SalesDW", "Staging"}, Texts(oFolder))

        ' Collapsing and expanding again must give the same two sources, not new ones added after
        ' the old.
        oFolder.Collapse()
        oFolder.Expand()
        Assert.Equal({"SalesDW", "Staging"}, Texts(oFolder))
    End Sub

    <Fact>
    Public Sub ADatabaseExpandedAgainAfterACollapseListsItsDataSources()
        AddServer("localhost")
        Dim oSales As TreeNode = Open("localhost", "Databases", "Sales")
        Open("localhost", "Databases", "Sales", "DataSource")

        ' After Sales itself is collapsed and reopened, its DataSource folder still lists both
        ' sources.
        oSales.Collapse()
        oSales.Expand()
        Assert.Equal({"SalesDW", "Staging"}, Texts(Open("localhost", "Databases", "Sales", "DataSource")))
    End Sub

    <Fact>
    Public Sub ADatabaseWhoseIDDiffersFromItsNameShowsItsPageAndDataSources()
        AddServer("localhost")
        ' Inventory keeps the ID Inventory_1.
        Assert.Equal({"Inventory"}, Column(Page(Open("localhost", "Databases", "Inventory")), 0))
        Dim oFolder As TreeNode = Open("localhost", "Databases", "Inventory", "DataSource")
        ' The tree lists the source as InventoryDW while its page's first column reads "Inventory
        ' DW".
        Assert.Equal({"InventoryDW"}, Texts(oFolder))
        Assert.Equal({"Inventory DW"}, Column(Page(oFolder), 0))
    End Sub

    <Fact>
    Public Sub SelectingANodeShowsItsPropertyPage()
        AddServer("localhost")
        Open("localhost", "Activities", "Users")

        Dim oServer As ListView = Page(oTree.Nodes(0))
        ' A double-click with no row selected does nothing.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oServer, {EventArgs.Empty})
        Assert.Equal({"Server", "Session ID", "Product Name", "Server Version", "Server Edition", "DataBases", "Assemblies", "Traces", "CreatedTimestamp", "LastSchemaUpdate", "Minutes Up"}, oServer.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text))
        ' The Session ID cell equals the server node's Name. Only the first eight cells are
        ' compared, and the timestamps and minutes are left unchecked.
        Assert.Equal({"localhost", oTree.Nodes(0).Name, "Analysis Services stand-in", "13.0.5026.0", "Developer", "2", "2", "2"}, oServer.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(8).Select(Function(s) s.Text))

        Dim oDatabases As ListView = Page(Open("localhost", "Databases"))
        Assert.Equal({"Sales", "Inventory"}, Column(oDatabases, 0))
        ' Column 6 holds the state, column 10 the size in its unit and column 11 the unit, as the
        ' size calculator splits them.
        Assert.Equal({"Processed", "PartiallyProcessed"}, Column(oDatabases, 6))
        Assert.Equal({"50", "0.7"}, Column(oDatabases, 10))
        Assert.Equal({"MBytes", "MBytes"}, Column(oDatabases, 11))
        ' Skip(1) drops the first assembly's row, so only the second one's description is checked.
        Assert.Equal({"Spatial helpers"}, Column(Page(Open("localhost", "Assemblies")), 1).Skip(1))
        Assert.Equal({"True", "False"}, Column(Page(Open("localhost", "Traces")), 4))

        Dim oSales As ListView = Page(Open("localhost", "Databases", "Sales"))
        Assert.Equal({"Sales"}, Column(oSales, 0))
        Assert.Equal({"2"}, Column(oSales, 12))
        Dim oDataSources As ListView = Page(Open("localhost", "Databases", "Sales", "DataSource"))
        Assert.Equal({"Sales DW", "Staging"}, Column(oDataSources, 0))
        ' Cells 6 to 8 of the first data source row only.
        Assert.Equal({"SQLNCLI11.1", "localhost", "SalesDW"}, {Column(oDataSources, 6)(0), Column(oDataSources, 7)(0), Column(oDataSources, 8)(0)})
    End Sub

    <Fact>
    Public Sub TheActivitiesPageListsEveryUserAndAUserPageTheirSessions()
        AddServer("localhost")
        Open("localhost", "Activities", "Users")

        Dim oUsers As ListView = Page(Open("localhost", "Activities"))
        ' The Activities page has one row for each node under Users.
        Assert.Equal(oUsers.Items.Count, Texts(Open("localhost", "Activities", "Users")).Length)
        Assert.Contains("CONTOSO\alice", Column(oUsers, 0))
        Assert.Contains("CONTOSO\bob", Column(oUsers, 0))
        ' Items(key) finds rows by Name, so user rows are keyed by the user name.
        Assert.Equal("2", oUsers.Items("CONTOSO\bob").SubItems(1).Text)

        Dim oBob As ListView = Page(Open("localhost", "Activities", "Users", "CONTOSO\bob"))
        Assert.Equal(9, oBob.Columns.Count)
        ' Bob's sessions are sorted before the comparison because their order is not fixed.
        Assert.Equal({"Inventory", "Sales"}, Column(oBob, 5).OrderBy(Function(d) d))
        Assert.Contains("512", Column(oBob, 6))
        ' Two sessions on one connection.
        Assert.NotNull(Page(Open("localhost", "Activities", "Users", "CONTOSO\erin")))

        Page(Open("localhost", "Activities", "Users", "CONTOSO\alice"))
        ' The tab shows the node's full path with backslash separators. The user name brings its
        ' own backslash, so the path shows four.
        Assert.Equal("localhost\Activities\Users\CONTOSO\alice", oSplit.Panel2.Controls.OfType(Of TabControl)().Single().TabPages(0).Text)
    End Sub

    <Fact>
    Public Sub UsersExpandedWhileSelectedStaysOpenWithItsUsers()
        AddServer("localhost")
        ' Users is taken by key and selected before it is expanded.
        Dim oUsers As TreeNode = Open("localhost", "Activities").Nodes("Users")
        Page(oUsers)

        oUsers.Expand()
        ' The node must still belong to the tree, neither removed nor replaced during the
        ' expansion.
        Assert.Same(oTree, oUsers.TreeView)
        Assert.True(oUsers.IsExpanded)
        ' The expansion read each user's sessions afresh.
        Assert.Equal(2, oUsers.Nodes("CONTOSO\bob").Nodes.Count)
    End Sub

    <Fact>
    Public Sub TheExplorersOwnQueriesLeaveNoSessionsOpen()
        Dim sMe As String = Environment.UserDomainName & "\" & Environment.UserName
        AddServer("localhost")
        Dim oUsers As TreeNode = Open("localhost", "Activities", "Users")
        Dim sCount As String = Page(Open("localhost", "Activities")).Items(sMe).SubItems(1).Text
        Dim iNodes As Integer = oUsers.Nodes(sMe).Nodes.Count

        Page(oUsers.Nodes(sMe))
        oUsers.Collapse()
        oUsers.Expand()
        ' After further selections and a re-expansion, the node count and session count are
        ' unchanged, so the explorer's own reads left no extra sessions behind.
        Assert.Equal(iNodes, oUsers.Nodes(sMe).Nodes.Count)
        Assert.Equal(sCount, Page(Open("localhost", "Activities")).Items(sMe).SubItems(1).Text)
    End Sub
End Class
