''' <summary>
''' A Windows form that browses Analysis Services servers in a tree and shows the selected node's
''' contents as a list in a tab. The constructor builds the icon list and the context menu, then
''' attaches them to the tree and the tab control. The "Add Server" menu item prompts for a name,
''' and AddServer registers a VALMEDEX_Explorer_Servers object and adds its node. On expand or
''' select, each handler climbs from the node to its root, whose Name is the server key. It then
''' passes the node level and the colon-split path to that server. Collapsing a node discards its
''' grandchildren.
''' </summary>
Public  Class VALMEDEX_Explorer

#Region "Private vars"

    ''' <summary>
    ''' Servers keyed by SSAS_Server_Index; the event handlers find a server by its root node's
    ''' Name, so that Name must equal this key.
    ''' </summary>
    Private pslServers As New SortedList(Of String, VALMEDEX_Explorer_Servers)
    ''' <summary>
    ''' The same server objects keyed by the name the user typed, so a second entry with an existing
    ''' name is refused.
    ''' </summary>
    Private pslServerNames As New SortedList(Of String, VALMEDEX_Explorer_Servers)
    ''' <summary>
    ''' Declared WithEvents, so the DoubleClick handler follows whichever ListView is assigned here;
    ''' AfterSelect replaces it on every selection.
    ''' </summary>
    Private WithEvents pListview As ListView = Nothing
    Private WithEvents pImageList As VALMEDEX_Explorer_ImageList
    Private WithEvents pContextMenu As VALMEDEX_Explorer_TreeViewMenu

    ''' <summary>
    ''' AddServer puts the server name in place of {0} with Replace, not String.Format.
    ''' </summary>
    Private Const c_ConnectionString As String = "Provider=MSOLAP;Integrated Security=SSPI;Persist Security Info=False;Data Source={0}"
#End Region
#Region "sub controls"


#End Region
#Region "private constructor"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        LoadImageList()
        ' Both loaders must run before the next lines, which read pImageList and pContextMenu and
        ' would fail on Nothing.
        LoadContextMenu()

        ' FullPath is split on this separator, so "srv:DB1:Cubes" becomes {"srv", "DB1", "Cubes"},
        ' names from the root down.
        TreeViewSSAS.PathSeparator = ":"
        TreeViewSSAS.ImageList = pImageList.ObjectImageList
        TabControl.ImageList = pImageList.ObjectImageList
        TreeViewSSAS.ContextMenuStrip = pContextMenu.ContextMenu


        ' Shows the application's product version in the status strip.
        StatusStrip.Items.Add("version:" & Me.ProductVersion.ToString)

    End Sub
