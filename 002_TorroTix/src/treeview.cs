using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using Microsoft.AnalysisServices;
using VALMEDEX;

namespace TorroTix
{
    /// <summary>
    /// User control that shows analysis servers as a lazily loaded tree. Node Names are built by
    /// joining IDs with the tree's PathSeparator, and every node below level 1 is loaded only when
    /// it is expanded or selected. Example: server "SRV1" gives "SRV1", then "SRV1\Analysis
    /// Service", then "SRV1\Analysis Service\Databases", then "SRV1\Analysis
    /// Service\Databases\&lt;database id&gt;". Split, these become sList[0] server, [1] connection
    /// type, [2] folder, [3] object and [4] sub-folder or session.
    /// </summary>
    public class treeview : UserControl
    {
        /// <summary>
        /// Shared connection field that several methods reassign before they use it. A method that
        /// reads it without assigning it first gets whichever server was touched last.
        /// </summary>
        AMO_Server amocon = null;
        /// <summary>
        /// Holds the detail view most recently raised through tvs. The cancel menu handlers read
        /// the selected row from its list.
        /// </summary>
        Treeview_Properties gtvp = null;
        // Define a delegate for treeview handler selected
        public delegate void TreeviewSelected(object sender, Treeview_Properties key);
        // Define an event based on that delegate
        public event TreeviewSelected tvs;
        /// <summary>
        /// Raised by Addserver with the connected server's name. It is invoked without a null
        /// check, so a handler must be attached before Addserver is called.
        /// </summary>
        public delegate void ServerAdded(string servername);
        public event ServerAdded tvserveradded;
        /// <summary>
        /// Key is Servername/Connectiontype
        /// </summary>
        System.Collections.Generic.SortedList<string, Object> treelevel0 = new System.Collections.Generic.SortedList<string, Object>();
        /// <summary>
        /// Key for Analysis services 
        /// level 1  : key is Servername/Connectiontype/DataBases/AS_Database_Name
        ///          : key is Servername/Connectiontype/Sessions/AS_Session_ID
        /// </summary>
        System.Collections.Generic.SortedList<string, Object> treelevel1 = new System.Collections.Generic.SortedList<string, Object>();
        /// <summary>
        /// Keyed by node Name for level-4 and level-5 nodes. It holds sessions (through
        /// AddTreeLevel3AsGeneral) as well as database and role children (through
        /// AddTreeLevel4AsGeneral) in the same map.
        /// </summary>
        System.Collections.Generic.SortedList<string, Object> treelevel2 = new System.Collections.Generic.SortedList<string, Object>();
        System.Collections.Generic.SortedList<string, Object> treelevel3 = new System.Collections.Generic.SortedList<string, Object>();
        System.Collections.Generic.SortedList<string, Object> treelevel4 = new System.Collections.Generic.SortedList<string, Object>();
        System.Collections.Generic.SortedList<string, Object> treelevel5 = new System.Collections.Generic.SortedList<string, Object>();
        /// <summary>
        /// Connection-type text. It becomes sList[1] and is the only type AddTreeLevel builds nodes
        /// for.
        /// </summary>
        private const string AnalysisService = @"Analysis Service";
        private const string DataBases = @"Databases";
        private const string Traces = @"Traces";
        private const string Roles = @"Roles";
        private const string Assemblies = @"Assemblies";
        private const string Accounts = @"Accounts";
        private const string Cubes = @"Cubes";
        private const string DatabasePermissions = @"Database Permissions";
        private const string DataSources = @"DataSources";
        private const string DataSourcesPermissions = @"DataSources Permissions";
        private const string DataSourceViews = @"DataSourceViews";
        private const string Dimensions = @"Dimensions";
        private const string Atributes = @"Atributes";
        private const string Hierarchies = @"Hierarchies";
        private const string Relations = @"Relations";
        private const string MiningStructures = @"Mining Structures";
        private const string Translations = @"Translations";
        private const string Members = @"Members";
        /// <summary>
        /// The folder shows as "Activities". Every comparison against sList[2] uses this text,
        /// because FullPath is built from node Text.
        /// </summary>
        private const string Sessions = @"Activities";

        System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.TreeView treeView1;
        private System.Windows.Forms.ImageList imageList1;

        /// <summary>
        /// InitializeContextMenu must run second, because its context menu is registered with the
        /// components container that InitializeComponent creates.
        /// </summary>
        public treeview()
        {
            InitializeComponent();
            this.InitializeContextMenu();
        }

