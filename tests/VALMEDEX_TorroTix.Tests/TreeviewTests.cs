/*
 * Drives the treeview user control through its inner TreeView. Servers are added with Addserver,
 * nodes are expanded level by level with Open and selected with Select, and the details raised
 * through tvs are captured. Node names hold full paths, so Node can find a single node by its path
 * anywhere in the tree. The tvs handler moves each raised ListView into a host form and creates
 * its window, so selections and context-menu commands on it behave as they would on screen. The
 * cancel tests connect extra clients to check that cancelling changes the server as well as the
 * tree and the list.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using TorroTix;
using VALMEDEX;
using Xunit;

namespace TorroTix.Tests
{
    public class TreeviewTests
    {
        /// <summary>
        /// Path of a server's Analysis Service node: the server name and the node text joined by a
        /// backslash.
        /// </summary>
        private const string Root = @"localhost\Analysis Service";
        /// <summary>
        /// xUnit creates a new instance for each test, so each test starts with an empty control
        /// and an empty host.
        /// </summary>
        private readonly treeview control = new treeview();
        private readonly Form host = new Form();
        private readonly TreeView tree;
        /// <summary>
        /// Details from the last tvs event. Select clears this first, so a selection that raises
        /// nothing returns null.
        /// </summary>
        private Treeview_Properties raised;
        /// <summary>
        /// Server name from the last tvserveradded event.
        /// </summary>
        private string added;

        public TreeviewTests()
        {
            // The control must hold exactly one TreeView among its direct children, or Single
            // throws.
            tree = control.Controls.OfType<TreeView>().Single();
            control.tvs += (sender, details) =>
            {
                // Shown as a host shows it: the list's selection needs its window.
                raised = details;
                // Clearing first leaves only the latest list on the host.
                host.Controls.Clear();
                host.Controls.Add(details.winlist);
                // Reading Handle forces the list's window to be created.
                _ = details.winlist.Handle;
            };
            control.tvserveradded += name => added = name;
        }

        private TreeNode Node(string path)
        {
            // Find with true searches every level by node Name, which holds the full path; Single
            // fails the test when no node or several nodes match.
            return tree.Nodes.Find(path, true).Single();
        }

        /// <summary>Expands each node down the path, as a user opens one level after another.</summary>
        private TreeNode Open(string path)
        {
            string[] parts = path.Split('\\');
            TreeNode node = null;
            // Starts at 1 so the server node itself is expanded too. For example,
            // localhost\Analysis Service\Databases expands localhost, then localhost\Analysis
            // Service, then the full path.
            for (int i = 1; i <= parts.Length; i++)
            {
                node = Node(string.Join("\\", parts, 0, i));
                // Expanding lets the control load the level below before the next pass looks up
                // the child.
                node.Expand();
            }
            return node;
        }

        private Treeview_Properties Select(string path)
        {
            raised = null;
            // Setting SelectedNode makes the control raise tvs, and the constructor's handler
            // stores the details in raised.
            tree.SelectedNode = Node(path);
            return raised;
        }

        private static string[] Texts(TreeNode node)
        {
            return node.Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();
        }

        private static string[] Column(Treeview_Properties details, int index)
        {
            // Index 0 is the item's own text; higher indexes are its subitems.
            return details.winlist.Items.Cast<ListViewItem>().Select(i => i.SubItems[index].Text).ToArray();
        }

        [Fact]
        public void AddserverAddsTheServerConnectsAndRaisesTvserveradded()
        {
            control.Addserver("localhost", "Analysis Service");

            Assert.Equal("localhost", added);
            Assert.Equal(new[] { "Analysis Service" }, Texts(Node("localhost")));
            // A freshly added service node holds a single Dummy child, so it shows as expandable
            // before anything is loaded.
            Assert.Equal(new[] { "Dummy" }, Texts(Node(Root)));
        }

        [Fact]
        public void AddserverTakesDotForThisMachineAndFailsWithLoadTreeviewWhenUnreachable()
        {
            control.Addserver(".", "Analysis Service");
            Assert.Equal(Environment.MachineName, added);

            // Addserver wraps the connection error: the outer message is Load treeview and the
            // inner one is AMOConnection.
            Exception error = Assert.Throws<Exception>(() => control.Addserver("nosuchserver", "Analysis Service"));
            Assert.Equal("Load treeview", error.Message);
            Assert.Equal("AMOConnection", error.InnerException.Message);
        }

        [Fact]
        public void ExpandingLoadsEachLevel()
        {
            control.Addserver("localhost", "Analysis Service");

            // Folder order is not asserted here, so the texts are sorted first; the lists below
            // are expected in the order given.
            Assert.Equal(new[] { "Activities", "Assemblies", "Databases", "Roles", "Traces" }, Texts(Open(Root)).OrderBy(t => t));
            Assert.Equal(new[] { "Inventory", "Sales" }, Texts(Open(Root + @"\Databases")));
            Assert.Equal(new[] { "ExcelFunctions", "SpatialHelpers" }, Texts(Open(Root + @"\Assemblies")));
            Assert.Equal(new[] { "FlightRecorder", "QueryAudit" }, Texts(Open(Root + @"\Traces")));
            Assert.Equal(new[] { "Members" }, Texts(Open(Root + @"\Roles\Administrators")));
            Assert.Equal(new[] { @"CONTOSO\admin", @"CONTOSO\ops" }, Texts(Open(Root + @"\Roles\Administrators\Members")));
            Assert.Equal(new[] { "Accounts", "Assemblies", "Cubes", "Database Permissions", "DataSources", "DataSourceViews", "Dimensions", "Mining Structures", "Roles", "Translations" },
                Texts(Open(Root + @"\Databases\Sales")));
            Assert.Equal(new[] { "Customer", "Date" }, Texts(Open(Root + @"\Databases\Sales\Dimensions")));
            Assert.Equal(new[] { "Sales DW", "Staging" }, Texts(Open(Root + @"\Databases\Sales\DataSources")));
            // Users show with a forward slash, as in the server's Users keys; the user with two
            // sessions has two child nodes.
            Assert.Contains("CONTOSO/bob", Texts(Open(Root + @"\Activities")));
            Assert.Equal(2, Open(Root + @"\Activities\CONTOSO/bob").Nodes.Count);
        }

        [Fact]
        public void ANamedInstanceLoadsItsFolders()
        {
            string dir = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ssas");
            // Copies localhost.xml to localhost\TABULAR.xml in the ssas folder beside the test
            // binaries, so the named instance lists the same databases as localhost.
            System.IO.File.Copy(System.IO.Path.Combine(dir, "localhost.xml"), System.IO.Path.Combine(dir, @"localhost\TABULAR.xml"), true);
            control.Addserver(@"localhost\TABULAR", "Analysis Service");

            // Open cannot be used here, because it splits at every backslash and this server name
            // contains one; each level is expanded by hand instead.
            Node(@"localhost\TABULAR\Analysis Service").Expand();
            TreeNode databases = Node(@"localhost\TABULAR\Analysis Service\Databases");
            databases.Expand();

            Assert.Equal(new[] { "Inventory", "Sales" }, Texts(databases));
        }

        [Fact]
        public void TheDatabasePermissionsFolderListsTheDatabasesPermissions()
        {
            control.Addserver("localhost", "Analysis Service");

            Assert.Equal(new[] { "DatabasePermission" }, Texts(Open(Root + @"\Databases\Sales\Database Permissions")));
            // The folder's children and the selected folder's first column both show the single
            // permission.
            Assert.Equal(new[] { "DatabasePermission" }, Column(Select(Root + @"\Databases\Sales\Database Permissions"), 0));
        }

        [Fact]
        public void AUsersSessionsComeFromTheServerTheUserIsUnder()
        {
            control.Addserver("localhost", "Analysis Service");
            // Users are loaded from localhost first; the failed add that follows must not change
            // which server this user's sessions are read from.
            Open(Root + @"\Activities");
            Assert.Throws<Exception>(() => control.Addserver("nosuchserver", "Analysis Service"));

            Assert.Equal(2, Open(Root + @"\Activities\CONTOSO/bob").Nodes.Count);
        }

        [Fact]
        public void AFolderWithNothingInItCannotBeExpanded()
        {
            control.Addserver("localhost", "Analysis Service");

            // Inventory's ID, in the node's Name, is not its name.
            TreeNode inventory = Open(Root + @"\Databases\Inventory_1");

            // Inventory has no cubes, so that folder gets no Dummy and cannot be expanded; its
            // Dimensions folder has content and keeps its Dummy until opened.
            Assert.Empty(inventory.Nodes[Root + @"\Databases\Inventory_1\Cubes"].Nodes);
            Assert.Equal(new[] { "Dummy" }, Texts(inventory.Nodes[Root + @"\Databases\Inventory_1\Dimensions"]));
        }

        [Fact]
        public void CollapsingResetsANodeToOneDummy()
        {
            control.Addserver("localhost", "Analysis Service");
            TreeNode databases = Open(Root + @"\Databases");
            databases.Collapse();

            // A user's collapse, as the framework reports it.
            typeof(TreeView).GetMethod("OnAfterCollapse", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(tree, new object[] { new TreeViewEventArgs(databases, TreeViewAction.Collapse) });

            // After the reset the node holds one Dummy again, and opening it loads the databases
            // afresh.
            Assert.Equal(new[] { "Dummy" }, Texts(databases));
            Assert.Equal(new[] { "Inventory", "Sales" }, Texts(Open(Root + @"\Databases")));
        }

        [Fact]
        public void SelectingANodeRaisesItsDetails()
        {
            control.Addserver("localhost", "Analysis Service");
            // These levels are opened first so that the nodes selected below exist.
            Open(Root + @"\Databases\Sales\Dimensions");
            Open(Root + @"\Roles\Administrators\Members");

            // Selecting the server lists a single row, whose second column holds the server's
            // description.
            Assert.Equal("Analysis Services stand-in 13.0.5026.0", Column(Select("localhost"), 1).Single());
            // One row for each of the five folders under the service node.
            Assert.Equal(5, Select(Root).winlist.Items.Count);

            Treeview_Properties databases = Select(Root + @"\Databases");
            Assert.Equal(new[] { "Inventory", "Sales" }, Column(databases, 0));
            Assert.Equal("Sales analysis", Column(databases, 1)[1]);
            // Inventory's row is yellow and Sales's is green; the assembly rows below are
            // transparent and red.
            Assert.Equal(new[] { System.Drawing.Color.Yellow, System.Drawing.Color.Green }, databases.winlist.Items.Cast<ListViewItem>().Select(i => i.BackColor));
            // Column 9 reads /data/olap for Inventory and Server Default for Sales.
            Assert.Equal(new[] { "/data/olap", "Server Default" }, Column(databases, 9));

            Treeview_Properties assemblies = Select(Root + @"\Assemblies");
            Assert.Equal(new[] { System.Drawing.Color.Transparent, System.Drawing.Color.Red }, assemblies.winlist.Items.Cast<ListViewItem>().Select(i => i.BackColor));
            Assert.Equal(new[] { "True", "False" }, Column(Select(Root + @"\Traces"), 5));
            Assert.Equal(new[] { "Server administrators" }, Column(Select(Root + @"\Roles"), 1));
            Assert.Contains("CONTOSO/alice", Column(Select(Root + @"\Activities"), 0));

            Assert.Equal(new[] { "Spatial helpers" }, Column(Select(Root + @"\Assemblies\SpatialHelpers"), 1));
            Assert.Equal(new[] { "Query audit" }, Column(Select(Root + @"\Traces\QueryAudit"), 1));
            // A role's row shows 2 for Administrators, matching its two members.
            Assert.Equal(new[] { "2" }, Column(Select(Root + @"\Roles\Administrators"), 1));
            Treeview_Properties sales = Select(Root + @"\Databases\Sales");
            // Rows are keyed by the child node's full path, and the second column holds that
            // folder's count: 2 data sources and 2 dimensions.
            Assert.Equal("2", sales.winlist.Items[Root + @"\Databases\Sales\DataSources"].SubItems[1].Text);
            Assert.Equal("2", sales.winlist.Items[Root + @"\Databases\Sales\Dimensions"].SubItems[1].Text);

            Assert.Equal(new[] { "Customer", "Date" }, Column(Select(Root + @"\Databases\Sales\Dimensions"), 0));
            Assert.Equal(new[] { @"CONTOSO\admin", @"CONTOSO\ops" }, Column(Select(Root + @"\Roles\Administrators\Members"), 0));
        }

        [Fact]
        public void SelectingAUserAndASessionListsTheSessions()
        {
            control.Addserver("localhost", "Analysis Service");
            TreeNode bob = Open(Root + @"\Activities\CONTOSO/bob");

            // Selecting the user lists one row per session; the second column is the session's
            // current database.
            Assert.Equal(new[] { "Inventory", "Sales" }, Column(Select(bob.FullPath), 1).OrderBy(d => d));
            Treeview_Properties session = Select(bob.Nodes[0].FullPath);
            // A session's list has six columns and a context menu that carries the cancel-session
            // command.
            Assert.Equal(6, session.winlist.Columns.Count);
            Assert.NotNull(session.winlist.ContextMenuStrip.Items["cancelSessionToolStripMenuItem"]);
        }

        [Fact]
        public void CancelSessionEndsTheSessionAndRemovesItsNodeAndRow()
        {
            AMO_Server other = new AMO_Server();
            other.AMOConnection("localhost");
            AMO_Server watcher = new AMO_Server();
            watcher.AMOConnection("localhost");
            control.Addserver("localhost", "Analysis Service");
            // Same form as the Activities node names: domain and user joined by a forward slash.
            string me = (Environment.UserDomainName + "\\" + Environment.UserName).Replace("\\", "/");
            // The watcher finds the second client's connection ID among this user's sessions; the
            // session node under the user is named by that ID.
            string id = watcher.Sessions(me.Replace("/", "\\")).Values.Select(k => (AMO_SessionData)k.LevelObject).Single(s => s.SESSION_ID == other.amoserver().SessionID).SESSION_CONNECTION_ID;
            Open(Root + @"\Activities\" + me);
            string path = Root + @"\Activities\" + me + @"\" + id;
            ListView list = Select(path).winlist;
            // A row is selected before the menu command runs.
            list.Items[0].Selected = true;

            list.ContextMenuStrip.Items["cancelSessionToolStripMenuItem"].PerformClick();

            // The cancel closes the other client's connection, removes the session node and
            // empties the list.
            Assert.False(other.Isconnected());
            Assert.Empty(tree.Nodes.Find(path, true));
            Assert.Empty(list.Items);
        }

        [Fact]
        public void CancelCommandEndsTheCommandInProgressAndKeepsTheSession()
        {
            AMO_Server server = new AMO_Server();
            server.AMOConnection("localhost");
            control.Addserver("localhost", "Analysis Service");
            TreeNode alice = Open(Root + @"\Activities\CONTOSO/alice");
            // This user's only session has a command in progress before the cancel.
            Assert.True(server.Sessions(@"CONTOSO\alice").Values.Single().IsActive);
            ListView list = Select(alice.Nodes[0].FullPath).winlist;
            list.Items[0].Selected = true;

            list.ContextMenuStrip.Items["cancelCommandToolStripMenuItem"].PerformClick();

            // After the cancel the session is no longer active but still exists, and its row stays
            // in the list.
            Assert.False(server.Sessions(@"CONTOSO\alice").Values.Single().IsActive);
            Assert.Single(list.Items);
        }
    }
}
