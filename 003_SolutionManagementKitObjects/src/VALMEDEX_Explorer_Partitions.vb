''' <summary>
''' Wraps one Analysis Services partition and presents it as a tree node and as a one-row property
''' ListView whose columns come from a settings string. Reading SSAS_Partition_PropertyPage or its
''' Item reloads the partition from the server, creates the ListView on first use and rebuilds the
''' row. StartAutoRefresh does the same work on a background thread at each timer tick, and
''' Refreshed is raised when such a timer-started refresh completes. Instances compare equal by the
''' partition's path, so this class can serve as an IEqualityComparer to deduplicate them.
''' </summary>
Public Class VALMEDEX_Explorer_Partitions
    Implements IEqualityComparer(Of VALMEDEX_Explorer_Partitions)
    ''' <summary>
    ''' pThreadActive and PThread together decide whether a timer tick may start a new refresh
    ''' thread.
    ''' </summary>
    Private WithEvents pTimer As Timers.Timer
    Private WithEvents PThread As System.Threading.Thread
    Private pThreadActive As Boolean = False

    Public SSAS_Partition As Microsoft.AnalysisServices.Partition
    Private pSSAS_Partition_PropertyPage_Columns As String
    Private pVALMEDEX_Explorer_SizeCalculator As New VALMEDEX_Explorer_SizeCalculator
    Private pVALMEDEX_Explorer_ListViewGeneric As VALMEDEX_Explorer_ListViewGeneric
    Public Event Refreshed(ByVal Sender As Object, ByVal SSAS_Partition_PropertyPage As ListView, ByVal SSAS_Partition_PropertyPage_Item As ListViewItem)
    ''' <summary>
    ''' Raised at the end of every SetListViewBasics call, on whichever thread runs it. The handler
    ''' below turns it into the public Refreshed only while a timer-started refresh is active.
    ''' </summary>
    Private Event pRefreshed(ByVal SSAS_Partition_PropertyPage As ListView, ByVal SSAS_Partition_PropertyPage_Item As ListViewItem)
    Private pSSAS_Partition_TreeNode As TreeNode

    Public Sub New(ByVal oSSAS_Partition As Microsoft.AnalysisServices.Partition)
        SSAS_Partition = oSSAS_Partition
        ' Read once per instance, so changing the setting later does not affect an existing
        ' object.
        pSSAS_Partition_PropertyPage_Columns = My.Settings.VALMEDEX_Partition_PropertyPage_Columns
    End Sub
    Public Sub StartAutoRefresh(Optional ByVal interval As Integer = 1000)
        ' Each call makes a new timer with the interval in milliseconds (default one second), and
        ' assigning it to the WithEvents field moves the Elapsed handler to that timer.
        pTimer = New Timers.Timer(interval)
        pTimer.Start()
    End Sub
    Public Sub StopAutoRefresh()
        If Not IsNothing(pTimer) Then pTimer.Stop()
    End Sub

    Public ReadOnly Property SSAS_Partition_Path As String
        Get
            ' Backslash-separated IDs of the server, database, cube, parent and partition, for
            ' example Srv\Db\Cube\Parent\P1. The path names the ListView and is the equality key.
            Return SSAS_Partition.ParentServer.ID & Chr(92) & SSAS_Partition.ParentDatabase.ID & Chr(92) & SSAS_Partition.ParentCube.ID & Chr(92) & SSAS_Partition.Parent.ID & Chr(92) & SSAS_Partition.ID
        End Get
    End Property

    Public ReadOnly Property SSAS_Partition_PropertyPage_Columns As String
        Get
            Return pSSAS_Partition_PropertyPage_Columns
        End Get
    End Property

    Public ReadOnly Property SSAS_Partition_PropertyPage As ListView
        Get
            ' Every read calls the server through Refresh and rebuilds the row, so each read costs
            ' a round trip.
            SetListViewBasics()
            Return pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPage
        End Get
    End Property
    Public ReadOnly Property SSAS_Partition_PropertyPage_Item As ListViewItem
        Get
            SetListViewBasics()
            Return pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPageItem
        End Get
    End Property

    Public ReadOnly Property SSAS_Partition_TreeNode As TreeNode
        Get
            SetTreeNode()
            Return pSSAS_Partition_TreeNode
        End Get
    End Property

    Private Sub SetListViewBasics()
        ' Reloads the partition's properties from the server before they are copied into the row.
        SSAS_Partition.Refresh()

        Dim oImages As New SortedList(Of Integer, Icon)
        oImages.Add(0, My.Resources.Partition)

        ' The ListView is built once, in single-object mode, so later refreshes update the same
        ' control and its remembered item. The image list built above is used only on this first
        ' call.
        If IsNothing(pVALMEDEX_Explorer_ListViewGeneric) Then pVALMEDEX_Explorer_ListViewGeneric = New VALMEDEX_Explorer_ListViewGeneric(SSAS_Partition_Path, SSAS_Partition_PropertyPage_Columns, oImages, True)
        SetListviewItems()
        RaiseEvent pRefreshed(pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPage, pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPageItem)
    End Sub
    Private Sub SetTreeNode()
        ' Created on first read and cached, so later name changes on the partition do not reach
        ' the node.
        If IsNothing(pSSAS_Partition_TreeNode) Then pSSAS_Partition_TreeNode = New VALMEDEX_Explorer_TreeNode(SSAS_Partition.ID, SSAS_Partition.Name, 16).ObjectTreeNode
    End Sub
    Private Sub SetListviewItems()
        Dim i As Integer = 0
        Dim oData As String()
        Dim cLVItem_Child0 As ListViewItem = Nothing
        With pVALMEDEX_Explorer_ListViewGeneric.ObjectPropertyPage
            'evaluate the top level columns
            If .Items.ContainsKey(SSAS_Partition.ID) Then
                cLVItem_Child0 = .Items.Item(SSAS_Partition.ID)
                Select Case SSAS_Partition.State
                    Case Microsoft.AnalysisServices.AnalysisState.PartiallyProcessed
                        .ForeColor = Color.Black
                        .BackColor = Color.LightYellow
                        cLVItem_Child0.UseItemStyleForSubItems = False
                    Case Microsoft.AnalysisServices.AnalysisState.Processed
                        .ForeColor = Color.Black
                        .BackColor = Color.LightGreen
                        cLVItem_Child0.UseItemStyleForSubItems = False
                    Case Microsoft.AnalysisServices.AnalysisState.Unprocessed
                        .ForeColor = Color.Transparent
                        .BackColor = Color.Black
                        cLVItem_Child0.UseItemStyleForSubItems = True
                End Select
            End If

            Dim cLVCHeader As System.Windows.Forms.ColumnHeader
            For Each cLVCHeader In .Columns
                ' oData(0) is the column code that selects the value in GetColumnData; for
                ' example, a column named "06:State" gives "06", which yields the state text.
                oData = Split(cLVCHeader.Name, ":")

                ' The first column sets the item's key and text when the item is new. An existing
                ' item has its subitems cleared and its text set again, and then the remaining
                ' columns are appended in column order.
                If i = 0 Then
                    'set the name & the text
                    If IsNothing(cLVItem_Child0) Then
                        cLVItem_Child0 = New ListViewItem
                        cLVItem_Child0.Name = SSAS_Partition.ID
                        cLVItem_Child0.Text = GetColumnData(oData(0)).ToString
                    Else
                        cLVItem_Child0.SubItems.Clear()
                        cLVItem_Child0.Text = GetColumnData(oData(0)).ToString
                    End If
                Else
                    If Not IsNothing(cLVItem_Child0) Then cLVItem_Child0.SubItems.Add(GetColumnData(oData(0)).ToString)
                End If

                i += 1
            Next

            cLVItem_Child0.ImageIndex = 18

            ' AddItem removes the keyed item and adds this object back, which also makes it the
            ' remembered single-object item.
            pVALMEDEX_Explorer_ListViewGeneric.AddItem(cLVItem_Child0)
        End With
    End Sub
    ''' <summary>
    ''' Maps a two-digit column code to display text; an unlisted code or an unset value gives an
    ''' empty string. Codes 08 and 09 both come from the same EstimatedSize, so the value and unit
    ''' always match.
    ''' </summary>
    Private Function GetColumnData(ByVal ID As String) As Object
        Dim oData As String = Nothing
        Select Case ID
            Case "01" 'ID
                oData = SSAS_Partition.ID
            Case "02" 'Description
                oData = SSAS_Partition.Description
            Case "03" 'Created
                oData = SSAS_Partition.CreatedTimestamp.ToString
            Case "04" 'LastSchemaUpdate
                oData = SSAS_Partition.LastSchemaUpdate.ToString
            Case "05" 'LastProcessed
                oData = SSAS_Partition.LastProcessed.ToString
            Case "06" 'State
                oData = SSAS_Partition.State.ToString
            Case "07" 'EstimatedRows
                oData = CStr(SSAS_Partition.EstimatedRows)
            Case "08" 'EstimatedSize
                oData = pVALMEDEX_Explorer_SizeCalculator.GetSizeInUnit(SSAS_Partition.EstimatedSize)
            Case "09" 'EstimatedSizeUnit
                oData = pVALMEDEX_Explorer_SizeCalculator.GetSizeUnit(SSAS_Partition.EstimatedSize)
            Case "10" 'Type
                oData = SSAS_Partition.Type.ToString
            Case "11" 'ProcessingMode
                oData = SSAS_Partition.ProcessingMode.ToString
            Case "12" 'StorageMode
                oData = SSAS_Partition.CurrentStorageMode.ToString
            Case "13" 'RemoteDataSourceID
                oData = SSAS_Partition.RemoteDataSourceID
            Case "14" 'DataSourceID
                oData = SSAS_Partition.DataSource.ID
            Case "15" 'StorageLocation
                oData = SSAS_Partition.StorageLocation
            Case "16" 'AggregationDesignID
                oData = SSAS_Partition.AggregationDesignID
            Case "17" 'AggregationPrefix
                oData = SSAS_Partition.AggregationPrefix
            Case "18" 'ProcessingPriority
                oData = SSAS_Partition.ProcessingPriority.ToString
        End Select
        Return If(oData, String.Empty)
    End Function

    ''' <summary>
    ''' A refresh thread starts only when no refresh is active and no PThread is recorded, so at
    ''' most one refresh thread exists at a time; pThreadActive stays set until Refreshed is raised.
    ''' </summary>
    Private Sub pTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles pTimer.Elapsed
        If Not pThreadActive Then
            If IsNothing(PThread) Then
                pThreadActive = True
                ' The thread runs the same SetListViewBasics as the property getters. A timer
                ' refresh therefore reloads the partition and rebuilds the row, then raises
                ' pRefreshed from that thread.
                PThread = New System.Threading.Thread(AddressOf SetListViewBasics)
                PThread.Start()
            End If
        Else
        End If
    End Sub
    ''' <summary>
    ''' Runs on the thread that raised pRefreshed. A getter-driven refresh while no timer refresh is
    ''' active changes nothing here. If one runs while a timer refresh is active, it clears the
    ''' state and raises Refreshed itself.
    ''' </summary>
    Private Sub VALMEDEX_Explorer_Partitions_Refreshed(ByVal SSAS_Partition_PropertyPage As ListView, ByVal SSAS_Partition_PropertyPage_Item As ListViewItem) Handles Me.pRefreshed
        If pThreadActive Then
            If Not IsNothing(PThread) Then
                PThread = Nothing
                ' For a timer refresh, subscribers are called on the background thread rather than
                ' the UI thread, and they receive the shared ListView and its item.
                RaiseEvent Refreshed(Me, SSAS_Partition_PropertyPage, SSAS_Partition_PropertyPage_Item)
            End If
            pThreadActive = False
        End If
    End Sub

    ''' <summary>
    ''' Compares only the two path strings of x and y, not Me, so separate wrappers whose ID paths
    ''' match are equal.
    ''' </summary>
    Public Shadows Function Equals(x As VALMEDEX_Explorer_Partitions, y As VALMEDEX_Explorer_Partitions) As Boolean Implements IEqualityComparer(Of VALMEDEX_Explorer_Partitions).Equals
        Return If(x.SSAS_Partition_Path = y.SSAS_Partition_Path, True, False)
    End Function
    Public Overloads Function GetHashCode(obj As VALMEDEX_Explorer_Partitions) As Integer Implements IEqualityComparer(Of VALMEDEX_Explorer_Partitions).GetHashCode
        ' Hashes the same path string that Equals compares, so equal instances get equal hash
        ' codes.
        Return obj.SSAS_Partition_Path.GetHashCode
    End Function
End Class
