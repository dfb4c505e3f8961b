' Builds the explorer tree branch and the property pages for one Analysis Services database. The
' constructor creates the database node, keyed by ID and showing the name, with seven folder
' children that each hold one placeholder so the tree draws an expand marker. At level 3, Expand
' replaces the DataSource folder's placeholder with one node per data source; at level 2 it puts
' the placeholder back if the folder is empty. The default PropertiesPage property takes a level
' and the split tree path and builds a new ListView for either the database or its data sources.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.AnalysisServices

Public Class VALMEDEX_Explorer_DataBases

    Implements IDisposable

    Private Const InternalLevelID As Int32 = 2
    Private pTreeNodeDataBase As TreeNode

    Private pDataBaseIndex As String

    ''' <summary>
    ''' Folder nodes are created with the instance and live as long as it does. The "DataSource"
    ''' text is the path segment that PropertiesPage and Expand compare with FullPath(3), so
    ''' changing that text breaks both lookups.
    ''' </summary>
    Private pTreeNode_DataSource As New TreeNode("DataSource")
    Private pTreeNode_DataSourceView As New TreeNode("DataSourceView")
    Private pTreeNode_Dimensions As New TreeNode("Dimensions")
    Private pTreeNode_Cubes As New TreeNode("Cubes")
    Private pTreeNode_MiningStructure As New TreeNode("MiningSTructure")
    Private pTreeNode_Roles As New TreeNode("Roles")
    Private pTreeNode_Assemblies As New TreeNode("Assemblies")

    Public Property SSAS_Server As Server
    Public Property SSAS_DataBase As Database

    ''' <summary>
    ''' Both pages stay Nothing until PropertiesPage first builds them, and each later read replaces
    ''' them with a new ListView.
    ''' </summary>
    Private pPropertiesDataBasePage As ListView
    Private pPropertiesDataSourcesPage As ListView

    ''' <summary>
    ''' Data sources keyed by ID, filled by Expand. Once an ID is stored its first object stays,
    ''' because later expansions skip keys that already exist.
    ''' </summary>
    Private pslDatasources As New SortedList

    Public Property SSAS_DataBase_Node() As TreeNode
        Get
            Return pTreeNodeDataBase
        End Get
        Set(ByVal value As TreeNode)
            pTreeNodeDataBase = value
        End Set
    End Property

    Public ReadOnly Property SSAS_DataBase_Index() As String
        Get
            Return pDataBaseIndex
        End Get
    End Property

    Public Sub New(ByVal oSSAS_Server As Server, ByVal oSSAS_DataBase As Database)

        ' The ID becomes both the index and the node key, and the name becomes the node text;
        ' PropertiesPage later matches the path against the name, not the ID.
        Me.SSAS_Server = oSSAS_Server
        Me.SSAS_DataBase = oSSAS_DataBase
        pDataBaseIndex = Me.SSAS_DataBase.ID
        pTreeNodeDataBase = New TreeNode
        pTreeNodeDataBase.Name = (Me.SSAS_DataBase.ID)
        pTreeNodeDataBase.Text = (Me.SSAS_DataBase.Name)

        ' Each TreeNode_ getter adds a placeholder child before returning its folder, so every
        ' read adds one more. They are read only here, once each, which leaves each folder with a
        ' single placeholder.
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Datasources)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_DatasourceViews)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Dimensions)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Cubes)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_MiningStructures)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Roles)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Assemblies)

    End Sub

#Region "Tree Nodes"

    ''' <summary>
    ''' Returns the DataSource folder after giving it a placeholder child. The folder is then
    ''' expandable before any data source has loaded; Expand clears the placeholder at level 3.
    ''' </summary>
    Private ReadOnly Property TreeNode_Datasources As TreeNode
        Get
            Dim oTreeNode_Placeholder As New TreeNode("DataSources...")
            pTreeNode_DataSource.Nodes.Add(oTreeNode_Placeholder)
            Return pTreeNode_DataSource
        End Get
    End Property

    Private ReadOnly Property TreeNode_DatasourceViews As TreeNode
        Get
            Dim oTreeNode_Placeholder As New TreeNode("DataSources...")
            pTreeNode_DataSourceView.Nodes.Add(oTreeNode_Placeholder)
            Return pTreeNode_DataSourceView
        End Get
    End Property

    Private ReadOnly Property TreeNode_Dimensions As TreeNode
        Get
            Dim oTreeNode_Placeholder As New TreeNode("DataSources...")
            pTreeNode_Dimensions.Nodes.Add(oTreeNode_Placeholder)
            Return pTreeNode_Dimensions
        End Get
    End Property

    Private ReadOnly Property TreeNode_Cubes As TreeNode
        Get
            Dim oTreeNode_Placeholder As New TreeNode("DataSources...")
            pTreeNode_Cubes.Nodes.Add(oTreeNode_Placeholder)
            Return pTreeNode_Cubes
        End Get
    End Property

    Private ReadOnly Property TreeNode_MiningStructures As TreeNode
        Get
            Dim oTreeNode_Placeholder As New TreeNode("DataSources...")
            pTreeNode_MiningStructure.Nodes.Add(oTreeNode_Placeholder)
            Return pTreeNode_MiningStructure
        End Get
    End Property

    Private ReadOnly Property TreeNode_Roles As TreeNode
        Get
            Dim oTreeNode_Placeholder As New TreeNode("DataSources...")
            pTreeNode_Roles.Nodes.Add(oTreeNode_Placeholder)
            Return pTreeNode_Roles
        End Get
    End Property

    Private ReadOnly Property TreeNode_Assemblies As TreeNode
        Get
            Dim oTreeNode_Placeholder As New TreeNode("DataSources...")
            pTreeNode_Assemblies.Nodes.Add(oTreeNode_Placeholder)
            Return pTreeNode_Assemblies
        End Get
    End Property

#End Region

#Region "Properties Page Database"

    ''' <summary>
    ''' Returns Nothing until SetListViewDataBase has run at least once.
    ''' </summary>
    Private ReadOnly Property PropertiesPageDataBase As ListView
        Get
            Return pPropertiesDataBasePage
        End Get
    End Property

    ''' <summary>
    ''' This is a default property, so callers write obj(level, path). LevelId is the depth of the
    ''' selected node, FullPath is its path split into segments, and FullPath(1) is the top folder
    ''' name. Levels 0 and 1 and unmatched paths return Nothing. A level-3 path whose fourth segment
    ''' is not "DataSource" also yields Nothing, because a getter that ends without Return gives its
    ''' type's default.
    ''' </summary>
    Default Public ReadOnly Property PropertiesPage(ByVal LevelId As Integer, ByVal FullPath() As String) As ListView
        Get
            Select Case LevelId
                Case 0
                    Return Nothing
                Case 1
                    Return Nothing
                Case 2
                    ' Level 2 is a database node under the Databases folder. The page is rebuilt
                    ' on every read, so it shows the database's values as they are now.
                    Select Case FullPath(1)
                        Case "Databases"
                            SetListViewDataBase(FullPath)
                            Return Me.PropertiesPageDataBase
                        Case Else
                            Return Nothing
                    End Select
                Case 3
                    Select Case FullPath(1)
                        Case "Databases"
                            Select Case FullPath(2)
                                ' Matched against the database name, which the node shows
                                ' and the tree path holds.
                                Case Me.SSAS_DataBase.Name
                                    ' Only the DataSource folder has a page; any other folder
                                    ' leaves this Select without a Return.
                                    Select Case FullPath(3)
                                        Case "DataSource"
                                            SetListViewDataSources(FullPath)
                                            Return Me.pPropertiesDataSourcesPage
                                    End Select
                                Case Else
                                    Return Nothing
                            End Select
                        Case Else
                            Return Nothing
                    End Select
                ' Deeper levels fall through and yield Nothing.
                Case Else
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Builds a one-row details ListView for the database. Sub-items fill columns by position, so
    ''' each SubItems.Add must follow the column order declared below. Dropping or moving an Add
    ''' would shift the state, the two size cells and the counts into the wrong columns.
    ''' </summary>
    Private Sub SetListViewDataBase(ByVal FullPath() As String)

        Me.pPropertiesDataBasePage = New ListView
        ' The page is named after the tree path joined with backslashes, e.g.
        ' {"Srv","Databases","Sales"} gives "Srv\Databases\Sales".
        Me.PropertiesPageDataBase.Name = Join(FullPath, "\")
        Me.PropertiesPageDataBase.FullRowSelect = True
        Me.pPropertiesDataBasePage.View = View.Details
        Me.pPropertiesDataBasePage.Columns.Add("01", "Name")
        Me.pPropertiesDataBasePage.Columns.Add("02", "Description")
        Me.pPropertiesDataBasePage.Columns.Add("03", "CreatedTimestamp")
        Me.pPropertiesDataBasePage.Columns.Add("04", "LastSchemaUpdate")
        Me.pPropertiesDataBasePage.Columns.Add("05", "LastProcessed")
        Me.pPropertiesDataBasePage.Columns.Add("06", "LastUpdate")
        Me.pPropertiesDataBasePage.Columns.Add("07", "State")
        Me.pPropertiesDataBasePage.Columns.Add("08", "Collation")
        Me.pPropertiesDataBasePage.Columns.Add("09", "CompatibilityLevel")
        Me.pPropertiesDataBasePage.Columns.Add("10", "Language")
        Me.pPropertiesDataBasePage.Columns.Add("11", "EstimatedSize")
        Me.pPropertiesDataBasePage.Columns.Add("11", "Size Units")
        Me.pPropertiesDataBasePage.Columns.Add("12", "DataSources")
        Me.pPropertiesDataBasePage.Columns.Add("13", "DataSourceViews")
        Me.pPropertiesDataBasePage.Columns.Add("14", "Dimensions")
        Me.pPropertiesDataBasePage.Columns.Add("15", "Cubes")
        Me.pPropertiesDataBasePage.Columns.Add("16", "MiningStructures")
        Me.pPropertiesDataBasePage.Columns.Add("17", "Roles")
        Me.pPropertiesDataBasePage.Columns.Add("18", "Assemblies")

        Dim oListViewItem As New ListViewItem
        Dim oListViewSubItem As ListViewItem.ListViewSubItem = Nothing

        'Neste momento iremos preencher a database coma as respectivas propriedades.
        oListViewItem.Name = Me.SSAS_DataBase.ID
        oListViewItem.Text = Me.SSAS_DataBase.Name
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.Description)
        ' Dates and counts are passed where SubItems.Add expects a string, and Visual Basic
        ' converts them implicitly using the current culture's formatting.
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.CreatedTimestamp)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.LastSchemaUpdate)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.LastProcessed)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.LastUpdate)

        ' Without this, every cell would take the item's colors and the state cell's own colors
        ' would be ignored.
        oListViewItem.UseItemStyleForSubItems = False

        ' Picks the state cell's background: yellow for NotProcessed, transparent for Processing,
        ' light green for Processed, and the default background for any other state. The text is
        ' black in every case and shows the enum name.
        Select Case Me.SSAS_DataBase.State
            Case Microsoft.AnalysisServices.AnalysisState.NotProcessed
                oListViewSubItem = New ListViewItem.ListViewSubItem
                oListViewSubItem.BackColor = Color.Yellow
                oListViewSubItem.ForeColor = Color.Black
                oListViewSubItem.Name = Me.SSAS_DataBase.State.ToString
                oListViewSubItem.Text = Me.SSAS_DataBase.State.ToString
            Case Microsoft.AnalysisServices.AnalysisState.Processing
                oListViewSubItem = New ListViewItem.ListViewSubItem
                oListViewSubItem.BackColor = Color.Transparent
                oListViewSubItem.ForeColor = Color.Black
                oListViewSubItem.Name = Me.SSAS_DataBase.State.ToString
                oListViewSubItem.Text = Me.SSAS_DataBase.State.ToString
            Case Microsoft.AnalysisServices.AnalysisState.Processed
                oListViewSubItem = New ListViewItem.ListViewSubItem
                oListViewSubItem.BackColor = Color.LightGreen
                oListViewSubItem.ForeColor = Color.Black
                oListViewSubItem.Name = Me.SSAS_DataBase.State.ToString
                oListViewSubItem.Text = Me.SSAS_DataBase.State.ToString
            Case Else
                oListViewSubItem = New ListViewItem.ListViewSubItem
                oListViewSubItem.ForeColor = Color.Black
                oListViewSubItem.Name = Me.SSAS_DataBase.State.ToString
                oListViewSubItem.Text = Me.SSAS_DataBase.State.ToString
        End Select

        oListViewItem.SubItems.Add(oListViewSubItem)
        ' The item's colors are copied from the state cell, so the first (Name) cell is painted in
        ' the same state colors.
        oListViewItem.ForeColor = oListViewSubItem.ForeColor
        oListViewItem.BackColor = oListViewSubItem.BackColor

        oListViewItem.SubItems.Add(Me.SSAS_DataBase.Collation.ToString)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.CompatibilityLevel.ToString)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.Language.ToString)
        ' Scales the size in bytes to the largest unit whose value rounds to at least 1, shown
        ' with two decimals. For 3,000,000 bytes, /1024 ≈ 2929.7 and /1024² ≈ 2.86 both round
        ' above 0, but /1024³ ≈ 0.0028 rounds to 0, so the cells read "2.86" and "MBytes". Because
        ' rounding is to whole numbers, 700 bytes (0.68 KB) already shows as "0.68" "KBytes". By
        ' contrast, 512 bytes gives exactly 0.5, which Math.Round's default to-even rounding takes
        ' to 0, leaving "512" "Bytes".
        If Math.Round((Me.SSAS_DataBase.EstimatedSize) / 1024.0, 0) > 0 Then
            If Math.Round(((Me.SSAS_DataBase.EstimatedSize) / 1024.0) / 1024.0, 0) > 0 Then
                If Math.Round((((Me.SSAS_DataBase.EstimatedSize) / 1024.0) / 1024.0) / 1024.0, 0) > 0 Then
                    oListViewItem.SubItems.Add(Math.Round((((Me.SSAS_DataBase.EstimatedSize) / 1024.0) / 1024.0) / 1024.0, 2).ToString)
                    oListViewItem.SubItems.Add("GBytes")
                Else
                    oListViewItem.SubItems.Add(Math.Round(((Me.SSAS_DataBase.EstimatedSize) / 1024.0) / 1024.0, 2).ToString)
                    oListViewItem.SubItems.Add("MBytes")
                End If
            Else
                oListViewItem.SubItems.Add(Math.Round((Me.SSAS_DataBase.EstimatedSize) / 1024.0, 2).ToString)
                oListViewItem.SubItems.Add("KBytes")
            End If
        Else
            oListViewItem.SubItems.Add(Math.Round((Me.SSAS_DataBase.EstimatedSize), 2).ToString)
            oListViewItem.SubItems.Add("Bytes")
        End If

        ' The counts fill the last seven columns, in the same order as the folders under the
        ' database node.
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.DataSources.Count)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.DataSourceViews.Count)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.Dimensions.Count)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.Cubes.Count)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.MiningStructures.Count)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.Roles.Count)
        oListViewItem.SubItems.Add(Me.SSAS_DataBase.Assemblies.Count)


        Me.pPropertiesDataBasePage.Items.Add(oListViewItem)
        ' Columns are sized to their headers, not their contents, so long values may be cut off on
        ' screen.
        Me.pPropertiesDataBasePage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)

    End Sub

    ''' <summary>
    ''' Builds a details ListView with one row per data source, in collection order; a database with
    ''' no data sources gives a page with only headers.
    ''' </summary>
    Private Sub SetListViewDataSources(ByVal fullPath() As String)

        Me.pPropertiesDataSourcesPage = New ListView
        Me.pPropertiesDataSourcesPage.Name = Join(fullPath, "\")
        Me.pPropertiesDataSourcesPage.FullRowSelect = True
        Me.pPropertiesDataSourcesPage.View = View.Details
        Me.pPropertiesDataSourcesPage.Columns.Add("01", "Name")
        Me.pPropertiesDataSourcesPage.Columns.Add("02", "Description")
        Me.pPropertiesDataSourcesPage.Columns.Add("03", "CreatedTimestamp")
        Me.pPropertiesDataSourcesPage.Columns.Add("04", "LastSchemaUpdate")
        Me.pPropertiesDataSourcesPage.Columns.Add("05", "Impersonation")
        Me.pPropertiesDataSourcesPage.Columns.Add("06", "Connections")
        Me.pPropertiesDataSourcesPage.Columns.Add("07", "Provider")
        Me.pPropertiesDataSourcesPage.Columns.Add("08", "Data Source")
        Me.pPropertiesDataSourcesPage.Columns.Add("09", "Initial Catalog")
        Me.pPropertiesDataSourcesPage.Columns.Add("10", "ConnectionString")

        For Each oSSAS_DataSource As DataSource In Me.SSAS_DataBase.DataSources

            Dim oListViewItem As New ListViewItem
            Dim oListViewSubItem As ListViewItem.ListViewSubItem = Nothing
            ' Splits the connection string into key=value pairs on ';'. An empty pair, as from a
            ' trailing ';', gives an empty key that matches nothing.
            Dim sConnectionPairs() As String = Split(oSSAS_DataSource.ConnectionString, ";")
            Dim sKeyValue() As String
            ' Holds the Provider, Data Source and Initial Catalog cells, left empty when a key is
            ' absent. Each row therefore always adds three cells and stays aligned with the
            ' columns.
            Dim sConnectionParts() As String = {"", "", ""}

            oListViewItem.Name = oSSAS_DataSource.ID
            oListViewItem.Text = oSSAS_DataSource.Name
            oListViewItem.SubItems.Add(oSSAS_DataSource.Description)
            oListViewItem.SubItems.Add(oSSAS_DataSource.CreatedTimestamp)
            oListViewItem.SubItems.Add(oSSAS_DataSource.LastSchemaUpdate)
            oListViewItem.SubItems.Add(oSSAS_DataSource.ImpersonationInfo.ImpersonationMode.ToString)
            ' MaxActiveConnections goes into the Connections column.
            oListViewItem.SubItems.Add(oSSAS_DataSource.MaxActiveConnections)

            For Each sConnectionPair As String In sConnectionPairs

                ' Only the text between the first and second '=' is kept as the value, and it is
                ' not trimmed. For example, "Provider=P; Data Source = S1;Initial Catalog=Db1"
                ' gives the cells "P", " S1" and "Db1".
                sKeyValue = Split(sConnectionPair, "=")

                ' Keys are compared exactly, including case, once the spaces around them are
                ' trimmed. Each match fills the cell of its own column, whatever the key order.
                Select Case Trim(sKeyValue(0))
                    Case "Provider"
                        sConnectionParts(0) = sKeyValue(1)
                    Case "Data Source"
                        sConnectionParts(1) = sKeyValue(1)
                    Case "Initial Catalog"
                        sConnectionParts(2) = sKeyValue(1)
                End Select

            Next
            ' Appends the three cells in column order. When a key appears twice, the later pair's
            ' value is the one shown.
            oListViewItem.SubItems.AddRange(sConnectionParts)

            ' The full connection string goes into the last column unchanged.
            oListViewItem.SubItems.Add(oSSAS_DataSource.ConnectionString)
            Me.pPropertiesDataSourcesPage.Items.Add(oListViewItem)
        Next

        Me.pPropertiesDataSourcesPage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)

    End Sub

