''' <summary>
''' Checks how a partition wrapper builds its property page, tree node, equality and timed refresh,
''' using one partition reached from the localhost server. Each test gets a new instance with its
''' own connection and wrapper. The size calculator's unit choice is checked alongside it.
''' </summary>
Public Class VALMEDEX_Explorer_PartitionsTests
    Private ReadOnly oPartitions As VALMEDEX_Explorer_Partitions

    Public Sub New()
        Dim oServer As New Server
        oServer.Connect("Data Source=localhost")
        ' Each Find returns Nothing for a missing name, so a missing object ends construction with
        ' an exception before any test runs.
        oPartitions = New VALMEDEX_Explorer_Partitions(oServer.Databases.Find("Sales").Cubes.Find("Sales").MeasureGroups.Find("Internet Sales").Partitions.Find("Internet_Sales_2026"))
    End Sub

    <Fact>
    Public Sub ThePropertyPageShowsThePartitionInTheConfiguredColumns()
        Dim oPage As ListView = oPartitions.SSAS_Partition_PropertyPage

        ' The page Name joins server, database, cube, measure group and partition with
        ' backslashes.
        Assert.Equal("localhost\Sales\Sales\Internet Sales\Internet_Sales_2026", oPage.Name)
        Assert.Equal(18, oPage.Columns.Count)
        Assert.Equal({"Internet_Sales_2026", "Orders of 2026"}, oPage.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(2).Select(Function(s) s.Text))
        Assert.Equal({"Processed", "60398", "3", "MBytes"}, oPage.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Skip(5).Take(4).Select(Function(s) s.Text))
        Assert.Equal("SalesDW", oPage.Items(0).SubItems(13).Text)
        ' A second read rewrites the one row, ID first.
        Assert.Single(oPartitions.SSAS_Partition_PropertyPage.Items)
        Assert.Equal({"Internet_Sales_2026", "Orders of 2026"}, oPage.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(2).Select(Function(s) s.Text))

        ' A partition with no description, storage location or prefix shows those cells empty.
        Dim oBare As New VALMEDEX_Explorer_Partitions(oPartitions.SSAS_Partition.Parent.Partitions.Find("Internet_Sales_2025"))
        Assert.Equal({"Internet_Sales_2025", ""}, oBare.SSAS_Partition_PropertyPage.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(2).Select(Function(s) s.Text))
    End Sub

    <Fact>
    Public Sub TheTreeNodeIsKeyedByIDWithTheNameAndThePartitionIcon()
        Dim oNode As TreeNode = oPartitions.SSAS_Partition_TreeNode

        Assert.Equal({"Internet_Sales_2026", "Internet Sales 2026"}, {oNode.Name, oNode.Text})
        Assert.Equal(16, oNode.ImageIndex)
        ' The property returns the same node on every read.
        Assert.Same(oNode, oPartitions.SSAS_Partition_TreeNode)
    End Sub

    <Fact>
    Public Sub TwoWrappersOfOnePartitionAreOneInASet()
        Dim oSame As New VALMEDEX_Explorer_Partitions(oPartitions.SSAS_Partition)

        ' The wrapper itself serves as the set's comparer, so two wrappers of one partition count
        ' as one entry.
        Assert.Single(New HashSet(Of VALMEDEX_Explorer_Partitions)({oPartitions, oSame}, oPartitions))
    End Sub

    <Fact>
    Public Sub AutoRefreshRefreshesThePageAndRaisesRefreshed()
        Dim oPage As ListView = oPartitions.SSAS_Partition_PropertyPage
        Dim oRefreshed As New Threading.ManualResetEvent(False)
        Dim oRaised As ListView = Nothing
        AddHandler oPartitions.Refreshed, Sub(sender, page, item)
                                              oRaised = page
                                              oRefreshed.Set()
                                          End Sub

        oPartitions.StartAutoRefresh(50)
        ' WaitOne gives up after 5000 ms and returns False, so a missing event fails the assertion
        ' instead of hanging. Refreshing is stopped before the asserts run.
        Dim bRaised As Boolean = oRefreshed.WaitOne(5000)
        oPartitions.StopAutoRefresh()

        Assert.True(bRaised)
        Assert.Same(oPage, oRaised)
    End Sub
End Class

Public Class VALMEDEX_Explorer_SizeCalculatorTests
    <Fact>
    Public Sub AUnitAppliesFromHalfOfItAndTheSizeIsGivenInIt()
        Dim oCalculator As New VALMEDEX_Explorer_SizeCalculator

        ' A unit applies above half of it. 513 exceeds 512 and is KBytes, 524288 (512 × 1024)
        ' stays KBytes, and 524289 becomes MBytes. 600000000 exceeds 536870912, which is half of
        ' 1024³, so it is GBytes.
        Assert.Equal({"Bytes", "KBytes", "KBytes", "MBytes", "GBytes"}, {oCalculator.GetSizeUnit(512), oCalculator.GetSizeUnit(513), oCalculator.GetSizeUnit(524288), oCalculator.GetSizeUnit(524289), oCalculator.GetSizeUnit(600000000)})
        ' 1536 / 1024 gives 1.5. 600000000 / 1073741824 is about 0.5588, shown to two places as
        ' 0.56.
        Assert.Equal({"512", "1.5", "0.56"}, {oCalculator.GetSizeInUnit(512), oCalculator.GetSizeInUnit(1536), oCalculator.GetSizeInUnit(600000000)})
    End Sub
End Class