#End Region
    ''' <summary>
    ''' Builds the icon table whose keys are the image indexes used by tree nodes and tab pages; the
    ''' icons always get keys 0 to 22 in the order listed.
    ''' </summary>
    Private Sub LoadImageList()
        Dim slImageList As New SortedList(Of Integer, Icon)
        Dim lImages() As Icon = Nothing

        ' The setting is the upper bound, so the array has setting + 1 slots; it must be at least
        ' 22 to hold all 23 icons.
        ReDim lImages(My.Settings.VALMEDEX_ExplorerImages1)
        For i As Integer = 0 To (My.Settings.VALMEDEX_ExplorerImages1)
            lImages(i) = My.Resources.AggDesign
            slImageList.Add(i, My.Resources.AggDesign)
            i += 1
            lImages(i) = My.Resources.Attributes
            slImageList.Add(i, My.Resources.Attributes)
            i += 1
            lImages(i) = My.Resources.Connected
            slImageList.Add(i, My.Resources.Connected)
            i += 1
            lImages(i) = My.Resources.Cube
            slImageList.Add(i, My.Resources.Cube)
            i += 1
            lImages(i) = My.Resources.Database
            slImageList.Add(i, My.Resources.Database)
            i += 1
            lImages(i) = My.Resources.DeployAggDesigns
            slImageList.Add(i, My.Resources.DeployAggDesigns)
            i += 1
            lImages(i) = My.Resources.DeployMdxScript
            slImageList.Add(i, My.Resources.DeployMdxScript)
            i += 1
            lImages(i) = My.Resources.DimensionIcon
            slImageList.Add(i, My.Resources.DimensionIcon)
            i += 1
            lImages(i) = My.Resources.Disconnected
            slImageList.Add(i, My.Resources.Disconnected)
            i += 1
            lImages(i) = My.Resources.EditAggregations
            slImageList.Add(i, My.Resources.EditAggregations)
            i += 1
            lImages(i) = My.Resources.EditVariable
            slImageList.Add(i, My.Resources.EditVariable)
            i += 1
            lImages(i) = My.Resources.Folder
            slImageList.Add(i, My.Resources.Folder)
            i += 1
            lImages(i) = My.Resources.ForLoop
            slImageList.Add(i, My.Resources.ForLoop)
            i += 1
            lImages(i) = My.Resources.M2MIcon
            slImageList.Add(i, My.Resources.M2MIcon)
            i += 1
            lImages(i) = My.Resources.Measure
            slImageList.Add(i, My.Resources.Measure)
            i += 1
            lImages(i) = My.Resources.MeasureGroup
            slImageList.Add(i, My.Resources.MeasureGroup)
            i += 1
            lImages(i) = My.Resources.Partition
            slImageList.Add(i, My.Resources.Partition)
            i += 1
            lImages(i) = My.Resources.Path
            slImageList.Add(i, My.Resources.Path)
            i += 1
            lImages(i) = My.Resources.performance
            slImageList.Add(i, My.Resources.performance)
            i += 1
            lImages(i) = My.Resources.SetIcon
            slImageList.Add(i, My.Resources.SetIcon)
            i += 1
            lImages(i) = My.Resources.user
            slImageList.Add(i, My.Resources.user)
            i += 1
            lImages(i) = My.Resources.users
            slImageList.Add(i, My.Resources.users)
            i += 1
            lImages(i) = My.Resources.users
            slImageList.Add(i, My.Resources.Command)
            i += 1
            ' With a setting of 30, i is 23 here, jumps to 30, and Next makes it 31, so the loop
            ' ends after one pass; with a setting of 22, i is 23 and Next makes it 24, which also
            ' ends it.
            If i < My.Settings.VALMEDEX_ExplorerImages1 Then i = My.Settings.VALMEDEX_ExplorerImages1
        Next
        ' Created only once; the sorted list fixes each icon's index in the image list.
        If IsNothing(pImageList) Then pImageList = New VALMEDEX_Explorer_ImageList(slImageList)
    End Sub
    ''' <summary>
    ''' The menu has a single item, and its Name "AddServer" is what the click handler matches on.
    ''' </summary>
    Private Sub LoadContextMenu()
        Dim lcontextmenu1 = New ToolStripMenuItem
        lcontextmenu1.Text = "Add Server"
        lcontextmenu1.Name = "AddServer"
        If IsNothing(pContextMenu) Then pContextMenu = New VALMEDEX_Explorer_TreeViewMenu(lcontextmenu1)

    End Sub

    ''' <summary>
    ''' Registers a server under the next free index, so the first server gets 0 and the second 1,
    ''' and then refreshes the tree. A name that is already listed leaves everything unchanged.
    ''' </summary>
    Private Sub AddServer(ServerName As String)
        Dim lServer As New VALMEDEX_Explorer_Servers(pslServers.Count, Replace(c_ConnectionString, "{0}", ServerName))
        ' The plain And evaluates both lookups; the server is added only if neither its index nor
        ' its name is present.
        If Not pslServers.ContainsKey(lServer.SSAS_Server_Index) And Not pslServerNames.ContainsKey(ServerName) Then
            If Not pslServers.ContainsKey(lServer.SSAS_Server_Index) Then pslServers.Add(lServer.SSAS_Server_Index, lServer)
            If Not pslServerNames.ContainsKey(ServerName) Then pslServerNames.Add(ServerName, lServer)
            BuildTree()

        End If
    End Sub

#Region "TreeView"
    ''' <summary>
    ''' Adds a root node only for servers whose index is not already a root Name, so repeated calls
    ''' leave existing nodes and their expansion state alone.
    ''' </summary>
    Private Sub BuildTree()
        For Each lServer As VALMEDEX_Explorer_Servers In pslServers.Values
            If TreeViewSSAS.Nodes.ContainsKey(lServer.SSAS_Server_Index) Then
            Else
                TreeViewSSAS.Nodes.Add(lServer.SSAS_Server_Node)
            End If
        Next
        ' Gives the tree focus after it changes.
        TreeViewSSAS.Select()


    End Sub
    ''' <summary>
    ''' Clears each child's children, so only one level below a collapsed node is kept; re-expanding
    ''' a child calls the server's Expand again.
    ''' </summary>
    Private Sub TreeViewSSAS_AfterCollapse(sender As Object, e As TreeViewEventArgs) Handles TreeViewSSAS.AfterCollapse
        Debug.WriteLine(e.Node.FullPath)
        For Each lnode As TreeNode In e.Node.Nodes
            lnode.Nodes.Clear()
        Next

    End Sub

    ''' <summary>
    ''' The level sets how many Parent steps lead to the root. For example, "srv:DB1:Cubes" at level
    ''' 2 climbs two parents and calls Expand(2, {"srv", "DB1", "Cubes"}). Levels 4 and deeper are
    ''' only logged.
    ''' </summary>
    Private Sub TreeViewSSAS_AfterExpand(sender As Object, e As TreeViewEventArgs) Handles TreeViewSSAS.AfterExpand
        Select Case e.Node.Level
            Case 0
                '<servers:>
                If pslServers.ContainsKey(e.Node.Name) Then
                    Dim lserver As VALMEDEX_Explorer_Servers = pslServers.Item(e.Node.Name)
                    lserver.Expand(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))

                Else
                    ' A root with no matching server is only logged, by Name or by Text when Name
                    ' is empty.
                    If e.Node.Name.Length > 0 Then Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Name) Else Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Text)
                End If
            Case 1
                '<server><databases/roles/...>
                If pslServers.ContainsKey(e.Node.Parent.Name) Then
                    Dim lserver As VALMEDEX_Explorer_Servers = pslServers.Item(e.Node.Parent.Name)
                    lserver.Expand(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))
                Else
                    If e.Node.Name.Length > 0 Then Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Name) Else Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Text)
                End If
            Case 2
                '<server><database><cubes/dimensions/datasources/...>


                If pslServers.ContainsKey(e.Node.Parent.Parent.Name) Then
                    Dim lserver As VALMEDEX_Explorer_Servers = pslServers.Item(e.Node.Parent.Parent.Name)
                    lserver.Expand(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))
                Else
                    If e.Node.Name.Length > 0 Then Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Name) Else Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Text)
                End If
            Case 3
                '<server><database><cube><measures/calculations/....>
                If pslServers.ContainsKey(e.Node.Parent.Parent.Parent.Name) Then
                    Dim lserver As VALMEDEX_Explorer_Servers = pslServers.Item(e.Node.Parent.Parent.Parent.Name)
                    lserver.Expand(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))
                Else
                    If e.Node.Name.Length > 0 Then Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Name) Else Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Text)
                End If
            Case Else
                If e.Node.Name.Length > 0 Then Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Name) Else Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Text)
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds the General tab from a ListView that the node's server returns for the level and
    ''' path. Levels 0 to 4 are handled here, one deeper than in AfterExpand.
    ''' </summary>
    Private Sub TreeViewSSAS_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeViewSSAS.AfterSelect
        ' Paired with ResumeLayout at the end, so the tab is laid out once after all changes.
        TabControl.SuspendLayout()
        Debug.WriteLine(e.Node.Name)


        ' A placeholder title that stays only if no list is returned.
        TabPageGeneral.Text = "<>"

        TabPageGeneral.Controls.Clear()
        ' Reset so that when no case assigns a list, the tab is hidden below.
        pListview = Nothing
        Select Case e.Node.Level
            ' Unlike AfterExpand, these lookups do not check the key first, so a root Name missing
            ' from pslServers raises from SortedList.Item.
            Case 0
                '<servers:>
                pListview = pslServers.Item(e.Node.Name)(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))

            Case 1
                '<server><databases/roles/...>
                pListview = pslServers.Item(e.Node.Parent.Name)(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))

            Case 2
                '<server><database><cubes/dimensions/datasources/...>
                pListview = pslServers.Item(e.Node.Parent.Parent.Name)(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))

            Case 3
                '<server><database><cube><measures/calculations/....>
                pListview = pslServers.Item(e.Node.Parent.Parent.Parent.Name)(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))
            Case 4
                ' Four Parent steps reach the root from a level-4 node.
                pListview = pslServers.Item(e.Node.Parent.Parent.Parent.Parent.Name)(e.Node.Level, Split(e.Node.FullPath, e.Node.TreeView.PathSeparator))

            Case Else
                If e.Node.Name.Length > 0 Then Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Name) Else Debug.WriteLine("Level " & e.Node.Level.ToString & " " & e.Node.Text)
        End Select

        If Not IsNothing(pListview) Then
            pListview.Dock = DockStyle.Fill

            pListview.Show()
            TabPageGeneral.Controls.Add(pListview)
            TabPageGeneral.Text = pListview.Name
            ' Tab and tree share one image list, so the node's index gives the same icon.
            TabPageGeneral.ImageIndex = e.Node.ImageIndex
            TabControl.Visible = True
        Else
            ' Hides the tabs when the server returned no list or the level is not handled.
            TabControl.Visible = False
        End If
        TabControl.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Logs the list name and the first selected item's text, joined by a backslash, and only when
    ''' something is selected.
    ''' </summary>
    Private Sub pListview_DoubleClick(sender As Object, e As EventArgs) Handles pListview.DoubleClick
        If pListview.SelectedItems.Count > 0 Then Debug.WriteLine(pListview.Name & "\" & pListview.SelectedItems(0).Text)
    End Sub

#End Region
#Region "Context/pop-up menu"

    ''' <summary>
    ''' Dispatches on the clicked item's Name.
    ''' </summary>
    Private Sub AddServerToolStripMenuItem_Click(sender As Object, e As ToolStripItemClickedEventArgs) Handles pContextMenu.ItemClicked
        Select Case e.ClickedItem.Name
            Case "AddServer"
                ' Starting at Nothing makes the loop run at least once.
                Dim lservername As String = Nothing
                ' InputBox returns an empty string, not Nothing, when cancelled. So this loop ends
                ' after one pass, and a cancelled prompt adds no server.
                Do Until Not IsNothing(lservername)
                    lservername = InputBox("ServerName", "Add MS SSAS Server", Environment.MachineName)
                    Try
                        ' An empty name, including a cancelled prompt, adds nothing.
                        If lservername.Length > 0 Then AddServer(lservername)
                    Catch ex As Exception
                        ' A failure from AddServer is shown to the user, and it ends the prompt.
                        Debug.WriteLine(ex.Message)
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Add MS SSAS Server")
                        Exit Do
                    End Try

                Loop
        End Select

    End Sub
#End Region

End Class
