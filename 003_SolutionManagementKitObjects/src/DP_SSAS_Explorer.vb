' Builds Windows Forms views of one Analysis Services database and keeps wrappers for a measure
' group's partitions. VALMEDEX_Explorer_DataSource builds, in its constructor, a tree node for the
' database with seven category child nodes, each holding a placeholder child. Its default
' PropertiesPage property builds a new one-row details ListView summarising the database, but only
' for level-2 paths whose second segment is "Databases". VALMEDEX_Explorer_MeasurementGroups keeps
' a list of partition wrappers keyed by partition path, replacing any entry with a matching path
' when it rescans. The four classes at the end declare no members.
Imports System
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports Microsoft.AnalysisServices
Imports Microsoft.AnalysisServices.AdomdClient

''' <summary>
''' Holds the server and database it was built for, plus the tree node and ListView built from that
''' database; SSAS_DataBase must be set before PropertiesPage is read, because the list is filled
''' from it.
''' </summary>
Public Class VALMEDEX_Explorer_DataSource
    Implements IDisposable

#Region "InternalVariables"

#Region "Const"
    Private Const InternalLevelID As Int32 = 4
#End Region

#Region "Windows Forms"
    ' database node
    Private pTreeNodeDataBase As System.Windows.Forms.TreeNode

    ' private variables
    Private pDataBaseIndex As String
    ' treeNodes properties
    Private pTreeNode_DataSource As New System.Windows.Forms.TreeNode("DataSource")
    ''' <summary>
    ''' Each category node is created once per instance, so the constructor attaches each one to the
    ''' database node only once; the string given here becomes the node's Text.
    ''' </summary>
    Private pTreeNode_DataSourceView As New System.Windows.Forms.TreeNode("DataSourceView")
    Private pTreeNode_Dimensions As New System.Windows.Forms.TreeNode("Dimensions")
    Private pTreeNode_Cubes As New System.Windows.Forms.TreeNode("Cubes")
    Private pTreeNode_MiningStructure As New System.Windows.Forms.TreeNode("MiningSTructure")
    Private pTreeNode_Roles As New System.Windows.Forms.TreeNode("Roles")
    Private pTreeNode_Assemblies As New System.Windows.Forms.TreeNode("Assemblies")
#End Region

#End Region


#Region "Properties"
    ' Properties
    ' PLEASE DON´T ADD PRIVATE values at this table.
    Public Property SSAS_Server As Microsoft.AnalysisServices.Server
    Public Property SSAS_DataBase As Microsoft.AnalysisServices.Database
    Public Property SSAS_DataSource As Microsoft.AnalysisServices.DataSource

    ''' <summary>
    ''' Setting a new node replaces the one built by the constructor, and the category nodes stay
    ''' attached to the old node.
    ''' </summary>
    Public Property SSAS_DataBase_Node() As System.Windows.Forms.TreeNode
        Get
            Return pTreeNodeDataBase
        End Get
        Set(value As System.Windows.Forms.TreeNode)
            pTreeNodeDataBase = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the database ID captured at construction; it does not follow later changes to
    ''' SSAS_DataBase.
    ''' </summary>
    Public ReadOnly Property SSAS_DataBase_Index() As String
        Get
            Return pDataBaseIndex
        End Get
    End Property

#End Region

#Region "constructors"
    ''' <summary>
    ''' The database must not be Nothing, because its ID and Name are read at once; the node's Name
    ''' is the ID, which serves as a key in TreeNodeCollection lookups, while Text shows the display
    ''' name.
    ''' </summary>
    Public Sub New(ByVal oSSAS_Server As Microsoft.AnalysisServices.Server, _
                   ByVal oSSAS_DataBase As Microsoft.AnalysisServices.Database)

        SSAS_Server = oSSAS_Server
        SSAS_DataBase = oSSAS_DataBase

        pDataBaseIndex = SSAS_DataBase.ID

        pTreeNodeDataBase = New System.Windows.Forms.TreeNode()
        pTreeNodeDataBase.Name = SSAS_DataBase.ID
        pTreeNodeDataBase.Text = SSAS_DataBase.Name

        ' Reading each category property appends one placeholder child before returning the node,
        ' so after construction every category has exactly one child and a TreeView shows it as
        ' expandable.
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Datasources)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_DatasourceViews)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Dimensions)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Cubes)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_MiningStructures)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Roles)
        pTreeNodeDataBase.Nodes.Add(Me.TreeNode_Assemblies)

    End Sub