        ContextMenuStrip contextMenuStripASActivities;
        ToolStripMenuItem cancelSessionToolStripMenuItem;
        ToolStripMenuItem cancelCommandToolStripMenuItem;
        /// <summary>
        /// Builds the session context menu. Because it lives in components, it is disposed with the
        /// control.
        /// </summary>
        private void InitializeContextMenu()
        {
            this.SuspendLayout();
            // 
            // contextMenuStripASActivities
            // 
            this.contextMenuStripASActivities = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.cancelSessionToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.cancelCommandToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenuStripASActivities.SuspendLayout();
            this.contextMenuStripASActivities.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cancelSessionToolStripMenuItem,
            this.cancelCommandToolStripMenuItem});
            this.contextMenuStripASActivities.Name = "contextMenuStripASActivities";
            this.contextMenuStripASActivities.Size = new System.Drawing.Size(153, 48);
            // 
            // cancelSessionToolStripMenuItem
            // 
            this.cancelSessionToolStripMenuItem.Name = "cancelSessionToolStripMenuItem";
            this.cancelSessionToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.cancelSessionToolStripMenuItem.Text = "Cancel Session";
            this.cancelSessionToolStripMenuItem.Click += new System.EventHandler(this.cancelSessionToolStripMenuItem_Click);
            // 
            // cancelCommandToolStripMenuItem
            // 
            this.cancelCommandToolStripMenuItem.Name = "cancelCommandToolStripMenuItem";
            this.cancelCommandToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.cancelCommandToolStripMenuItem.Text = "Cancel Command";
            this.cancelCommandToolStripMenuItem.Click += new System.EventHandler(this.cancelCommandToolStripMenuItem_Click);
            this.contextMenuStripASActivities.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Cancels the command running on the selected session, identified by its SPID. The session
        /// node and list row stay, because the session itself remains.
        /// </summary>
        private void cancelCommandToolStripMenuItem_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.ListView lw = this.gtvp.winlist;
            string commandString = string.Empty;
            if (lw.SelectedItems.Count == 1)
            {
                // The list item Name equals the session's tree node Name, so spath follows the
                // same layout as sList.
                string[] spath = pathlist(lw.SelectedItems[0].Name);
                // Rebuilds the level-1 key as Addserver builds it.
                amocon = (VALMEDEX.AMO_Server)treelevel0[spath[0] + this.treeView1.PathSeparator + spath[1]];
                // The indexer throws KeyNotFoundException if the row's Name was never registered
                // in treelevel2.
                AMO_Key amok = (AMO_Key)treelevel2[lw.SelectedItems[0].Name];
                if (amok.LevelObject is AMO_SessionData)
                {
                    AMO_SessionData amosd = (AMO_SessionData)amok.LevelObject;
                    // The command is only built when the stored object is session data. Otherwise
                    // nothing is sent.
                    commandString = @"<Cancel xmlns='http://schemas.microsoft.com/analysisservices/2003/engine'>" +
                            @"  <SPID>" + amosd.SESSION_SPID + @"</SPID>" + 
                            @"   <CancelAssociated>true</CancelAssociated>" +
                            @" </Cancel>";
                    if (commandString != string.Empty)
                    {
                        try
                        {
                            // A server-side failure surfaces as an exception from Execute, which
                            // is rethrown below with the original as its inner exception.
                            amocon.amoserver().Execute(commandString);
                        }
                        catch (Exception err)
                        {
                            throw new Exception("Failed to execute command", err);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Cancels the whole session whose ID is the fifth path segment. On success it removes the
        /// session from the map, the tree and the list.
        /// </summary>
        private void cancelSessionToolStripMenuItem_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.ListView lw = this.gtvp.winlist;
            string commandString = string.Empty;
            if (lw.SelectedItems.Count == 1)
            {
                string[] spath = pathlist(lw.SelectedItems[0].Name);
                amocon = (VALMEDEX.AMO_Server)treelevel0[spath[0] + this.treeView1.PathSeparator + spath[1]];
                // The session ID comes from a node Name, so it is XML-escaped before it goes into
                // the command text.
                commandString = @"<Cancel xmlns='http://schemas.microsoft.com/analysisservices/2003/engine'>" +
                        @"  <ConnectionID>" + System.Security.SecurityElement.Escape(spath[4]) + @"</ConnectionID>" +
                        @"   <CancelAssociated>true</CancelAssociated>" +
                        @" </Cancel>";
                if (commandString != string.Empty)
                {
                    try
                    {
                        // Execute runs before any removal. If it throws, the map, tree and list
                        // are left untouched.
                        amocon.amoserver().Execute(commandString);
                        treelevel2.Remove(lw.SelectedItems[0].Name);
                        // Find with true searches every level. Taking [0] assumes the node is
                        // still in the tree.
                        treeView1.Nodes.Find(lw.SelectedItems[0].Name, true)[0].Remove();
                        // Done last, because SelectedItems[0] is read by the two lines above.
                        lw.Items.Remove(lw.SelectedItems[0]);
                    }
                    catch (Exception err)
                    {
                        throw new Exception("Failed to execute command", err);
                    }

                }
            }
        }

        /// <summary>
        /// Adds a server node and one connection-type node beneath it, then connects. Calling it
        /// again with the same server and type does nothing but re-sort the tree.
        /// </summary>
        public void Addserver(string Servername, string connectionType)
        {
            TreeNode sNode = null;
            TreeNode tn = new TreeNode();
            // Maps "." to the machine name, so a local server and its explicit name share one
            // node.
            if (Servername == ".")
            {
                Servername = Environment.MachineName;
            }
            // A server with several connection types keeps a single top-level node.
            if (!treeView1.Nodes.ContainsKey(Servername))
            {
                sNode = new TreeNode();
                sNode.Name = Servername;
                sNode.Text = Servername;
                sNode.SelectedImageKey = "Server.ico";
                sNode.ImageKey = "Server.ico";
                treeView1.Nodes.Add(sNode);
            }
            else
            {
                sNode = treeView1.Nodes[Servername];
            }
            // The child key is the full "Server\Type" path, which is also the treelevel0 key.
            if (!sNode.Nodes.ContainsKey(Servername + this.treeView1.PathSeparator + connectionType))
            {
                AMO_Key amok = null;
                // The node is added before connecting, so it stays in the tree even if the
                // connection below throws.
                AddTreeLevel(connectionType, sNode, Servername + this.treeView1.PathSeparator + connectionType, connectionType, false,amok, "Server_SSAS.ico");
                try
                {
                    if (connectionType == AnalysisService)
                    {
                        // Only Analysis Service creates a connection. For other types amocon keeps
                        // its previous value when the event below is raised.
                        amocon = new AMO_Server();
                        amocon.AMOConnection(Servername);
                        // Guards SortedList.Add, which throws on a duplicate key.
                        if (!treelevel0.ContainsKey(Servername + this.treeView1.PathSeparator + connectionType))
                        {
                            treelevel0.Add(Servername + this.treeView1.PathSeparator + connectionType, amocon);
                        }
                    }
                    // Requires a subscriber, because the event is invoked directly.
                    this.tvserveradded(amocon.ServerName());
                }
                catch (Exception err)
                {
                    throw new Exception("Load treeview", err);
                }
            }
            else
            {
            }
            // Re-sorts all nodes alphabetically by Text, including the newly added server.
            this.treeView1.Sort();
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(treeview));
            this.treeView1 = new System.Windows.Forms.TreeView();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.SuspendLayout();
            // 
            // treeView1
            // 
            this.treeView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.treeView1.ImageKey = "Server.ico";
            this.treeView1.ImageList = this.imageList1;
            this.treeView1.Location = new System.Drawing.Point(0, 0);
            this.treeView1.Name = "treeView1";
            this.treeView1.SelectedImageKey = "Server.ico";
            this.treeView1.Size = new System.Drawing.Size(150, 150);
            this.treeView1.TabIndex = 0;
            this.treeView1.AfterCollapse += new System.Windows.Forms.TreeViewEventHandler(this.treeView1_AfterCollapse);
            this.treeView1.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.treeView1_BeforeExpand);
            this.treeView1.AfterExpand += new System.Windows.Forms.TreeViewEventHandler(this.treeView1_AfterExpand);
            this.treeView1.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView1_AfterSelect);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "Server.ico");
            this.imageList1.Images.SetKeyName(1, "Server_SSAS.ico");
            this.imageList1.Images.SetKeyName(2, "Folderopen.ico");
            this.imageList1.Images.SetKeyName(3, "Folder.ico");
            this.imageList1.Images.SetKeyName(4, "Role.ico");
            this.imageList1.Images.SetKeyName(5, "user.ico");
            this.imageList1.Images.SetKeyName(6, "users.ico");
            this.imageList1.Images.SetKeyName(7, "performance.ico");
            this.imageList1.Images.SetKeyName(8, "Assembly.ico");
            this.imageList1.Images.SetKeyName(9, "ASDatabase.ico");
            this.imageList1.Images.SetKeyName(10, "Activity.ico");
            this.imageList1.Images.SetKeyName(11, "Trace.ico");
            this.imageList1.Images.SetKeyName(12, "Session.ico");
            this.imageList1.Images.SetKeyName(13, "translation.ico");
            this.imageList1.Images.SetKeyName(14, "Cube.ico");
            this.imageList1.Images.SetKeyName(15, "DataSource.ico");
            this.imageList1.Images.SetKeyName(16, "DataSourceview.ico");
            this.imageList1.Images.SetKeyName(17, "Dimension.ico");
            this.imageList1.Images.SetKeyName(18, "MiningModel.ico");
            // 
            // treeview
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.treeView1);
            this.Name = "treeview";
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Adds tree node level
        /// </summary>
        /// <param name="connectionType">Connection Type</param>
        /// <param name="Parent">Parent</param>
        /// <param name="Key">Key of the new tree level</param>
        /// <param name="Text">Text of the new tree level</param>
        /// <param name="Lowestlevel">Is the lowest level</param>
        /// <param name="amoK">AMO Key part of the tree</param>
        private void AddTreeLevel(string connectionType,TreeNode Parent,string Key, string Text, bool Lowestlevel = false, AMO_Key amoK = null, string imagekey = @"Folder.ico")
        {
            // A "Dummy" child means the parent was never loaded or was reset on collapse. Clearing
            // removes every child, not only the dummy.
            if (Parent.Nodes.ContainsKey("Dummy"))
            {
                Parent.Nodes.Clear();
            }
            // A placeholder child makes the new node show an expand glyph. BeforeExpand then
            // replaces it with real children.
            TreeNode Dummy = new TreeNode();
            Dummy.Text = @"Dummy";
            Dummy.Name = @"Dummy";
            // Nodes are built only for Analysis Service. Any other connection type adds nothing.
            if (connectionType == AnalysisService)
            {
                // Existing keys are skipped, so reloading a level keeps the nodes already shown.
                if (!Parent.Nodes.ContainsKey(Key))
                {
                    TreeNode newnode = new TreeNode();
                    newnode.Name = Key;
                    newnode.Text = Text;
                    newnode.ImageKey = imagekey;
                    newnode.SelectedImageKey = imagekey;
                    if (amoK != null)
                    {
                        // Inactive objects are drawn gray. A null key never greys the node.
                        if (!amoK.IsActive)
                        {
                            newnode.ForeColor = System.Drawing.Color.Gray;
                        }
                    }
                    // Lowest-level nodes get no dummy, so they cannot be expanded.
                    if (!Lowestlevel)
                    {
                        newnode.Nodes.Add(Dummy);
                    }
                    Parent.Nodes.Add(newnode);
                }
            }
        }

        /// <summary>
        /// replace or add to the tree lists - this is when a parent node is selected
        /// </summary>
        /// <param name="slist"></param>
        /// <param name="Key"></param>
        /// <param name="lObject"></param>
        private void AddTreeLevelData(System.Collections.Generic.SortedList<string, Object> slist, string Key, Object lObject)
        {
            // Replaces rather than adds, so re-expanding or reselecting a node updates the stored
            // object instead of throwing on a duplicate key.
            if (slist.ContainsKey(Key))
            {
                slist.Remove(Key);
            }
            slist.Add(Key, lObject);
        }
        /// <summary>
        /// StringSplitOptions.None keeps empty segments, so segment positions stay fixed. The
        /// server's name, which holds a backslash for a named instance, is kept whole as the first
        /// segment; any backslash inside a name below it adds an extra segment and shifts the later
        /// indexes.
        /// </summary>
        private string[] pathlist(string path)
        {
            string server = string.Empty;
            foreach (TreeNode sNode in treeView1.Nodes)
            {
                if ((path == sNode.Name || path.StartsWith(sNode.Name + treeView1.PathSeparator)) && sNode.Name.Length > server.Length)
                {
                    server = sNode.Name;
                }
            }
            List<string> sList = new List<string>(path.Substring(server.Length).Split(new string[] { treeView1.PathSeparator }, StringSplitOptions.None));
            sList[0] = server + sList[0];
            return sList.ToArray();
        }
        /// <summary>
        /// To be used add next branch of treeview level 1 for general use
        /// </summary>
        /// <param name="node">This is the parent node</param>
        /// <param name="amok">AMO_Key that was created when it was expanded </param>
        /// <param name="sList">path list</param>
        /// <param name="Lowestlevel">Determines if the next level of the node exists in the tree or not.</param>
        private void AddTreeLevel1AsGeneral(TreeNode node, AMO_Key amok, string[] sList, bool Lowestlevel = false, string imagekey = @"Folder.ico")
        {
            // Adds a level-2 folder without storing its key object.
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + amok.ID, amok.Name, Lowestlevel,amok, imagekey);

        }
        /// <summary>
        /// To be used when server connection is AS : for Addtreelevel2
        /// Level allocation as per : SSMS
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel1ASCon(TreeNode node, string[] sList)
        {
            // node.Name is the "Server\Type" key. The cast assumes the entry is a server
            // connection, which AddTreeLevel1 checks beforehand.
            amocon=(VALMEDEX.AMO_Server)treelevel0[node.Name];
            // One key object is reused for all five folders. This works only because the calls
            // below read ID and Name and keep no reference to it.
            AMO_Key amok = new AMO_Key();
            amok.ID= DataBases;
            amok.Name = DataBases;
            // A folder is marked lowest, and so gets no expand glyph, when the server reports none
            // of that object.
            AddTreeLevel1AsGeneral(node, amok,sList,!(amocon.HasDataBases()));
            amok.ID = Assemblies;
            amok.Name = Assemblies;
            AddTreeLevel1AsGeneral(node,amok, sList, !(amocon.HasAssemblies()));
            amok.ID = Traces;
            amok.Name = Traces;
            AddTreeLevel1AsGeneral(node, amok, sList, !(amocon.HasTraces()),"performance.ico");
            amok.ID = Roles;
            amok.Name = Roles;
            AddTreeLevel1AsGeneral(node, amok, sList, !(amocon.HasRoles()),"Role.ico");
            amok.ID = Sessions;
            amok.Name = Sessions;
            AddTreeLevel1AsGeneral(node, amok, sList, !(amocon.HasSessions()),"Activity.ico");
        }

        /// <summary>
        /// To be used to determine tree server type and calls type specific next branch
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel1(TreeNode node, string[] sList)
        {
            // Nodes whose key is not in treelevel0 get no children.
            if (treelevel0.ContainsKey(node.Name))
            {
                if(treelevel0[node.Name] is VALMEDEX.AMO_Server)
                {
                    //sList[1] is the Connection type - AS looks at the Server that called it.
                    AddTreeLevel1ASCon(node,sList);
                }
            }
        }

        /// <summary>
        /// To be used add next branch of treeview for level 2 : general use
        /// </summary>
        /// <param name="node">This is the parent node</param>
        /// <param name="amok">AMO_Key that was created when it was expanded </param>
        /// <param name="sList">path list</param>
        /// <param name="Lowestlevel">Determines if the next level of the node exists in the tree or not.</param>
        /// <param name="imagekey">imagekey for next level</param>
        private void AddTreeLevel2AsGeneral(TreeNode node, AMO_Key amok, string[] sList, bool Lowestlevel = false, string imagekey = @"Folder.ico")
        {
            // Adds a level-3 object node and records its key object under the same Name. Level-3
            // selection and expansion look the object up by that Name.
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + amok.ID, amok.Name, Lowestlevel, amok, imagekey);
            AddTreeLevelData(treelevel1, node.Name + this.treeView1.PathSeparator + amok.ID, amok); 
        }

        /// <summary>
        /// To be used as server type AS : for Addtreelevel2
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel2AsServer(TreeNode node, string[] sList)
        {
            // The parent of a level-2 folder is the level-1 node, whose Name is the treelevel0
            // key.
            amocon = (VALMEDEX.AMO_Server)treelevel0[node.Parent.Name];
            // sList[2] is the folder Text. Each branch fetches a fresh list from the server on
            // every call.
            if(sList[2] == DataBases)
            {
                System.Collections.Generic.SortedList<string, AMO_Key> amoD=amocon.DataBases();
                foreach(AMO_Key n in amoD.Values)
                {
                    AddTreeLevel2AsGeneral(node,n,sList,false,"ASDatabase.ico");
                }
            }
            else if (sList[2] == Roles)
            {
                System.Collections.Generic.SortedList<string, AMO_Key> amoD = amocon.Roles();
                foreach (AMO_Key n in amoD.Values)
                {
                    AddTreeLevel2AsGeneral(node, n, sList, false, "users.ico");
                }
            }
            else if (sList[2] == Traces)
            {
                System.Collections.Generic.SortedList<string, AMO_Key> amoD = amocon.Traces();
                foreach (AMO_Key n in amoD.Values)
                {
                    // Traces and assemblies are leaves at level 3, so they get no dummy.
                    AddTreeLevel2AsGeneral(node, n, sList, true, "Trace.ico");
                }
            }
            else if (sList[2] == Assemblies)
            {
                System.Collections.Generic.SortedList<string, AMO_Key> amoD = amocon.Assemblies();
                foreach (AMO_Key n in amoD.Values)
                {
                    AddTreeLevel2AsGeneral(node, n, sList, true, "Assembly.ico");
                }
            }
            else if (sList[2] == Sessions)
            {
                // The Activities folder lists users. Their sessions are loaded one level further
                // down.
                System.Collections.Generic.SortedList<string, AMO_Key> amoD = amocon.Users();
                foreach (AMO_Key n in amoD.Values)
                {
                    AddTreeLevel2AsGeneral(node, n, sList, false, "user.ico");
                }
            }
        }
        
        /// <summary>
        /// To be used to determine tree server type and calls type specific next branch
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel2(TreeNode node, string[] sList)
        {
            // The parent Name must be a registered connection. Otherwise nothing is loaded.
            if (treelevel0.ContainsKey(node.Parent.Name))
            {
                if (treelevel0[node.Parent.Name] is VALMEDEX.AMO_Server)
                {
                    AddTreeLevel2AsServer(node, sList);
                }
            }
        }

        /// <summary>
        /// To be used add next branch of treeview level 3 for general use
        /// </summary>
        /// <param name="node">This is the parent node</param>
        /// <param name="amok">AMO_Key that was created when it was expanded </param>
        /// <param name="sList">path list</param>
        /// <param name="Lowestlevel">Determines if the next level of the node exists in the tree or not.</param>
        /// <param name="imagekey">imagekey for next level</param>
        private void AddTreeLevel3AsGeneral(TreeNode node, AMO_Key amok, string[] sList, bool Lowestlevel = false, string imagekey = @"Folder.ico")
        {
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + amok.ID, amok.Name, Lowestlevel,amok,imagekey);
            AddTreeLevelData(treelevel2, node.Name + this.treeView1.PathSeparator + amok.ID, amok);
        }

        /// <summary>
        /// To be used as server type AS for level 3 connections to database
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel3ASDataBase(TreeNode node, string[] sList)
        {
            // Looks up the key by Name, which is built from IDs as it was stored, since the
            // database's Text may differ from its ID.
            AMO_Key amok = (AMO_Key)treelevel1[node.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;

            // Ten fixed sub-folders with no key object, so none are greyed. Each is a leaf when
            // the database has none of that kind.
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + Accounts, Accounts, !amod.HasAccounts());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + Assemblies, Assemblies, !amod.HasAssemblies());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + Cubes, Cubes, !amod.HasCubes());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + Roles, Roles, !amod.HasRoles(),null,@"Role.ico");
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + DatabasePermissions, DatabasePermissions, !amod.HasDatabasePermissions());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + DataSources, DataSources, !amod.HasDataSources());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + DataSourceViews, DataSourceViews, !amod.HasDataSourceViews());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + Dimensions, Dimensions, !amod.HasDimensions());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + MiningStructures, MiningStructures, !amod.HasMiningStructures());
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + Translations, Translations, !amod.HasTranslations());

        }

        /// <summary>
        /// To be used as server type AS for level 3 connections to roles
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel3ASRoles(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Name];
            AMO_Roles amor = (AMO_Roles)amok.LevelObject;
            // A role without a stored role object gets no Members folder.
            if (amor != null)
            {
                AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + Members, Members, !amor.HasMembers());
            }
        }

        /// <summary>
        /// To be used as server type AS for level 3 connections to sessions
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel3ASSessions(TreeNode node, string[] sList)
        {
            // sList[3] is the user segment. It is passed with "/" replaced by "\", because a "\"
            // inside the segment would be split as the path separator. The sessions come from the
            // server the user node is under.
            amocon = (VALMEDEX.AMO_Server)treelevel0[sList[0] + this.treeView1.PathSeparator + sList[1]];
            System.Collections.Generic.SortedList<string, AMO_Key> amoD = amocon.Sessions(sList[3].Replace("/", @"\"));
            foreach(AMO_Key n in amoD.Values)
            {
                AddTreeLevel3AsGeneral(node, n, sList,true,"Session.ico");
            }
        }

        /// <summary>
        /// To be used to determine tree server type and calls type specific next branch
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel3(TreeNode node, string[] sList)
        {
            // Only objects registered at level 2 can be expanded further.
            if (treelevel1.ContainsKey(node.Name))
            {
                if (sList[1] == AnalysisService)
                {
                    if (sList[2] == DataBases)
                    {
                        AddTreeLevel3ASDataBase(node, sList);
                    }
                    else if (sList[2] == Roles)
                    {
                        AddTreeLevel3ASRoles(node, sList);
                    }
                    else if (sList[2] == Sessions)
                    {
                        AddTreeLevel3ASSessions(node, sList);
                    }
                }
            }
        }

        /// <summary>
        /// To be used add next branch of treeview level 4 for general use
        /// </summary>
        /// <param name="node">This is the parent node</param>
        /// <param name="amok">AMO_Key that was created when it was expanded </param>
        /// <param name="sList">path list</param>
        /// <param name="Lowestlevel">Determines if the next level of the node exists in the tree or not.</param>
        /// <param name="imagekey">imagekey for next level</param>
        private void AddTreeLevel4AsGeneral(TreeNode node, AMO_Key amok, string[] sList, bool Lowestlevel = false, string imagekey = @"Folder.ico")
        {
            // Level-5 items go into treelevel2, the same map that holds sessions, keyed by their
            // full Name.
            AddTreeLevel(sList[1], node, node.Name + this.treeView1.PathSeparator + amok.ID, amok.Name, Lowestlevel, amok, imagekey);
            AddTreeLevelData(treelevel2, node.Name + this.treeView1.PathSeparator + amok.ID, amok);
        }

        /// <summary>
        /// To be used as server type AS : for Addtreelevel4
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4AS(TreeNode node, string[] sList)
        {
            // Only database and role objects have level-5 content.
            if (sList[2] == DataBases)
            {
                AddTreeLevel4ASDataBases(node,sList);
            }
            else if (sList[2] == Roles)
            {
                AddTreeLevel4ASRoles(node, sList);
            }
        }

        /// <summary>
        /// To be used as server type AS : level 4 for database
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASDataBases(TreeNode node, string[] sList)
        {
            // sList[4] is the sub-folder Text, compared with the same constants that named it.
            if(sList[4] == Dimensions)
            {
                AddTreeLevel4ASDimensions(node,sList);
            }
            else if (sList[4] == Cubes)
            {
                AddTreeLevel4ASCubes(node, sList);
            }
            else if (sList[4] == DataSources)
            {
                AddTreeLevel4ASDataSources(node, sList);
            }
            else if (sList[4] == DataSourceViews)
            {
                AddTreeLevel4ASDataSourceViews(node, sList);
            }
            else if (sList[4] == Assemblies)
            {
                AddTreeLevel4ASAssemblies(node, sList);
            }
            else if (sList[4] == MiningStructures)
            {
                AddTreeLevel4ASMiningStructures(node, sList);
            }
            else if (sList[4] == Roles)
            {
                AddTreeLevel4ASDatabaseRoles(node, sList);
            }
            else if (sList[4] == Accounts)
            {
                AddTreeLevel4ASAccounts(node, sList);
            }
            else if (sList[4] == Translations)
            {
                AddTreeLevel4ASTranslations(node, sList);
            }
            else if (sList[4] == DatabasePermissions)
            {
                AddTreeLevel4ASDatabasePermissions(node, sList);
            }
        }

        /// <summary>
        /// To be used as server type AS : level 4 for roles
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASRoles(TreeNode node, string[] sList)
        {
            if(sList[4] == Members)
            {
                AddTreeLevel4ASRoleMembers(node,sList);
            }
        }


        /// <summary>
        /// To be used to determine tree server type and calls type specific next branch
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4(TreeNode node, string[] sList)
        {
            // The database or role object is keyed by the level-4 node's parent.
            if (treelevel1.ContainsKey(node.Parent.Name))
            {
                if(sList[1]==AnalysisService)
                {
                    AddTreeLevel4AS(node,sList);
                }
            }
        }

        /// <summary>
        /// To be used as server type AS : level 4 for Dimensions
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASDimensions(TreeNode node, string[] sList)
        {
            // The index below throws if the parent was never registered at level 2. The null check
            // only guards a missing database object.
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.DatabaseDimensions();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "Dimension.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS :level 4 for Cubes
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASCubes(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.Cubes();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "cube.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for DataSources
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASDataSources(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null )
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.DataSources();
                foreach(AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "DataSource.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for DataSourceViews
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASDataSourceViews(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.DataSourceviews();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "DataSourceview.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for Assemblies
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASAssemblies(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.Assemblies();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "Assembly.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for Mining Structures
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASMiningStructures(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.DatabaseMiningStructures();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true,"MiningModel.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for Database Roles
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASDatabaseRoles(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.Roles();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "Role.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for Database Permissions
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASDatabasePermissions(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.DatabasePermissions();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "Role.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for Database Accounts
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASAccounts(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.Accounts();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true,"Folder.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for Database Translations
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASTranslations(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Database amod = (AMO_Database)amok.LevelObject;
            if (amod != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amod.DatabaseTranslations();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList, true, "translation.ico");
                }
            }
        }

        /// <summary>
        /// To be used as server type AS level4 for Role Members
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void AddTreeLevel4ASRoleMembers(TreeNode node, string[] sList)
        {
            AMO_Key amok = (AMO_Key)treelevel1[node.Parent.Name];
            AMO_Roles amor = (AMO_Roles)amok.LevelObject;
            if (amor != null)
            {
                SortedList<string, VALMEDEX.AMO_Key> tslist = amor.Members();
                foreach (AMO_Key n in tslist.Values)
                {
                    AddTreeLevel4AsGeneral(node, n, sList,true,"user.ico");
                }
            }
        }


        /// <summary>
        /// Triggerd when the node is expandable - this triggers loading of the node
        /// </summary>
        /// <param name="sender">treeview</param>
        /// <param name="e">TreeViewCancelEventArgs Details relevant to the tree events</param>
        private void treeView1_BeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            // Loads children on expand only. Collapse work is done in AfterCollapse.
            if (e.Action == TreeViewAction.Expand)
            {
                TreeNode node = e.Node;
                string[] sList;
                sList = pathlist(node.FullPath);
                // Level-0 children are created by Addserver, so there is nothing to load here.
                if (node.Level == 0)
                {
                    
                }
                else if (node.Level == 1)
                {
                    AddTreeLevel1(node, sList);
                }
                else if (node.Level == 2)
                {
                    AddTreeLevel2(node, sList);
                }
                else if (node.Level == 3)
                {
                    AddTreeLevel3(node, sList);
                }
                else if (node.Level == 4)
                {
                    AddTreeLevel4(node, sList);
                }
            }
            else
            {
                
            }
        } 
        /// <summary>
        /// Triggered on Node exapnd sets new opened folder image.
        /// </summary>
        /// <param name="sender">treeview</param>
        /// <param name="e">TreeViewEventArgs Details relevent to the tree events</param>
        private void treeView1_AfterExpand(object sender, TreeViewEventArgs e)
        {
            TreeNode node = e.Node;
            // Only folder nodes switch icon. Nodes with their own icon keep it.
            if(node.ImageKey == @"Folder.ico")
            {
                node.ImageKey = "Folderopen.ico";
                node.SelectedImageKey = "Folderopen.ico";
            }
            
        }

        /// <summary>
        /// Triggered on node collapse : Makes sure that all the nodes have got a assoicated dummy so that they can be expanded at any time.
        /// </summary>
        /// <param name="sender">treeview</param>
        /// <param name="e">TreeViewEventArgs Details relevent to the tree events</param>
        private void treeView1_AfterCollapse(object sender, TreeViewEventArgs e)
        {
            // Resets a collapsed node so the next expand reloads its children from the server.
            if (e.Action == TreeViewAction.Collapse)
            {
                TreeNode node = e.Node;
                // Children are replaced by a single dummy, discarding the loaded nodes and any
                // deeper expansion state.
                if (node.Level >= 1)
                {
                    node.Nodes.Clear();
                    TreeNode Dummy = new TreeNode();
                    Dummy.Text = @"Dummy";
                    Dummy.Name = @"Dummy";
                    node.Nodes.Add(Dummy);
                }
                // Level-0 nodes keep their children, because BeforeExpand cannot rebuild
                // connection nodes.
                if (node.Level < 1)
                {
                    node.Collapse();
                }
                // Restores the closed-folder icon set in AfterExpand.
                if (node.ImageKey == @"Folderopen.ico")
                {
                    node.ImageKey = "Folder.ico";
                    node.SelectedImageKey = "Folder.ico";
                }
            }
        }

        /// <summary>
        /// Builds and raises the detail view for the selected level. Nodes below level 4 raise
        /// nothing.
        /// </summary>
        private void treeView1_AfterSelect(object sender, TreeViewEventArgs e)
        {
            TreeNode node = e.Node;
            string[] sList = pathlist(node.FullPath);
            if(node.Level == 0)
            {
                Treeviewproperties_level_0(node,sList);
            }
            else if (node.Level == 1)
            {
                Treeviewproperties_level_1(node, sList);
            }
            else if (node.Level == 2)
            {
                Treeviewproperties_level_2(node, sList);
            }
            else if (node.Level == 3)
            {
                Treeviewproperties_level_3(node, sList);
            }
            else if (node.Level == 4)
            {
                Treeviewproperties_level_4(node, sList);
            }
        }

        /// <summary>
        /// Used to set 4 detail
        /// </summary>
        /// <param name="node">TreeNode</param>
        /// <returns>Treeview_Properties</returns>
        private Treeview_Properties SetTreeviewProperties_General(TreeNode node) 
        {
            // A new ListView is created for every selection. It shares imageList1 so that item
            // ImageKey values resolve the same way as in the tree.
            Treeview_Properties tvp = new Treeview_Properties();
            tvp.winlist = new System.Windows.Forms.ListView();
            tvp.winlist.StateImageList = this.imageList1;
            tvp.winlist.SmallImageList = this.imageList1;
            tvp.winlist.LargeImageList = this.imageList1;
            tvp.key = node.FullPath;
            tvp.winimagelist = this.imageList1;
            return tvp;
        } 

        /// <summary>
        /// To be used as server type AS for connection to the server
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_0(TreeNode node, string[] sList)
        {
            // The server view lists every registered server, not only the selected one.
            Treeview_Properties tvp = SetTreeviewProperties_General(node);

            tvp.winlist.Columns.Add("Server");
            tvp.winlist.Columns.Add("Serevr Info");
            tvp.imagekey = "Server.ico";
            // Each server is refreshed from the server on every selection of a level-0 node.
            foreach (string s in treelevel0.Keys)
            {
                ListViewItem newnode = new ListViewItem();
                newnode.Name = s;
                newnode.Text = s;
                if (treelevel0[s] is VALMEDEX.AMO_Server)
                {
                    VALMEDEX.AMO_Server amoserver= (VALMEDEX.AMO_Server)treelevel0[s];
                    //This updates all the information held by the server so that its up to date with the server.
                    amoserver.amoserver().Refresh();

                    newnode.ImageKey = @"Server_SSAS.ico";
                    newnode.SubItems.Add(amoserver.ServerInfo());
                    tvp.winlist.Items.Add(newnode);
                }
                // These settings are reapplied on each pass. With no servers registered the list
                // keeps its defaults.
                tvp.winlist.Dock = DockStyle.Fill;
                tvp.winlist.View = System.Windows.Forms.View.List;
                tvp.winlist.AutoResizeColumns(System.Windows.Forms.ColumnHeaderAutoResizeStyle.ColumnContent);
            }
            gtvp = tvp;
            // tvs has no null check, so a handler must be attached before any node is selected.
            this.tvs(this, tvp);
        }

        /// <summary>
        /// To be used as server type AS for connections to level 2 type Service Objects
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_1_AS(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = "Server_SSAS.ico";
            tvp.winlist.Columns.Add("Service Objects");
            
            // Lists the level-2 folders, each with the same icon it has in the tree.
            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                if (sList[2] == DataBases)
                {
                    newnode.ImageKey = "Folder.ico";
                    tvp.winlist.Items.Add(newnode);
                }
                if (sList[2] == Sessions)
                {
                    newnode.ImageKey = "Activity.ico";
                    tvp.winlist.Items.Add(newnode);
                }
                if (sList[2] == Assemblies)
                {
                    newnode.ImageKey = "Folder.ico";
                    tvp.winlist.Items.Add(newnode);
                }
                if (sList[2] == Roles)
                {
                    newnode.ImageKey = "Role.ico";
                    tvp.winlist.Items.Add(newnode);
                }
                if (sList[2] == Traces)
                {
                    newnode.ImageKey = "performance.ico";
                    tvp.winlist.Items.Add(newnode);
                }
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }

        /// <summary>
        /// To be used as server type AS for connections to level 1 type Service Objects
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_1(TreeNode node, string[] sList)
        {
            Treeview_Properties tvp = SetTreeviewProperties_General(node);
            // Loads the folders first when the node is still unloaded, so selecting it works
            // without expanding it.
            if ((node.Nodes.Count == 0) || (node.Nodes[0].Name == "Dummy"))
            {
                AddTreeLevel1(node, sList);
            }
            // If nothing could be loaded, for example for another connection type, no view is
            // raised.
            if ((node.Nodes.Count > 0) && (node.Nodes[0].Name != "Dummy") )
            {
                sList = pathlist(node.Nodes[0].FullPath);
                if (sList[1] == AnalysisService)
                {
                    Treeviewproperties_level_1_AS(node,sList,tvp);
                }
            }
        }

        /// <summary>
        /// To be used as server type AS for connections to to level 2 type Selected passed
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_2(TreeNode node, string[] sList)
        {
            Treeview_Properties tvp = SetTreeviewProperties_General(node);

            // Always reloads. Existing nodes are kept, while their stored key objects are replaced
            // with fresh ones from the server.
            AddTreeLevel2(node, sList);
            if ((node.Nodes.Count > 0) && (node.Nodes[0].Name != "Dummy"))
            {
                sList = pathlist(node.Nodes[0].FullPath);
                if (sList[1] == AnalysisService)
                {
                    Treeviewproperties_level_2_AS(node, sList,tvp);
                }
            }
        }

        /// <summary>
        /// To be used as server type AS for connections to to level 2 type Selected
        /// passed
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_2_AS(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            // Branches on the folder Text in sList[2], taken from the first child's path.
            if (sList[2] == Sessions)
            {
                Treeviewproperties_level_2_AS_Sessions(node, sList, tvp);
            }
            else if (sList[2] == Assemblies)
            {
                Treeviewproperties_level_2_AS_Assembly(node, sList, tvp);
            }
            else if (sList[2] == DataBases)
            {
                Treeviewproperties_level_2_AS_Database(node, sList, tvp);
            }
            else if (sList[2] == Roles)
            {
                Treeviewproperties_level_2_AS_Roles(node, sList, tvp);
            }
            else if (sList[2] == Traces)
            {
                Treeviewproperties_level_2_AS_Traces(node, sList, tvp);
            }
        }


        /// <summary>
        /// To be used as server type AS for connections to to level 3 type Sessions
        /// For top - just a simple list on the main screen
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_2_AS_Sessions(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            // One row per user under Activities.
            tvp.imagekey = "Activity.ico";
            tvp.winlist.Columns.Add("Users");
            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = "user.ico";
                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }


        private void Treeviewproperties_level_2_AS_Assembly(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = "Folder.ico";
            tvp.winlist.Columns.Add("Assembly");
            tvp.winlist.Columns.Add("Description");
            tvp.winlist.Columns.Add("CreatedTimestamp");
            tvp.winlist.Columns.Add("LastSchemaUpdate");


            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = "Assembly.ico";
                // Child Names equal the keys written by AddTreeLevel2AsGeneral, so the lookup
                // matches. Rows whose object is not an AMO Assembly get only the name column.
                AMO_Key amok = (AMO_Key)treelevel1[n.Name];
                if (amok.LevelObject is Microsoft.AnalysisServices.Assembly)
                {
                    AddAssemblySubItems(newnode, (Microsoft.AnalysisServices.Assembly)amok.LevelObject);
                }

                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }

        private void AddAssemblySubItems(ListViewItem newnode, Microsoft.AnalysisServices.Assembly assembly)
        {
            newnode.SubItems.Add(assembly.Description);
            newnode.SubItems.Add(assembly.CreatedTimestamp.ToString());
            newnode.SubItems.Add(assembly.LastSchemaUpdate.ToString());
            // Assemblies that are not loaded are shown red.
            if (assembly.IsLoaded)
            {
                newnode.BackColor = Color.Transparent;
                newnode.ForeColor = Color.Black;
            }
            else
            {
                newnode.BackColor = Color.Red;
                newnode.ForeColor = Color.White;
            }
        }

        private void Treeviewproperties_level_2_AS_Database(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = "Folder.ico";
            tvp.winlist.Columns.Add("Database");
            tvp.winlist.Columns.Add("Description");
            tvp.winlist.Columns.Add("CreatedTimestamp");
            tvp.winlist.Columns.Add("LastSchemaUpdate");
            tvp.winlist.Columns.Add("LastProcessed");
            tvp.winlist.Columns.Add("EstimatedSize");
            tvp.winlist.Columns.Add("ModelType");
            tvp.winlist.Columns.Add("ProcessingPriority");
            tvp.winlist.Columns.Add("ReadWriteMode");
            tvp.winlist.Columns.Add("DbStorageLocation");
            tvp.winlist.Columns.Add("CompatibilityLevel");

            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = "ASDatabase.ico";
                // Same key scheme as for assemblies. Each database row costs one server refresh
                // below.
                AMO_Key amok = (AMO_Key)treelevel1[n.Name];
                if (amok.LevelObject is VALMEDEX.AMO_Database)
                {
                    VALMEDEX.AMO_Database amod = (VALMEDEX.AMO_Database)amok.LevelObject;
                    Database database = amod.amodatabase();
                    //actually get the up to date info
                    database.Refresh();
                    newnode.SubItems.Add(database.Description);
                    newnode.SubItems.Add(database.CreatedTimestamp.ToString());
                    newnode.SubItems.Add(database.LastSchemaUpdate.ToString());
                    newnode.SubItems.Add(database.LastProcessed.ToString());
                    newnode.SubItems.Add(database.EstimatedSize.ToString());
                    newnode.SubItems.Add(database.ModelType.ToString());
                    newnode.SubItems.Add(database.ProcessingPriority.ToString());
                    newnode.SubItems.Add(database.ReadWriteMode.ToString());
                    // A null storage location is shown as "Server Default".
                    if (database.DbStorageLocation == null)
                    {
                        newnode.SubItems.Add("Server Default");
                    }
                    else
                    {
                        newnode.SubItems.Add(database.DbStorageLocation);
                    }
                    newnode.SubItems.Add(database.CompatibilityLevel.ToString());
                    // Green means processed, yellow means partially processed, and any other state
                    // is red.
                    if (database.State == AnalysisState.Processed)
                    {
                        newnode.BackColor = Color.Green;
                        newnode.ForeColor = Color.White;
                    }
                    else if (database.State == AnalysisState.PartiallyProcessed)
                    {
                        newnode.BackColor = Color.Yellow;
                        newnode.ForeColor = Color.Black;
                    }
                    else
                    {
                        newnode.BackColor = Color.Red;
                        newnode.ForeColor = Color.White;
                    }
                }

                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }

        private void Treeviewproperties_level_2_AS_Roles(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = @"Role.ico";
            tvp.winlist.Columns.Add("Role");
            tvp.winlist.Columns.Add("Description");
            tvp.winlist.Columns.Add("CreatedTimestamp");
            tvp.winlist.Columns.Add("LastSchemaUpdate");

            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = @"users.ico";
                AMO_Key amok = (AMO_Key)treelevel1[n.Name];
                if (amok.LevelObject is VALMEDEX.AMO_Roles)
                {
                    VALMEDEX.AMO_Roles amor = (VALMEDEX.AMO_Roles)amok.LevelObject;
                    Microsoft.AnalysisServices.Role ars = amor.amorole;
                    newnode.SubItems.Add(ars.Description);
                    newnode.SubItems.Add(ars.CreatedTimestamp.ToString());
                    newnode.SubItems.Add(ars.LastSchemaUpdate.ToString());

                    // Roles that are not loaded are shown red.
                    if (ars.IsLoaded)
                    {
                        newnode.BackColor = Color.Transparent;
                        newnode.ForeColor = Color.Black;
                    }
                    else
                    {
                        newnode.BackColor = Color.Red;
                        newnode.ForeColor = Color.White;
                    }
                }

                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }

        private void Treeviewproperties_level_2_AS_Traces(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = @"performance.ico";
            tvp.winlist.Columns.Add(@"Trace");
            tvp.winlist.Columns.Add(@"Description");
            tvp.winlist.Columns.Add(@"CreatedTimestamp");
            tvp.winlist.Columns.Add(@"LastSchemaUpdate");
            tvp.winlist.Columns.Add(@"AutoRestart");
            tvp.winlist.Columns.Add(@"IsStarted");
            tvp.winlist.Columns.Add(@"LogFileAppend");
            tvp.winlist.Columns.Add(@"LogFileName");
            tvp.winlist.Columns.Add(@"LogFileRollover");
            tvp.winlist.Columns.Add(@"LogFileSize");
            tvp.winlist.Columns.Add(@"StopTime");

            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = @"Trace.ico";
                AMO_Key amok = (AMO_Key)treelevel1[n.Name];
                if (amok.LevelObject is VALMEDEX.AMO_Traces)
                {
                    VALMEDEX.AMO_Traces amott = (VALMEDEX.AMO_Traces)amok.LevelObject;
                    Microsoft.AnalysisServices.Trace at = amott.amotrace;

                    newnode.SubItems.Add(at.Description);
                    newnode.SubItems.Add(at.CreatedTimestamp.ToString());
                    newnode.SubItems.Add(at.LastSchemaUpdate.ToString());
                    newnode.SubItems.Add(at.AutoRestart.ToString());
                    newnode.SubItems.Add(at.IsStarted.ToString());
                    newnode.SubItems.Add(at.LogFileAppend.ToString());
                    newnode.SubItems.Add(at.LogFileName);
                    newnode.SubItems.Add(at.LogFileRollover.ToString());
                    newnode.SubItems.Add(at.LogFileSize.ToString());
                    newnode.SubItems.Add(at.StopTime.ToString());

                    // Started traces are shown gray on light cyan.
                    if (at.IsStarted)
                    {
                        newnode.ForeColor = Color.Gray;
                        newnode.BackColor = Color.LightCyan;
                    }
                    else
                    {
                        newnode.ForeColor = Color.Black;
                        newnode.BackColor = Color.Transparent;
                    }
                }
                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }
        /// <summary>
        /// To be used as server type AS for connections to to level 3 type Service Objects
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_3(TreeNode node, string[] sList)
        {
            Treeview_Properties tvp = SetTreeviewProperties_General(node);
            // Loads the children first, so the view reflects the server even if the node was never
            // expanded.
            AddTreeLevel3(node, sList);
            sList = pathlist(node.FullPath);
            if (sList[1] == AnalysisService)
            {
                Treeviewproperties_level_3_AS(node, sList,tvp);
            }
        }

        /// <summary>
        /// To be used as server type AS for connections to to level 4 type Selected
        /// passed
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_3_AS(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            if (sList[2] == Sessions)
            {
                Treeviewproperties_level_3_AS_Sessions(node, sList,tvp);
            }
            else if (sList[2] == Assemblies)
            {
                Treeviewproperties_level_3_AS_Assembly(node, sList,tvp);
            }
            else if (sList[2] == DataBases)
            {
                Treeviewproperties_level_3_AS_Database(node, sList,tvp);
            }
            else if (sList[2] == Roles)
            {
                Treeviewproperties_level_3_AS_Roles(node, sList,tvp);
            }
            else if (sList[2] == Traces)
            {
                Treeviewproperties_level_3_AS_Traces(node, sList,tvp);
            }
        }

        /// <summary>
        /// To be used as server type AS for connections to to level 3 type Selected
        /// passed
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_3_AS_Sessions(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = "user.ico";
            tvp.winlist.Columns.Add("SessionID");
            tvp.winlist.Columns.Add("CurrentDatabase");
            tvp.winlist.Columns.Add("StartTime");
            tvp.winlist.Columns.Add("SPID");
            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                AMO_Key amok = null;
                AMO_SessionData amosc = null;
                // Session keys come from AddTreeLevel3ASSessions. Rows without data show only the
                // name.
                if (treelevel2.ContainsKey(n.Name))
                {
                    amok = (AMO_Key)treelevel2[n.Name];
                    if (amok.LevelObject is VALMEDEX.AMO_SessionData)
                    {
                        amosc = (AMO_SessionData)amok.LevelObject;
                    }
                }
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                if (amosc != null)
                {
                    newnode.SubItems.Add(amosc.SESSION_CURRENT_DATABASE);
                    newnode.SubItems.Add(amosc.SESSION_START_TIME.ToString());
                    newnode.SubItems.Add(amosc.SESSION_SPID.ToString());

                    // Active sessions are shown gray on light cyan.
                    if (amok.IsActive)
                    {
                        newnode.ForeColor = Color.Gray;
                        newnode.BackColor = Color.LightCyan;
                    }
                    else
                    {
                        newnode.ForeColor = Color.Black;
                        newnode.BackColor = Color.Transparent;
                    }
                }
                newnode.ImageKey = "Session.ico";
                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }

        private void Treeviewproperties_level_3_AS_Assembly(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            // One row for the selected assembly, raised only when its object is found.
            if (treelevel1.ContainsKey(node.Name))
            {
                AMO_Key amok = (AMO_Key)treelevel1[node.Name];
                if (amok.LevelObject is Microsoft.AnalysisServices.Assembly)
                {
                    Microsoft.AnalysisServices.Assembly assembly = (Microsoft.AnalysisServices.Assembly)amok.LevelObject;
                    tvp.imagekey = "Assembly.ico";
                    tvp.winlist.Columns.Add("Assembly");
                    tvp.winlist.Columns.Add("Description");
                    tvp.winlist.Columns.Add("CreatedTimestamp");
                    tvp.winlist.Columns.Add("LastSchemaUpdate");
                    ListViewItem newnode = new ListViewItem();
                    newnode.Name = assembly.Name;
                    newnode.Text = assembly.Name;
                    newnode.ImageKey = "Assembly.ico";
                    AddAssemblySubItems(newnode, assembly);
                    tvp.winlist.Items.Add(newnode);
                    gtvp = tvp;
                    this.tvs(this, tvp);
                }
            }
        }
        private void Treeviewproperties_level_3_AS_Database(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = "ASDatabase.ico";
            tvp.winlist.Columns.Add("Name");
            tvp.winlist.Columns.Add("Count");
            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                AMO_Key amok = null;
                AMO_Database amod = null;
                {
                    // node.Name is the database key. Each count below fetches the whole collection
                    // just to take its size.
                    if (treelevel1.ContainsKey(node.Name))
                    {
                        amok = (AMO_Key)treelevel1[node.Name];
                        if (amok.LevelObject is VALMEDEX.AMO_Database)
                        {
                            amod = (AMO_Database)amok.LevelObject;
                            // sList[4] is the folder Text, matched against the ten folder
                            // constants.
                            if (sList[4] == Accounts)
                            {
                                newnode.SubItems.Add(amod.Accounts().Count.ToString());
                            }
                            if (sList[4] == Assemblies)
                            {
                                newnode.SubItems.Add(amod.Assemblies().Count.ToString());
                            }
                            if (sList[4] == Cubes)
                            {
                                newnode.SubItems.Add(amod.Cubes().Count.ToString());
                            }
                            if (sList[4] == DatabasePermissions)
                            {
                                newnode.SubItems.Add(amod.DatabasePermissions().Count.ToString());
                            }
                            if (sList[4] == MiningStructures)
                            {
                                newnode.SubItems.Add(amod.DatabaseMiningStructures().Count.ToString());
                            }
                            if (sList[4] == Translations)
                            {
                                newnode.SubItems.Add(amod.DatabaseTranslations().Count.ToString());
                            }
                            if (sList[4] == DataSources)
                            {
                                newnode.SubItems.Add(amod.DataSources().Count.ToString());
                            }
                            if (sList[4] == DataSourceViews)
                            {
                                newnode.SubItems.Add(amod.DataSourceviews().Count.ToString());
                            }
                            if (sList[4] == Roles)
                            {
                                newnode.SubItems.Add(amod.Roles().Count.ToString());
                            }
                            if (sList[4] == Dimensions)
                            {
                                newnode.SubItems.Add(amod.DatabaseDimensions().Count.ToString());
                            }
                        }
                    }
                }
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = "folder.ico";
                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }

        private void Treeviewproperties_level_3_AS_Roles(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            // The role's sub-folders with their counts; Members is the only one.
            tvp.imagekey = "users.ico";
            tvp.winlist.Columns.Add("Name");
            tvp.winlist.Columns.Add("Count");
            AMO_Roles amor = treelevel1.ContainsKey(node.Name) ? ((AMO_Key)treelevel1[node.Name]).LevelObject as AMO_Roles : null;
            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                sList = pathlist(n.FullPath);
                ListViewItem newnode = new ListViewItem();
                if (amor != null && sList[4] == Members)
                {
                    newnode.SubItems.Add(amor.Members().Count.ToString());
                }
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = "folder.ico";
                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }
        private void Treeviewproperties_level_3_AS_Traces(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            // The view is raised only when the trace object is found. Otherwise the previous view
            // stays current.
            if (treelevel1.ContainsKey(node.Name))
            {
                AMO_Key amok = (AMO_Key)treelevel1[node.Name];
                if (amok.LevelObject is VALMEDEX.AMO_Traces)
                {
                    VALMEDEX.AMO_Traces amot = (VALMEDEX.AMO_Traces)amok.LevelObject;
                    tvp.imagekey = "performance.ico";
                    tvp.winlist.Columns.Add(@"Trace");
                    tvp.winlist.Columns.Add(@"Description");
                    tvp.winlist.Columns.Add(@"CreatedTimestamp");
                    tvp.winlist.Columns.Add(@"LastSchemaUpdate");
                    tvp.winlist.Columns.Add(@"AutoRestart");
                    tvp.winlist.Columns.Add(@"IsStarted");
                    tvp.winlist.Columns.Add(@"LogFileAppend");
                    tvp.winlist.Columns.Add(@"LogFileName");
                    tvp.winlist.Columns.Add(@"LogFileRollover");
                    tvp.winlist.Columns.Add(@"LogFileSize");
                    tvp.winlist.Columns.Add(@"StopTime");
                    ListViewItem newnode = new ListViewItem();
                    newnode.Name = amot.amotrace.Name;
                    newnode.Text = amot.amotrace.Name;
                    newnode.ImageKey = @"Trace.ico";

                    newnode.SubItems.Add(amot.amotrace.Description);
                    newnode.SubItems.Add(amot.amotrace.CreatedTimestamp.ToString());
                    newnode.SubItems.Add(amot.amotrace.LastSchemaUpdate.ToString());
                    newnode.SubItems.Add(amot.amotrace.AutoRestart.ToString());
                    newnode.SubItems.Add(amot.amotrace.IsStarted.ToString());
                    newnode.SubItems.Add(amot.amotrace.LogFileAppend.ToString());
                    newnode.SubItems.Add(amot.amotrace.LogFileName);
                    newnode.SubItems.Add(amot.amotrace.LogFileRollover.ToString());
                    newnode.SubItems.Add(amot.amotrace.LogFileSize.ToString());
                    newnode.SubItems.Add(amot.amotrace.StopTime.ToString());

                    if (amot.amotrace.IsStarted)
                    {
                        newnode.ForeColor = Color.Gray;
                        newnode.BackColor = Color.LightCyan;
                    }
                    else
                    {
                        newnode.ForeColor = Color.Black;
                        newnode.BackColor = Color.Transparent;
                    }
                    tvp.winlist.Items.Add(newnode);

                    gtvp = tvp;
                    this.tvs(this, tvp);

                }
            }
        }


        /// <summary>
        /// To be used as server type AS for connections to to level 4 nodes
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_4(TreeNode node, string[] sList)
        {
            Treeview_Properties tvp = SetTreeviewProperties_General(node);

            // Loads level-5 children. Leaves such as sessions have none, so the branch below falls
            // back to the node itself.
            AddTreeLevel4(node, sList);
            if ((node.Nodes.Count > 0) && (node.Nodes[0].Name != "Dummy"))
            {
                sList = pathlist(node.Nodes[0].FullPath);
                if (sList[1] == AnalysisService)
                {
                    Treeviewproperties_level_4_AS(node, sList,tvp);
                }
            }
            else if ((node.Name != "Dummy") && treelevel2.ContainsKey(node.FullPath))
            {
                // Reached for session leaves that are registered in treelevel2.
                sList = pathlist(node.FullPath);
                if (sList[1] == AnalysisService)
                {
                    Treeviewproperties_level_4_AS(node, sList,tvp);
                }

            }

        }

        /// <summary>
        /// To be used as server type AS for connections to to level 4 type Selected
        /// passed
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_4_AS(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            if (sList[2] == Sessions)
            {
                Treeviewproperties_level_4_AS_Sessions(node, sList,tvp);
            }
            else if (sList[2] == Assemblies)
            {
                Treeviewproperties_level_4_AS_Assembly(node, sList,tvp);
            }
            else if (sList[2] == DataBases)
            {
                Treeviewproperties_level_4_AS_Database(node, sList,tvp);
            }
            else if (sList[2] == Roles)
            {
                Treeviewproperties_level_4_AS_Roles(node, sList,tvp);
            }
            else if (sList[2] == Traces)
            {
                Treeviewproperties_level_4_AS_Traces(node, sList,tvp);
            }
        }

        /// <summary>
        /// To be used as server type AS for connections to to level 4 type Selected
        /// passed
        /// </summary>
        /// <param name="node">Full name of the node</param>
        /// <param name="sList">path list</param>
        private void Treeviewproperties_level_4_AS_Sessions(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            tvp.imagekey = "Session.ico";
            tvp.winlist.Columns.Add("SessionID");
            tvp.winlist.Columns.Add("CurrentDatabase");
            tvp.winlist.Columns.Add("StartTime");
            tvp.winlist.Columns.Add("Memory");
            tvp.winlist.Columns.Add("LastCommand");
            tvp.winlist.Columns.Add("SPID");
            
                ListViewItem newnode = new ListViewItem();
                AMO_Key amok = null;
                AMO_SessionData amosc = null;
                // A single row for the selected session, keyed by its Name.
                if (treelevel2.ContainsKey(node.Name))
                {
                    amok = (AMO_Key)treelevel2[node.Name];
                    if (amok.LevelObject is VALMEDEX.AMO_SessionData)
                    {
                        amosc = (AMO_SessionData)amok.LevelObject;
                    }
                }
                newnode.Name = node.Name;
                newnode.Text = node.Text;
                if (amosc!=null)
                {
                    newnode.SubItems.Add(amosc.SESSION_CURRENT_DATABASE);
                    newnode.SubItems.Add(amosc.SESSION_START_TIME.ToString());
                    newnode.SubItems.Add(amosc.SESSION_USED_MEMORY.ToString());
                    newnode.SubItems.Add(amosc.SESSION_LAST_COMMAND);
                    newnode.SubItems.Add(amosc.SESSION_SPID.ToString());
                    if (amok.IsActive)
                    {
                        newnode.ForeColor = Color.Gray;
                    }
                    else
                    {
                        newnode.ForeColor = Color.Black;
                    }
                }
                newnode.ImageKey = "Session.ico";
                tvp.winlist.Items.Add(newnode);
            // Only this view gets the cancel menu, so the cancel handlers always see a session row
            // in gtvp.
            tvp.winlist.ContextMenuStrip = this.contextMenuStripASActivities;
            gtvp = tvp;
            this.tvs(this, tvp);
        }
        private void Treeviewproperties_level_4_AS_Assembly(TreeNode node, string[] sList, Treeview_Properties tvp)
        {

        }
        private void Treeviewproperties_level_4_AS_Database(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            // One row per object in the selected sub-folder, each with its icon in the tree.
            tvp.imagekey = node.ImageKey;
            tvp.winlist.Columns.Add(node.Text);
            foreach (System.Windows.Forms.TreeNode n in node.Nodes)
            {
                ListViewItem newnode = new ListViewItem();
                newnode.Name = n.Name;
                newnode.Text = n.Text;
                newnode.ImageKey = n.ImageKey;
                tvp.winlist.Items.Add(newnode);
            }
            gtvp = tvp;
            this.tvs(this, tvp);
        }

        private void Treeviewproperties_level_4_AS_Roles(TreeNode node, string[] sList, Treeview_Properties tvp)
        {
            // A role's Members folder lists its members as a database sub-folder lists its objects.
            Treeviewproperties_level_4_AS_Database(node, sList, tvp);
        }
        private void Treeviewproperties_level_4_AS_Traces(TreeNode node, string[] sList, Treeview_Properties tvp)
        {

        }

        /// <summary>
        /// Disposes the container, which also releases the image list and the context menu.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }

}
