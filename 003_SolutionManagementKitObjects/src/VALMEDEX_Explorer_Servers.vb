''' <summary>
''' Wraps one Analysis Services server connection for the explorer tree. The constructor connects
''' and builds a server node with Databases, Assemblies, Traces and Activities folders. Expand fills
''' those folders from the server, and PropertiesPage returns a ListView for the node chosen by a
''' level and a path of node keys. Expand at level 1 must run before a database node can expand or
''' show its properties, because that pass stores the database wrappers the deeper levels look up by
''' name. Activities nodes and pages come from a separate users object built from the same
''' connection string, and Dispose disconnects the server.
''' </summary>
Public Class VALMEDEX_Explorer_Servers : Implements IDisposable

    ''' <summary>
    ''' These hold the object wrappers found during expansion, keyed by each wrapper's index, so
    ''' later levels and property pages can reach them. Databases are keyed by name instead, as
    ''' the tree path that looks them up holds node text.
    ''' </summary>
    Private pslDataBases As New SortedList
    Private pslAssemblies As New SortedList
    Private pslTraces As New SortedList
    ''' <summary>
    ''' Root node wrapper for this server. Expand finds the folders under it by key and rebuilds
    ''' their children in place.
    ''' </summary>
    Private pTreeNodeServer As VALMEDEX_Explorer_TreeNode = Nothing
    ''' <summary>
    ''' Holds the constructor's index until a connection succeeds, then the session ID. It becomes
    ''' the server node's key.
    ''' </summary>
    Private pServerIndex As String
    Private pTreeNodeLevel As New TreeNode("Dimensions/Cubes")
    ''' <summary>
    ''' Reused as each folder is built in the constructor, so afterwards it refers to the Activities
    ''' folder.
    ''' </summary>
    Private pTreeNodeFolder As VALMEDEX_Explorer_TreeNode = Nothing
    Private pPropertiesPage As ListView
    Private pPropertiesDataBasesPage As ListView
    Private pPropertiesAssembliesPage As ListView
    Private pPropertiesTracesPage As ListView
    Private pPropertiesActivitiesPage As ListView
    Property SSAS_Server As Microsoft.AnalysisServices.Server
    ''' <summary>
    ''' Built from the same connection string as the server. Its default property supplies the
    ''' Activities node, and ActivitiesProperties supplies the Activities page.
    ''' </summary>
    Private WithEvents pVALMEDEX_Explorer_Server_Activities_Users As VALMEDEX_Explorer_Server_Activities_Users
    ''' <summary>
    ''' Created on the first SetListViewBasics call and only cleared on later calls, so its columns
    ''' and icons are set up once.
    ''' </summary>
    Private pVALMEDEX_Explorer_ListViewGeneric As VALMEDEX_Explorer_ListViewGeneric
    ''' <summary>
    ''' Column layout read from settings in the constructor. The generic list view receives it and
    ''' builds its columns from it.
    ''' </summary>
    Private pSSAS_Server_PropertyPage_Columns As String
    Const InternalLevelID As Integer = 0

    Public Event RefreshedServer(ByVal Sender As Object, ByVal SSAS_Server_PropertyPage As ListView, ByVal SSAS_Server_PropertyPage_Item As ListViewItem)
    ''' <summary>
    ''' Raised by SetListViewBasics after each rebuild of the server page, with that page and its
    ''' item.
    ''' </summary>
    Private Event pRefreshedServer(ByVal SSAS_Server_PropertyPage As ListView, ByVal SSAS_Server_PropertyPage_Item As ListViewItem)

    ReadOnly Property SSAS_Server_Index() As String
        Get
            Return pServerIndex
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the node inside the wrapper, which is the node the tree holds.
    ''' </summary>
    Public Property SSAS_Server_Node() As TreeNode
        Get
            Return pTreeNodeServer.ObjectTreeNode
        End Get
        Set(ByVal value As TreeNode)
            ' Only the Name, Text and ImageIndex of value are passed on. A new wrapper node is
            ' created from them, and the folders move to it from the node it replaces.
            Dim oFolders As New ArrayList(pTreeNodeServer.ObjectTreeNode.Nodes)
            pTreeNodeServer = New VALMEDEX_Explorer_TreeNode(value.Name, value.Text, value.ImageIndex)
            For Each oFolder As TreeNode In oFolders
                oFolder.Remove()
                pTreeNodeServer.ObjectTreeNode.Nodes.Add(oFolder)
            Next

        End Set
    End Property
    ''' <summary>
    ''' A failed Connect raises error 9999 from this constructor, so no object comes back. A server
    ''' that is reached but not connected still gets a full folder tree, marked as not connected.
    ''' </summary>
    Sub New(ByVal Index As Integer, ByVal Connectionstring As String)
        Dim gVALMEDEX_Explorer_Tree As VALMEDEX_Explorer_TreeNode = Nothing

        ' The Integer index is converted to a String here. If the connection succeeds, the session
        ' ID below replaces it as the node key.
        pServerIndex = Index
        SSAS_Server = New Microsoft.AnalysisServices.Server

        Try
            Me.SSAS_Server.Connect(Connectionstring)
        Catch ex As Exception
            ' Re-raises the connection failure as error 9999, keeping the original message.
            ' Construction stops here.
            Err.Raise(9999, Me.ToString, ex.Message)
        End Try
        pSSAS_Server_PropertyPage_Columns = My.Settings.VALMEDEX_Server_PropertyPage_Columns
        If SSAS_Server.Connected Then
            pServerIndex = SSAS_Server.SessionID

            pTreeNodeServer = New VALMEDEX_Explorer_TreeNode(Me.SSAS_Server_Index, Me.SSAS_Server.Name, 2)
            pTreeNodeServer.ObjectTreeNode.ToolTipText = SSAS_Server.ProductName & " " & SSAS_Server.Version

        Else
            ' Image 8 and the "(Not Connected)" suffix set this node apart from a live server's,
            ' which uses image 2.
            pTreeNodeServer = New VALMEDEX_Explorer_TreeNode(SSAS_Server_Index, SSAS_Server.Name & "(Not Connected)", 8)
            pTreeNodeServer.ObjectTreeNode.ToolTipText = "Connection could not be made"
        End If
        'Databases

        pTreeNodeFolder = New VALMEDEX_Explorer_TreeNode("Databases", "Databases", 11)

        ' The placeholder child gives the folder an expand marker before anything is loaded.
        ' Expand at level 1 clears it and adds the real children.
        gVALMEDEX_Explorer_Tree = New VALMEDEX_Explorer_TreeNode("DataBases", "DataBases...", 4)
        pTreeNodeFolder.ObjectTreeNode.Nodes.Add(gVALMEDEX_Explorer_Tree.ObjectTreeNode)

        pTreeNodeServer.ObjectTreeNode.Nodes.Add(pTreeNodeFolder.ObjectTreeNode)

        'Assemblies

        pTreeNodeFolder = New VALMEDEX_Explorer_TreeNode("Assemblies", "Assemblies", 11)

        gVALMEDEX_Explorer_Tree = New VALMEDEX_Explorer_TreeNode("Assemblies", "Assemblies...", 4)
        pTreeNodeFolder.ObjectTreeNode.Nodes.Add(gVALMEDEX_Explorer_Tree.ObjectTreeNode)

        pTreeNodeServer.ObjectTreeNode.Nodes.Add(pTreeNodeFolder.ObjectTreeNode)

        'Traces

        pTreeNodeFolder = New VALMEDEX_Explorer_TreeNode("Traces", "Traces", 11)

        gVALMEDEX_Explorer_Tree = New VALMEDEX_Explorer_TreeNode("Traces", "Traces...", 4)
        pTreeNodeFolder.ObjectTreeNode.Nodes.Add(gVALMEDEX_Explorer_Tree.ObjectTreeNode)

        pTreeNodeServer.ObjectTreeNode.Nodes.Add(pTreeNodeFolder.ObjectTreeNode)

        'Activities

        pTreeNodeFolder = New VALMEDEX_Explorer_TreeNode("Activities", "Activities", 18)
        ' Activities gets no placeholder child. Expand at level 1 adds the node that the users
        ' object returns.
        pTreeNodeServer.ObjectTreeNode.Nodes.Add(pTreeNodeFolder.ObjectTreeNode)

        pVALMEDEX_Explorer_Server_Activities_Users = New VALMEDEX_Explorer_Server_Activities_Users(Connectionstring)

        ' SetListView reads live server properties, so it only runs when a connection was made.
        If SSAS_Server.Connected Then
            SetListView()
        End If
    End Sub
    ''' <summary>
    ''' Builds a fixed nine-column list with a single row describing the server. Counts are read
    ''' from the server's collections at the moment of the call.
    ''' </summary>
    Private Sub SetListView()
        pPropertiesPage = New ListView

        pPropertiesPage.Name = SSAS_Server.Name

        pPropertiesPage.FullRowSelect = True
        pPropertiesPage.View = View.Details

        pPropertiesPage.Columns.Add("1", "Connection ID")
        pPropertiesPage.Columns.Add("2", "Product Name")
        pPropertiesPage.Columns.Add("3", "Server Version")
        pPropertiesPage.Columns.Add("4", "Server Edition")
        pPropertiesPage.Columns.Add("5", "DataBases")
        pPropertiesPage.Columns.Add("6", "Assemblies")
        pPropertiesPage.Columns.Add("7", "Traces")
        pPropertiesPage.Columns.Add("8", "CreatedTimestamp")
        pPropertiesPage.Columns.Add("9", "LastSchemaUpdate")

        Dim gVALMEDEX_Explorer_Server As ListViewItem = New ListViewItem

        gVALMEDEX_Explorer_Server.Text = SSAS_Server.SessionID
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.ProductName)
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.Version.ToString)
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.Edition.ToString)
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.Databases.Count)
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.Assemblies.Count)
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.Traces.Count)
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.CreatedTimestamp)
        gVALMEDEX_Explorer_Server.SubItems.Add(SSAS_Server.LastSchemaUpdate)

        pPropertiesPage.Items.Add(gVALMEDEX_Explorer_Server)

        pPropertiesPage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)

    End Sub
    ''' <summary>
    ''' LevelID is the depth of the node being expanded, and FullPath holds the node keys from the
    ''' server down. Levels 1 and 3 act only when FullPath(0) equals the server ID; level 2 does the
    ''' same for its Activities and Databases cases.
    ''' </summary>
    Sub Expand(ByVal LevelID As Integer, ByVal FullPath() As String)
        Dim gSSAS_DataBase As VALMEDEX_Explorer_DataBases = Nothing
        Dim gSSAS_Assembly As VALMEDEX_Explorer_Assemblies = Nothing
        Dim gSSAS_Trace As VALMEDEX_Explorer_Traces = Nothing

        ' Any level below 1 is treated as level 1, so a call for the server node itself loads its
        ' folders.
        If LevelID < 1 Then LevelID = 1

        ' The path must be at least as long as the level. For example, level 3 needs three
        ' elements or nothing happens.
        If LevelID - 1 < FullPath.Count Then
            Select Case LevelID
                Case 1 'Database Folder / SSAS Server / Assemblies Folder / Traces Folder / VALMEDEX_Activities / DataBases / Assembly / Trace
                    Debug.WriteLine("Expand level" & LevelID)
                    If SSAS_Server.ID = FullPath(0) Then
                        ' Clearing first removes the placeholder, or the children of an earlier
                        ' expansion, so expanding again never duplicates nodes.
                        pTreeNodeServer.ObjectTreeNode.Nodes.Item("DataBases").Nodes.Clear()
                        For Each gSSAS_DataBase1 As Microsoft.AnalysisServices.Database In SSAS_Server.Databases
                            gSSAS_DataBase = New VALMEDEX_Explorer_DataBases(Me.SSAS_Server, gSSAS_DataBase1)
                            pTreeNodeServer.ObjectTreeNode.Nodes.Item("DataBases").Nodes.Add(gSSAS_DataBase.SSAS_DataBase_Node)
                            ' The wrapper whose node the tree shows replaces the one stored
                            ' before, so level 3 and PropertiesPage reach the node in the tree.
                            Me.pslDataBases(gSSAS_DataBase.SSAS_DataBase.Name) = gSSAS_DataBase
                        Next

                        pTreeNodeServer.ObjectTreeNode.Nodes.Item("Assemblies").Nodes.Clear()
                        For Each gSSAS_Assembly1 As Microsoft.AnalysisServices.Assembly In SSAS_Server.Assemblies
                            gSSAS_Assembly = New VALMEDEX_Explorer_Assemblies(Me.SSAS_Server, gSSAS_Assembly1)
                            pTreeNodeServer.ObjectTreeNode.Nodes.Item("Assemblies").Nodes.Add(gSSAS_Assembly.SSAS_Assembly_Node)
                            ' An assembly index that is already stored keeps its first wrapper.
                            ' The tree still gets the new wrapper's node.
                            If Me.pslAssemblies.ContainsKey(gSSAS_Assembly.SSAS_Assembly_Index) = False Then
                                Me.pslAssemblies.Add(gSSAS_Assembly.SSAS_Assembly_Index, gSSAS_Assembly)
                            End If
                        Next

                        pTreeNodeServer.ObjectTreeNode.Nodes.Item("Traces").Nodes.Clear()
                        For Each gSSAS_Trace1 As Microsoft.AnalysisServices.Trace In SSAS_Server.Traces
                            gSSAS_Trace = New VALMEDEX_Explorer_Traces(Me.SSAS_Server, gSSAS_Trace1)
                            pTreeNodeServer.ObjectTreeNode.Nodes.Item("Traces").Nodes.Add(gSSAS_Trace.SSAS_Trace_Node)

                            If Me.pslTraces.ContainsKey(gSSAS_Trace.SSAS_Trace_Index) = False Then
                                Me.pslTraces.Add(gSSAS_Trace.SSAS_Trace_Index, gSSAS_Trace)
                            End If
                        Next
                        'Server Activities
                        pTreeNodeServer.ObjectTreeNode.Nodes.Item("Activities").Nodes.Clear()
                        ' The users object's default property returns the node to place under
                        ' Activities for this level and path.
                        pTreeNodeServer.ObjectTreeNode.Nodes.Item("Activities").Nodes.Add(Me.pVALMEDEX_Explorer_Server_Activities_Users(LevelID, FullPath))
                    Else
                        Exit Sub
                    End If
                Case 2
                    Debug.WriteLine("Expand level" & LevelID)
                    If SSAS_Server.ID = FullPath(0) Then
                        Select Case FullPath(1)
                            Case "Activities"
                                ' icount goes back to 0 when every call ends. This guard therefore
                                ' only stops a call that re-enters Expand while the Users node is
                                ' still being read.
                                If icount > 0 Then
                                    Exit Select
                                End If
                                icount += 1
                                ' Reading the Users node rebuilds its users in place. The node
                                ' stays in the folder, so it stays open while it is expanded.
                                Dim oTreeNodeUsers As TreeNode = Me.pVALMEDEX_Explorer_Server_Activities_Users(LevelID, FullPath)
                            Case "Databases"
                                ' A database expanded again gets back what its collapse cleared.
                                If pslDataBases.ContainsKey(FullPath(2)) = True Then
                                    gSSAS_DataBase = pslDataBases.Item(FullPath(2))
                                    gSSAS_DataBase.Expand(LevelID, FullPath)
                                End If
                            Case Else
                        End Select
                    End If
                ' Expansion at this depth is handed to the database wrapper stored under
                ' FullPath(2). The other folders have nothing to load here.
                Case 3
                    Debug.WriteLine("Expand level" & LevelID)
                    If SSAS_Server.ID = FullPath(0) Then
                        Select Case FullPath(1)
                            Case "Databases"
                                If pslDataBases.ContainsKey(FullPath(2)) = True Then
                                    gSSAS_DataBase = pslDataBases.Item(FullPath(2))
                                    gSSAS_DataBase.Expand(LevelID, FullPath)
                                End If

                            Case "Assemblies"
                            Case "Traces"
                            Case "Activities"

                        End Select

                    End If

                    Debug.WriteLine("Expand level" & LevelID)

                Case Else
                    Debug.WriteLine("Expand level" & LevelID)
            End Select
        End If
        ' Resets the re-entry guard so that the next separate Activities expansion runs.
        icount = 0
    End Sub
    ReadOnly Property SSAS_Server_PropertyPage_Columns() As String
        Get
            Return Me.pSSAS_Server_PropertyPage_Columns
        End Get
    End Property
    ''' <summary>
    ''' This ID is the value Expand compares against FullPath(0), and the generic list view is
    ''' created with it.
    ''' </summary>
    ReadOnly Property SSAS_Server_Path() As String
        Get
            Return SSAS_Server.ID
        End Get
    End Property
    ''' <summary>
    ''' Each read rebuilds the page through SetListViewBasics. Reading this property and then
    ''' SSAS_Server_PropertyPage_Item refreshes the server twice.
    ''' </summary>
    ReadOnly Property SSAS_Server_PropertyPage() As ListView
        Get
            SetListViewBasics()
            Return pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPage
        End Get
    End Property
    ReadOnly Property SSAS_Server_PropertyPage_Item() As ListViewItem
        Get
            SetListViewBasics()
            Return pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPageItem
        End Get
    End Property
    ''' <summary>
    ''' Refreshes the server's loaded objects before any page is built, so counts and states are
    ''' current. A new folder page is created on every call. For example, the path {server,
    ''' "Databases"} at level 1 yields a fresh database list.
    ''' </summary>
    Default Public ReadOnly Property PropertiesPage(ByVal LevelId As Integer, ByVal FullPath() As String) As ListView
        Get
            SSAS_Server.Refresh(True, Microsoft.AnalysisServices.RefreshType.LoadedObjectsOnly)
            Select Case LevelId
                Case 0
                    Return SSAS_Server_PropertyPage
                Case 1
                    ' At level 1 the folder key sits at the same index as the level.
                    Select Case FullPath(LevelId)
                        Case "Databases"
                            SetListViewDataBases(FullPath)
                            Return pPropertiesDataBasesPage
                        Case "Assemblies"
                            SetListViewAssemblies(FullPath)
                            Return pPropertiesAssembliesPage
                        Case "Traces"
                            SetListViewTraces(FullPath)
                            Return pPropertiesTracesPage
                        Case "Activities"
                            SetListViewActivities(LevelId, FullPath)
                            Return pPropertiesActivitiesPage
                        Case Else
                            Return Nothing
                    End Select

                ' For a path such as {server, "Databases", "Sales"}, the database wrapper stored
                ' under "Sales" supplies the page for this level. A name it has not stored falls
                ' through, and the property returns Nothing.
                Case 2 'When there are no folders
                    Select Case FullPath(LevelId - 1)
                        Case "Databases"
                            Dim gSSAS_DataBase As VALMEDEX_Explorer_DataBases = Nothing
                            If pslDataBases.ContainsKey(FullPath(LevelId)) = True Then
                                gSSAS_DataBase = pslDataBases.Item(FullPath(LevelId))
                                Return gSSAS_DataBase(LevelId, FullPath)
                            End If
                        ' Assemblies at this level sets no return value, so the property returns
                        ' Nothing.
                        Case "Assemblies"
                        Case "Activities"
                            SetListViewActivities(LevelId, FullPath)
                            Return pPropertiesActivitiesPage
                        Case Else
                            Return Nothing
                    End Select

                Case 3
                    ' Below level 2 the folder is always read from FullPath(1) and the database
                    ' name from FullPath(2), whatever the level.
                    Select Case FullPath(1)
                        Case "Databases"
                            Dim gSSAS_DataBase As VALMEDEX_Explorer_DataBases = Nothing
                            If pslDataBases.ContainsKey(FullPath(2)) = True Then
                                gSSAS_DataBase = pslDataBases.Item(FullPath(2))
                                Return gSSAS_DataBase(LevelId, FullPath)
                            Else

                            End If
                        Case "Assemblies"
                            Return Nothing
                        Case "Activities"
                            SetListViewActivities(LevelId, FullPath)
                            Return pPropertiesActivitiesPage
                        Case Else
                            Return Nothing
                    End Select

                ' At this depth only Activities has a page. Every other folder returns Nothing.
                Case 4
                    Select Case FullPath(1)
                        Case "Databases"
                            Return Nothing
                        Case "Assemblies"
                            Return Nothing
                        Case "Activities"
                            SetListViewActivities(LevelId, FullPath)
                            Return pPropertiesActivitiesPage
                        Case Else
                            Return Nothing
                    End Select
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Refreshes the server, then fills the shared generic list view with one row for this server,
    ''' and finally raises pRefreshedServer. Icons are kept in a list keyed by integer, and the
    ''' row's image key points into it.
    ''' </summary>
    Private Sub SetListViewBasics()

        SSAS_Server.Refresh(True, Microsoft.AnalysisServices.RefreshType.LoadedObjectsOnly)

        'Keeping all the icons in this procedure reduces maintainence
        Dim pIcon As SortedList(Of Integer, System.Drawing.Icon) = New SortedList(Of Integer, System.Drawing.Icon)

        'Status
        pIcon.Add(0, My.Resources.Connected)

        ' The generic list is created on first use with the server path, the column layout from
        ' settings and the icons. After that it is only emptied, so the same ListView object is
        ' returned every time.
        If IsNothing(pVALMEDEX_Explorer_ListViewGeneric) Then
            pVALMEDEX_Explorer_ListViewGeneric = New VALMEDEX_Explorer_ListViewGeneric(Me.SSAS_Server_Path, Me.SSAS_Server_PropertyPage_Columns, pIcon, True)
        Else
            pVALMEDEX_Explorer_ListViewGeneric.ClearAllItems()
        End If

        SetListviewItems(pIcon)
        RaiseEvent pRefreshedServer(pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPage, pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPageItem)
    End Sub
    ''' <summary>
    ''' Builds or updates the row keyed by the server name, taking one value per column in column
    ''' order. Each column's name supplies the ID that GetColumnData maps to a server property.
    ''' </summary>
    Private Sub SetListviewItems(ByVal oslObject As SortedList(Of Integer, System.Drawing.Icon))
        Dim ipos As Integer = 0
        Dim ItemColumns() As String
        Dim lvtemp As ListViewItem = Nothing

        With pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPage
            ' An existing row is reused rather than added a second time.
            If .Items.ContainsKey(SSAS_Server.Name) = True Then
                lvtemp = .Items(SSAS_Server.Name)
                lvtemp.UseItemStyleForSubItems = True
            End If
            For Each clnHeaderColumn As ColumnHeader In .Columns
                ' Only the text before the first ":" is used as the column ID. For example, a
                ' column named "03:Product" gives "03", which maps to ProductName.
                ItemColumns = Split(clnHeaderColumn.Name, ":")

                ' The first column gives the item's own text. Each later column appends one
                ' sub-item, so the columns and values stay aligned by position.
                If ipos = 0 Then
                    If IsNothing(lvtemp) Then
                        lvtemp = New ListViewItem
                        lvtemp.Name = SSAS_Server.Name
                        lvtemp.Text = GetColumnData(ItemColumns(0)).ToString
                    Else
                        ' For a reused row, its sub-items are cleared so that the later columns
                        ' can append fresh values.
                        lvtemp.SubItems.Clear()
                    End If

                Else
                    If Not IsNothing(lvtemp) Then
                        lvtemp.SubItems.Add(GetColumnData(ItemColumns(0)).ToString)

                    End If
                End If
                ipos += 1
            Next

            If Not IsNothing(lvtemp) Then
                ' The integer 0 becomes the key "0", matching the key under which
                ' SetListViewBasics added the Connected icon.
                lvtemp.ImageKey = 0
                pVALMEDEX_Explorer_ListViewGeneric.AddItem(lvtemp)

            End If
        End With
    End Sub
    ''' <summary>
    ''' Maps a two-digit column ID to a server value. Any other ID returns Nothing.
    ''' </summary>
    Private Function GetColumnData(ByVal ID As String) As Object
        Select Case ID
            Case "01"
                Return SSAS_Server.Name
            Case "02"
                Return SSAS_Server.SessionID
            Case "03"
                Return SSAS_Server.ProductName
            Case "04"
                Return SSAS_Server.Version.ToString
            Case "05"
                Return SSAS_Server.Edition.ToString
            Case "06"
                Return CStr(SSAS_Server.Databases.Count)
            Case "07"
                Return CStr(SSAS_Server.Assemblies.Count)
            Case "08"
                Return CStr(SSAS_Server.Traces.Count)
            Case "09"
                Return SSAS_Server.CreatedTimestamp.ToString
            Case "10"
                Return SSAS_Server.LastSchemaUpdate.ToString
            Case "11"
                ' Counts the minute boundaries crossed since the server's CreatedTimestamp. A
                ' server created at 10:00:30 and read at 11:30:10 gives "90".
                Return CStr(DateDiff(DateInterval.Minute, SSAS_Server.CreatedTimestamp, Now))
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a new ListView with one row per database on the server. The list is named after the
    ''' joined path, such as "server\Databases".
    ''' </summary>
    Private Sub SetListViewDataBases(ByVal FullPath() As String)

        pPropertiesDataBasesPage = New ListView

        pPropertiesDataBasesPage.Name = Join(FullPath, "\")

        pPropertiesDataBasesPage.FullRowSelect = True
        pPropertiesDataBasesPage.View = View.Details

        pPropertiesDataBasesPage.Columns.Add("01", "Name")
        pPropertiesDataBasesPage.Columns.Add("02", "Description")
        pPropertiesDataBasesPage.Columns.Add("03", "CreatedTimestamp")
        pPropertiesDataBasesPage.Columns.Add("04", "LastSchemaUpdate")
        pPropertiesDataBasesPage.Columns.Add("05", "LastProcessed")
        pPropertiesDataBasesPage.Columns.Add("06", "LastUpdate")
        pPropertiesDataBasesPage.Columns.Add("07", "State")
        pPropertiesDataBasesPage.Columns.Add("08", "Collation")
        pPropertiesDataBasesPage.Columns.Add("09", "CompatibilityLevel")
        pPropertiesDataBasesPage.Columns.Add("10", "Language")
        pPropertiesDataBasesPage.Columns.Add("11", "EstimatedSize")
        pPropertiesDataBasesPage.Columns.Add("11", "Size Units")
        pPropertiesDataBasesPage.Columns.Add("12", "DataSources")
        pPropertiesDataBasesPage.Columns.Add("13", "DataSourceViews")
        pPropertiesDataBasesPage.Columns.Add("14", "Dimensions")
        pPropertiesDataBasesPage.Columns.Add("15", "Cubes")
        pPropertiesDataBasesPage.Columns.Add("16", "MiningStructures")
        pPropertiesDataBasesPage.Columns.Add("17", "Roles")
        pPropertiesDataBasesPage.Columns.Add("18", "Assemblies")

        For Each gSSAS_DataBases As Microsoft.AnalysisServices.Database In SSAS_Server.Databases
            Dim gSSAS_DataBases_Item As ListViewItem = New ListViewItem
            Dim gSSAS_DataBases_State_Item As ListViewItem.ListViewSubItem = Nothing

            gSSAS_DataBases_Item.Text = gSSAS_DataBases.Name
            gSSAS_DataBases_Item.Name = gSSAS_DataBases.ID
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.Description)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.CreatedTimestamp)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.LastSchemaUpdate)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.LastProcessed)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.LastUpdate)

            ' Turning off the item style lets the State cell keep its own colors. Setting the
            ' item's colors further down then colors the Name cell only.
            gSSAS_DataBases_Item.UseItemStyleForSubItems = False
            Select Case gSSAS_DataBases.State
                ' Partially processed shows yellow, unprocessed shows transparent and processed
                ' shows light green, all with black text.
                Case Microsoft.AnalysisServices.AnalysisState.PartiallyProcessed
                    gSSAS_DataBases_State_Item = New ListViewItem.ListViewSubItem

                    gSSAS_DataBases_State_Item.BackColor = Color.Yellow
                    gSSAS_DataBases_State_Item.ForeColor = Color.Black
                    gSSAS_DataBases_State_Item.Name = gSSAS_DataBases.State.ToString
                    gSSAS_DataBases_State_Item.Text = gSSAS_DataBases.State.ToString
                Case Microsoft.AnalysisServices.AnalysisState.Unprocessed
                    gSSAS_DataBases_State_Item = New ListViewItem.ListViewSubItem

                    gSSAS_DataBases_State_Item.BackColor = Color.Transparent
                    gSSAS_DataBases_State_Item.ForeColor = Color.Black
                    gSSAS_DataBases_State_Item.Name = gSSAS_DataBases.State.ToString
                    gSSAS_DataBases_State_Item.Text = gSSAS_DataBases.State.ToString
                Case Microsoft.AnalysisServices.AnalysisState.Processed
                    gSSAS_DataBases_State_Item = New ListViewItem.ListViewSubItem

                    gSSAS_DataBases_State_Item.BackColor = Color.LightGreen
                    gSSAS_DataBases_State_Item.ForeColor = Color.Black
                    gSSAS_DataBases_State_Item.Name = gSSAS_DataBases.State.ToString
                    gSSAS_DataBases_State_Item.Text = gSSAS_DataBases.State.ToString
            End Select
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases_State_Item)
            ' An item's fore and back colors belong to its first sub-item, so the Name cell takes
            ' the same colors as State.
            gSSAS_DataBases_Item.ForeColor = gSSAS_DataBases_State_Item.ForeColor
            gSSAS_DataBases_Item.BackColor = gSSAS_DataBases_State_Item.BackColor

            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.Collation.ToString)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.CompatibilityLevel.ToString)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.Language.ToString)
            ' The unit is the largest one whose rounded value is above 0. Math.Round rounds halves
            ' to even, so 512 bytes gives 0.5 KB, which rounds to 0 and stays in bytes, while 600
            ' bytes shows "0.59 KBytes". 1,572,864 bytes is 1.5 MB, which rounds to 2, but only
            ' 0.0015 GB, so it shows "1.5 MBytes".
            If Math.Round(gSSAS_DataBases.EstimatedSize / 1024, 0) > 0 Then
                If Math.Round(gSSAS_DataBases.EstimatedSize / 1024 / 1024, 0) > 0 Then
                    If Math.Round(gSSAS_DataBases.EstimatedSize / 1024 / 1024 / 1024, 0) > 0 Then
                        gSSAS_DataBases_Item.SubItems.Add(Math.Round(gSSAS_DataBases.EstimatedSize / 1024 / 1024 / 1024, 2).ToString)
                        gSSAS_DataBases_Item.SubItems.Add("GBytes")
                    Else
                        gSSAS_DataBases_Item.SubItems.Add(Math.Round(gSSAS_DataBases.EstimatedSize / 1024 / 1024, 2).ToString)
                        gSSAS_DataBases_Item.SubItems.Add("MBytes")
                    End If
                Else
                    gSSAS_DataBases_Item.SubItems.Add(Math.Round(gSSAS_DataBases.EstimatedSize / 1024, 2).ToString)
                    gSSAS_DataBases_Item.SubItems.Add("KBytes")
                End If
            Else
                gSSAS_DataBases_Item.SubItems.Add(Math.Round(gSSAS_DataBases.EstimatedSize, 2).ToString)
                gSSAS_DataBases_Item.SubItems.Add("Bytes")
            End If

            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.DataSources.Count)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.DataSourceViews.Count)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.Dimensions.Count)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.Cubes.Count)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.MiningStructures.Count)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.Roles.Count)
            gSSAS_DataBases_Item.SubItems.Add(gSSAS_DataBases.Assemblies.Count)

            pPropertiesDataBasesPage.Items.Add(gSSAS_DataBases_Item)
        Next
        pPropertiesDataBasesPage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
    End Sub
    ''' <summary>
    ''' Builds a new list of the server's assemblies, named after the joined path. Each row is keyed
    ''' by the assembly ID.
    ''' </summary>
    Private Sub SetListViewAssemblies(ByVal FullPath() As String)
        pPropertiesAssembliesPage = New ListView

        pPropertiesAssembliesPage.Name = Join(FullPath, "\")
        pPropertiesAssembliesPage.FullRowSelect = True
        pPropertiesAssembliesPage.View = View.Details

        pPropertiesAssembliesPage.Columns.Add("01", "Name")
        pPropertiesAssembliesPage.Columns.Add("02", "Description")
        pPropertiesAssembliesPage.Columns.Add("03", "CreatedTimestamp")
        pPropertiesAssembliesPage.Columns.Add("04", "LastSchemaUpdate")

        For Each gSSAS_Assemblies As Microsoft.AnalysisServices.Assembly In SSAS_Server.Assemblies
            Dim gSSAS_Assemblies_Item As ListViewItem = New ListViewItem

            gSSAS_Assemblies_Item.Text = gSSAS_Assemblies.Name
            gSSAS_Assemblies_Item.Name = gSSAS_Assemblies.ID
            gSSAS_Assemblies_Item.SubItems.Add(gSSAS_Assemblies.Description)
            gSSAS_Assemblies_Item.SubItems.Add(gSSAS_Assemblies.CreatedTimestamp)
            gSSAS_Assemblies_Item.SubItems.Add(gSSAS_Assemblies.LastSchemaUpdate)
            pPropertiesAssembliesPage.Items.Add(gSSAS_Assemblies_Item)
        Next

        pPropertiesAssembliesPage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
    End Sub
    ''' <summary>
    ''' Builds a new list of the server's traces, named after the joined path. Rows show the start
    ''' state, restart setting and log file of each trace.
    ''' </summary>
    Private Sub SetListViewTraces(ByVal FullPath() As String)
        pPropertiesTracesPage = New ListView

        pPropertiesTracesPage.Name = Join(FullPath, "\")
        pPropertiesTracesPage.FullRowSelect = True
        pPropertiesTracesPage.View = View.Details

        pPropertiesTracesPage.Columns.Add("01", "Name")
        pPropertiesTracesPage.Columns.Add("02", "Description")
        pPropertiesTracesPage.Columns.Add("03", "CreatedTimestamp")
        pPropertiesTracesPage.Columns.Add("04", "LastSchemaUpdate")
        pPropertiesTracesPage.Columns.Add("05", "Started")
        pPropertiesTracesPage.Columns.Add("06", "AutoReStart")
        pPropertiesTracesPage.Columns.Add("07", "LogFileName")
        pPropertiesTracesPage.Columns.Add("08", "MaxLogFileSize(MB)")

        For Each gSSAS_Traces As Microsoft.AnalysisServices.Trace In SSAS_Server.Traces
            Dim gSSAS_Traces_Item As ListViewItem = New ListViewItem

            gSSAS_Traces_Item.Text = gSSAS_Traces.Name
            gSSAS_Traces_Item.Name = gSSAS_Traces.ID
            gSSAS_Traces_Item.SubItems.Add(gSSAS_Traces.Description)
            gSSAS_Traces_Item.SubItems.Add(gSSAS_Traces.CreatedTimestamp)
            gSSAS_Traces_Item.SubItems.Add(gSSAS_Traces.LastSchemaUpdate)
            gSSAS_Traces_Item.SubItems.Add(gSSAS_Traces.IsStarted.ToString)
            gSSAS_Traces_Item.SubItems.Add(gSSAS_Traces.AutoRestart.ToString)
            gSSAS_Traces_Item.SubItems.Add(gSSAS_Traces.LogFileName)
            ' LogFileSize is added exactly as the trace reports it, with no conversion.
            gSSAS_Traces_Item.SubItems.Add(gSSAS_Traces.LogFileSize)

            pPropertiesTracesPage.Items.Add(gSSAS_Traces_Item)
        Next

        pPropertiesTracesPage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)

    End Sub
    ''' <summary>
    ''' Each call replaces the stored Activities page with the one the users object builds for this
    ''' level and path.
    ''' </summary>
    Private Sub SetListViewActivities(ByVal LevelID As Integer, ByVal FullPath() As String)
        pPropertiesActivitiesPage = pVALMEDEX_Explorer_Server_Activities_Users.ActivitiesProperties(LevelID, FullPath)

    End Sub
#Region " IDisposable Support "

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The server is disconnected only when Dispose is called explicitly, and only if it is
        ' still connected. A second call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If SSAS_Server.Connected Then SSAS_Server.Disconnect()
            End If
        End If
        ' The flag is set even when disposing is False, so a later explicit Dispose no longer
        ' disconnects.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
    ''' <summary>
    ''' Re-entry guard for expanding Activities at level 2. Expand raises it while the Users node is
    ''' read and resets it when each call ends.
    ''' </summary>
    Private icount As Integer = 0

End Class