#End Region

#Region "TreeNodes"

    ''' <summary>
    ''' Each read of this property, and of the six below, adds another placeholder child, so a
    ''' second read leaves two children under the same node.
    ''' </summary>
    Private ReadOnly Property TreeNode_Datasources() As System.Windows.Forms.TreeNode
        Get
            Dim MyChildeNode = New System.Windows.Forms.TreeNode("DataSources...")
            pTreeNode_DataSource.Nodes.Add(MyChildeNode)

            Return pTreeNode_DataSource
        End Get
    End Property

    Private ReadOnly Property TreeNode_DatasourceViews() As System.Windows.Forms.TreeNode
        Get
            ' All seven categories use the same placeholder text "DataSources...".
            Dim MyChildeNode = New System.Windows.Forms.TreeNode("DataSources...")
            pTreeNode_DataSourceView.Nodes.Add(MyChildeNode)

            Return pTreeNode_DataSourceView
        End Get
    End Property

    Private ReadOnly Property TreeNode_Dimensions() As System.Windows.Forms.TreeNode
        Get
            Dim MyChildeNode = New System.Windows.Forms.TreeNode("DataSources...")
            pTreeNode_Dimensions.Nodes.Add(MyChildeNode)

            Return pTreeNode_Dimensions
        End Get
    End Property

    Private ReadOnly Property TreeNode_Cubes() As System.Windows.Forms.TreeNode
        Get
            Dim MyChildeNode = New System.Windows.Forms.TreeNode("DataSources...")
            pTreeNode_Cubes.Nodes.Add(MyChildeNode)

            Return pTreeNode_Cubes
        End Get
    End Property

    Private ReadOnly Property TreeNode_MiningStructures() As System.Windows.Forms.TreeNode
        Get
            Dim MyChildeNode = New System.Windows.Forms.TreeNode("DataSources...")
            pTreeNode_MiningStructure.Nodes.Add(MyChildeNode)

            Return pTreeNode_MiningStructure
        End Get
    End Property

    Private ReadOnly Property TreeNode_Roles() As System.Windows.Forms.TreeNode
        Get
            Dim MyChildeNode = New System.Windows.Forms.TreeNode("DataSources...")
            pTreeNode_Roles.Nodes.Add(MyChildeNode)

            Return pTreeNode_Roles
        End Get
    End Property

    Private ReadOnly Property TreeNode_Assemblies() As System.Windows.Forms.TreeNode
        Get
            Dim MyChildeNode = New System.Windows.Forms.TreeNode("DataSources...")
            pTreeNode_Assemblies.Nodes.Add(MyChildeNode)

            Return pTreeNode_Assemblies
        End Get
    End Property

#End Region

#Region "ListView of Properties"

#Region "Detail of Structures"
    ' ListView to showing the Propertie For DataBase
    Private pPropertiesDataBasePage As System.Windows.Forms.ListView
    Private ReadOnly Property PropertiesPageDataBase() As System.Windows.Forms.ListView
        Get
            Return pPropertiesDataBasePage
        End Get
    End Property