#End Region

    ''' <summary>
    ''' Loads or resets the children of the node at LevelID on the path FullPath. It changes only
    ''' this object's folder nodes and the pslDatasources cache, and the node is only handled while
    ''' FullPath holds more than LevelID - 1 segments.
    ''' </summary>
    Public Sub Expand(ByVal LevelID As Integer, ByVal FullPath() As String)

        Dim oVALMEDEX_Explorer_DataBases As VALMEDEX_Explorer_DataBases = Nothing
        Dim oVALMEDEX_Explorer_Assemblies As VALMEDEX_Explorer_Assemblies = Nothing

        ' Levels below 1 are raised to 1, so a level of 0 or less ends up doing nothing, since
        ' level 1 has no work to do.
        If LevelID < 1 Then
            LevelID = 1
        End If

        'Agora iremos validar qual é o nó a expandir
        If (LevelID - 1) < FullPath.Count Then
            'Current
            Select Case LevelID
                ' Level 1 has nothing to load here.
                Case 1  'Pasta "Databases"

                Case 2  'Databases/DataBase
                    ' A collapse of the database clears its folders; the DataSource folder gets
                    ' its placeholder back, closed, so that it can be expanded again.
                    If Me.pTreeNode_DataSource.Nodes.Count = 0 Then
                        Me.pTreeNode_DataSource.Nodes.Add(New TreeNode("DataSources..."))
                        Me.pTreeNode_DataSource.Collapse()
                    End If

                Case 3  'Databases/DataBase/...

                    ' FullPath(3) is the folder's text; only "DataSource" loads children.
                    Select Case FullPath(3)

                        Case "DataSource"

                            ' Clearing first removes the placeholder and any nodes from an earlier
                            ' expansion, so repeated expansions do not duplicate data source
                            ' nodes.
                            Me.pTreeNode_DataSource.Nodes.Clear()

                            For Each oSSAS_DataSource As DataSource In Me.SSAS_DataBase.DataSources
                                ' SortedList.Add throws on a duplicate key, so an existing ID is
                                ' not stored again; the cleared folder gets every node back. The
                                ' tree node's key and text are both the data source ID.
                                If Not pslDatasources.ContainsKey(oSSAS_DataSource.ID) Then
                                    pslDatasources.Add(oSSAS_DataSource.ID, oSSAS_DataSource)
                                End If
                                Me.pTreeNode_DataSource.Nodes.Add(oSSAS_DataSource.ID)
                            Next

                        Case Else

                    End Select

            End Select

        End If

    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call. The class holds nothing to release, so disposing only sets
    ''' this flag.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