#End Region


    ''' <summary>
    ''' The ListView is built only when this property is read; levels 0 and 1, any level above 2,
    ''' and any level-2 path other than "Databases" return Nothing, so callers must handle Nothing.
    ''' </summary>
    Public Default ReadOnly Property PropertiesPage(ByVal LevelId As Int32, ByVal FullPath() As String) As System.Windows.Forms.ListView
        Get
            Select Case LevelId
                Case 0
                    ' ROOT Level
                    Return Nothing
                Case 1
                    ' Server Level
                    Return Nothing
                Case 2
                    '  definir que lista levar dependendo que lista é selecionada.
                    Select Case FullPath(1)
                        Case "Databases"
                            ' Each read builds a new ListView through SetListViewDataBases, so two
                            ' reads return two different controls.
                            SetListViewDataBases(FullPath)
                            Return PropertiesPageDataBase
                        Case Else
                            Return Nothing
                    End Select
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Fills the ListView with one row whose 19 cells line up, in order, with the 19 columns added
    ''' below.
    ''' </summary>
    Private Sub SetListViewDataBases(ByVal FullPath() As String)

        pPropertiesDataBasePage = New System.Windows.Forms.ListView

        ' The control's Name is the path joined with backslashes, so {"A","Databases"} gives
        ' "A\Databases".
        PropertiesPageDataBase.Name = Join(FullPath, "\")
        PropertiesPageDataBase.FullRowSelect = True
        pPropertiesDataBasePage.View = View.Details

        'Add columns
        pPropertiesDataBasePage.Columns.Add("01", "Name")
        pPropertiesDataBasePage.Columns.Add("02", "Description")
        pPropertiesDataBasePage.Columns.Add("03", "CreatedTimestamp")
        pPropertiesDataBasePage.Columns.Add("04", "LastSchemaUpdate")
        pPropertiesDataBasePage.Columns.Add("05", "LastProcessed")
        pPropertiesDataBasePage.Columns.Add("06", "LastUpdate")
        pPropertiesDataBasePage.Columns.Add("07", "State")
        pPropertiesDataBasePage.Columns.Add("08", "Collation")
        pPropertiesDataBasePage.Columns.Add("09", "CompatibilityLevel")
        pPropertiesDataBasePage.Columns.Add("10", "Language")
        pPropertiesDataBasePage.Columns.Add("11", "EstimatedSize")
        pPropertiesDataBasePage.Columns.Add("11", "Size Units")
        pPropertiesDataBasePage.Columns.Add("12", "DataSources")
        pPropertiesDataBasePage.Columns.Add("13", "DataSourceViews")
        pPropertiesDataBasePage.Columns.Add("14", "Dimensions")
        pPropertiesDataBasePage.Columns.Add("15", "Cubes")
        pPropertiesDataBasePage.Columns.Add("16", "MiningStructures")
        pPropertiesDataBasePage.Columns.Add("17", "Roles")
        pPropertiesDataBasePage.Columns.Add("18", "Assemblies")

        Dim liItem As New ListViewItem

        ' Holds the coloured State cell, which is created only in the Select Case below.
        Dim liSubItem As ListViewItem.ListViewSubItem = Nothing
        liItem.Text = SSAS_DataBase.Name
        liItem.SubItems.Add(SSAS_DataBase.Description)
        liItem.SubItems.Add(SSAS_DataBase.CreatedTimestamp)
        liItem.SubItems.Add(SSAS_DataBase.LastSchemaUpdate)
        liItem.SubItems.Add(SSAS_DataBase.LastProcessed)
        liItem.SubItems.Add(SSAS_DataBase.LastUpdate)
        ' Turning per-item styling off lets the State cell keep its own colours instead of taking
        ' the row's.
        liItem.UseItemStyleForSubItems = False


        ' PartiallyProcessed gives yellow, Unprocessed gives transparent and Processed gives light
        ' green, each with black text; the cell's Name and Text are both the state's name.
        Select Case SSAS_DataBase.State
            Case AnalysisState.PartiallyProcessed
                liSubItem = New System.Windows.Forms.ListViewItem.ListViewSubItem
                liSubItem.BackColor = Drawing.Color.Yellow
                liSubItem.ForeColor = Drawing.Color.Black
                liSubItem.Name = SSAS_DataBase.State.ToString
                liSubItem.Text = SSAS_DataBase.State.ToString
            Case AnalysisState.Unprocessed
                liSubItem = New System.Windows.Forms.ListViewItem.ListViewSubItem
                liSubItem.BackColor = Drawing.Color.Transparent
                liSubItem.ForeColor = Drawing.Color.Black
                liSubItem.Name = SSAS_DataBase.State.ToString
                liSubItem.Text = SSAS_DataBase.State.ToString
            Case AnalysisState.Processed
                liSubItem = New System.Windows.Forms.ListViewItem.ListViewSubItem
                liSubItem.BackColor = Drawing.Color.LightGreen
                liSubItem.ForeColor = Drawing.Color.Black
                liSubItem.Name = SSAS_DataBase.State.ToString
                liSubItem.Text = SSAS_DataBase.State.ToString
        End Select

        liItem.SubItems.Add(liSubItem)
        ' ListViewItem colours map to its first cell, so the Name cell takes on the same colours
        ' as the State cell.
        liItem.ForeColor = liSubItem.ForeColor
        liItem.BackColor = liSubItem.BackColor


        liItem.SubItems.Add(SSAS_DataBase.Collation.ToString)
        liItem.SubItems.Add(SSAS_DataBase.CompatibilityLevel.ToString)
        liItem.SubItems.Add(SSAS_DataBase.Language.ToString)

        ' The largest unit whose rounded value is above zero wins, and zero here means a value of
        ' at most half a unit under Math.Round's round-to-even default. For example, 300 bytes
        ' gives 0.29 KB, which rounds to 0, so it shows "300 Bytes". 600 bytes shows "0.59
        ' KBytes". 1,500,000 bytes shows "1.43 MBytes", because 1,500,000 / 1024³ rounds to 0.
        If Math.Round(SSAS_DataBase.EstimatedSize / 1024, 0) > 0 Then
            If Math.Round(SSAS_DataBase.EstimatedSize / 1024 / 1024, 0) > 0 Then
                If Math.Round(SSAS_DataBase.EstimatedSize / 1024 / 1024 / 1024, 0) > 0 Then
                    liItem.SubItems.Add(Math.Round(SSAS_DataBase.EstimatedSize / 1024 / 1024 / 1024, 2).ToString)
                    liItem.SubItems.Add("GBytes")
                Else
                    liItem.SubItems.Add(Math.Round(SSAS_DataBase.EstimatedSize / 1024 / 1024, 2).ToString)
                    liItem.SubItems.Add("MBytes")
                End If
            Else
                liItem.SubItems.Add(Math.Round(SSAS_DataBase.EstimatedSize / 1024, 2).ToString)
                liItem.SubItems.Add("KBytes")
            End If
        Else
            ' EstimatedSize is a whole number of bytes, so rounding it to two places leaves it
            ' unchanged; CDec only sets the numeric type.
            liItem.SubItems.Add(Math.Round(CDec(SSAS_DataBase.EstimatedSize), 2).ToString)
            liItem.SubItems.Add("Bytes")
        End If


        ' The seven counts follow the same order as the category nodes in the tree.
        liItem.SubItems.Add(SSAS_DataBase.DataSources.Count)
        liItem.SubItems.Add(SSAS_DataBase.DataSourceViews.Count)
        liItem.SubItems.Add(SSAS_DataBase.Dimensions.Count)
        liItem.SubItems.Add(SSAS_DataBase.Cubes.Count)
        liItem.SubItems.Add(SSAS_DataBase.MiningStructures.Count)
        liItem.SubItems.Add(SSAS_DataBase.Roles.Count)
        liItem.SubItems.Add(SSAS_DataBase.Assemblies.Count)

        pPropertiesDataBasePage.Items.Add(liItem)

        ' HeaderSize sizes each column to fit its header text rather than its cell contents.
        pPropertiesDataBasePage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)


    End Sub

#End Region

#Region "destructors"
    Private disposedValue As Boolean

    ''' <summary>
    ''' disposedValue makes repeated calls skip the disposing branch; the flag is set even when
    ''' disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Calls the disposing overload with True, then tells the garbage collector not to run a
    ''' finaliser for this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class


''' <summary>
''' Wraps one MeasureGroup, exposed as the public field SSAS_MeasurementGroup, which must be set
''' before the path property is read or GetChilderen runs.
''' </summary>
Public Class VALMEDEX_Explorer_MeasurementGroups
    ''' <summary>
    ''' The timer, the thread and pThreadActive are declared with their defaults; no code shown here
    ''' starts or reads them.
    ''' </summary>
    Private WithEvents pTimer As System.Timers.Timer
    Private WithEvents PThread As System.Threading.Thread
    Private pThreadActive As Boolean = False

    ' SSAS Object
    Public SSAS_MeasurementGroup As MeasureGroup
    Private pVALMEDEX_Explorer_SizeCalculator As New VALMEDEX_Explorer_SizeCalculator
    Private pVALMEDEX_Explorer_ListViewGeneric As VALMEDEX_Explorer_ListViewGeneric

    ' Children

    Private plVALMEDEX_Explorer_Partitions As New List(Of VALMEDEX_Explorer_Partitions)


    ''' <summary>
    ''' Builds a path of server ID, database ID and the parent object's ID joined by backslashes,
    ''' for example "S\D\C".
    ''' </summary>
    Public ReadOnly Property SSAS_MeasurementGroup_Path() As String
        Get
            Return SSAS_MeasurementGroup.ParentServer.ID & "\" & _
                   SSAS_MeasurementGroup.ParentDatabase.ID & "\" & _
                   SSAS_MeasurementGroup.Parent.ID
        End Get
    End Property


    ''' <summary>
    ''' Rescans the measure group's partitions, wrapping each one in a new
    ''' VALMEDEX_Explorer_Partitions. An existing entry with the same SSAS_Partition_Path is
    ''' replaced, so repeated scans do not duplicate paths. Entries whose partitions are no longer
    ''' in the collection are not removed.
    ''' </summary>
    Private Sub GetChilderen()

        ' Partitions
        For Each oPartition As Object In SSAS_MeasurementGroup.Partitions

            ' Rebuilds the list if it has been set to Nothing, so a cleared list can still be
            ' filled again.
            If IsNothing(plVALMEDEX_Explorer_Partitions) Then
                plVALMEDEX_Explorer_Partitions = New List(Of VALMEDEX_Explorer_Partitions)
            End If

            Dim oPartitionNotFound As New VALMEDEX_Explorer_Partitions(oPartition)
            For Each oPartitionFound As VALMEDEX_Explorer_Partitions In plVALMEDEX_Explorer_Partitions
                ' Only the first entry with a matching path is removed.
                If oPartitionFound.SSAS_Partition_Path = oPartitionNotFound.SSAS_Partition_Path Then
                    ' Exit For right after Remove is required, because continuing a For Each over
                    ' a List after changing it raises InvalidOperationException.
                    plVALMEDEX_Explorer_Partitions.Remove(oPartitionFound)
                    Exit For
                End If
            Next

            ' The new wrapper goes to the end of the list, so a replaced partition moves behind
            ' entries that were not replaced.
            plVALMEDEX_Explorer_Partitions.Add(oPartitionNotFound)
        Next

    End Sub

End Class

''' <summary>
''' This class and the three after it declare no members, so their instances carry no state and no
''' behaviour.
''' </summary>
Public Class VALMEDEX_Explorer_AggregationDesigns


End Class

Public Class VALMEDEX_Explorer_Aggregations


End Class

Public Class VALMEDEX_Explorer_AggregationDimensions


End Class

Public Class VALMEDEX_Explorer_AggregationDimensionAtributes

End Class
