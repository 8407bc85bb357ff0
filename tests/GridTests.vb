Imports System.Drawing
Imports Xunit
Imports EXGRIDLib
Imports Exontrol.Control

''' <summary>
''' Builds each tree on a new Grid and checks, through the tree's lookups and directly through
''' ExGrid.Items, that cached node data, shown rows and raised events agree.
''' </summary>
Public Class GridTests
    ' A (offset 0) with children A1 (1) and A2 (2), then B (3), all top-level ones under "Root".
    Private Shared Function NewTree(Optional lbLoad As Boolean = True) As ExGridTree
        Dim loTree As New ExGridTree(New Grid())
        ' A has parent "" and B parent Nothing, yet both end up top level, as G5 later finds B
        ' alone under "Root".
        loTree.CacheItemData("A", "", 0, "a", "Alpha")
        loTree.CacheItemData("B", Nothing, 3, "b", "Beta")
        loTree.CacheItemData("A2", "A", 2, "a2", "Alpha 2")
        ' A1 is cached after A2 but shows before it (rows A,A1,A2,B), while G1's A3, placed by
        ' "A1" without True, shows after A1.
        loTree.CacheItemData("A1", "A", 1, "a1", "Alpha 1", "A2", True)
        ' Passing False lets a test cache more nodes or add handlers before the first load.
        If lbLoad Then loTree.LoadTreeLeaf("")
        Return loTree
    End Function

    ' Node keys of the grid's rows from the top.
    Private Shared Function Rows(loTree As ExGridTree) As String
        Dim loKeys As New List(Of String)
        ' Rows are walked by index, so the string follows display order with children right after
        ' their parent.
        For liIndex As Integer = 0 To loTree.ExGrid.Items.ItemCount - 1
            loKeys.Add(CStr(loTree.GetValue(loTree.ExGrid.Items.ItemByIndex(liIndex), "NodeKey")))
        Next
        Return String.Join(",", loKeys)
    End Function

    <Fact>
    Public Sub G1_CachedNodesLoadAsTreeWithCallbackPerRow()
        Dim loTree As ExGridTree = NewTree(False)
        ' A3 has offset 4, past B's 3, yet shows among A's children, so row order comes from
        ' parent and sibling placement, not from offsets.
        loTree.CacheItemData("A3", "A", 4, "a3", "Alpha 3", "A1")
        Dim loSeen As New List(Of String)
        ' The callback gets each key with the item made for it, once per row in row order.
        loTree.LoadTreeLeaf("", Sub(lsKey, liItem) loSeen.Add(lsKey & "=" & loTree.GetNodeKey(liItem)))
        Assert.Equal("A,A1,A3,A2,B", Rows(loTree))
        Assert.Equal({"A=A", "A1=A1", "A3=A3", "A2=A2", "B=B"}, loSeen)
        Assert.Equal(loTree.GetItem("A"), loTree.ExGrid.Items.ItemParent(loTree.GetItem("A3")))
        Assert.Equal("Alpha", CStr(loTree.GetValue(loTree.GetItem("A"), "Name")))
    End Sub

    <Fact>
    Public Sub G2_NodesAreFoundByItemAndKey()
        Dim loTree As ExGridTree = NewTree()
        Dim liA1 As Integer = loTree.GetItem("A1")
        Assert.Equal("A1", loTree.GetNodeKey(liA1))
        Assert.Equal("a1", loTree.GetItemData(liA1).Code)
        Assert.Equal(2, loTree.GetItemLevel(0, liA1))
        Assert.Equal({"A1", "A2"}, loTree.GetSubNodeKeys("A"))
        ' The offset set on an item is what FocusOffset reports once that item is selected.
        loTree.SetOffset(liA1, 7)
        loTree.SelectItem(liA1)
        Assert.Equal(liA1, loTree.FocusItem)
        Assert.Equal(7, loTree.FocusOffset)
        loTree.SetValue(liA1, "Name", "Renamed")
        ' Setting by column name is read back by index 0, so Name is the first column.
        Assert.Equal("Renamed", CStr(loTree.GetValue(liA1, 0)))
    End Sub

    <Fact>
    Public Sub G3_SelectAndUnselectByKey()
        Dim loTree As ExGridTree = NewTree()
        Dim liItemB As Integer = loTree.GetItem("B")
        loTree.SelectItem("B")
        Assert.True(loTree.ExGrid.Items.SelectItem(liItemB))
        loTree.UnSelectItem("B")
        Assert.False(loTree.ExGrid.Items.SelectItem(liItemB))
    End Sub

    <Fact>
    Public Sub G3_ItemZeroSelectsFirstRow()
        Dim loTree As ExGridTree = NewTree()
        ' Item 0 is expected to focus and select the first row, A, rather than fail.
        loTree.SelectItem(0)
        Assert.Equal(loTree.GetItem("A"), loTree.FocusItem)
        Assert.True(loTree.ExGrid.Items.SelectItem(loTree.GetItem("A")))
    End Sub

    <Fact>
    Public Sub G4_SwappedChildrenShowInNewOrderAfterSubtreeReload()
        Dim loTree As ExGridTree = NewTree()
        loTree.ExchangeNodeKey("A1", "A2")
        Dim loSeen As New List(Of String)
        ' Reloading from "A" rebuilds only A's children: the callback sees A2 and A1 but not A or
        ' B, and B stays last.
        loTree.LoadTreeLeaf("A", Sub(lsKey, liItem) loSeen.Add(lsKey))
        Assert.Equal({"A2", "A1"}, loSeen)
        Assert.Equal("A,A2,A1,B", Rows(loTree))
    End Sub

    <Fact>
    Public Sub G4_SwappedTopLevelNodesShowInNewOrder()
        Dim loTree As ExGridTree = NewTree()
        loTree.ExchangeNodeKey("A", "B")
        ' The swap shows only after a reload from the root, and A's children move with A.
        loTree.LoadTreeLeaf("")
        Assert.Equal("B,A,A1,A2", Rows(loTree))
    End Sub

    <Fact>
    Public Sub G5_RemovingNodeDropsSubtreeAndShiftsOffsets()
        Dim loTree As ExGridTree = NewTree()
        Dim loSeen As New List(Of String)
        ' Removed keys arrive children first, the later child before the earlier, and the parent
        ' last.
        loTree.RemoveItemByItem(loTree.GetItem("A"), Sub(lsKey) loSeen.Add(lsKey))
        Assert.Equal({"A2", "A1", "A"}, loSeen)
        Assert.Equal("B", Rows(loTree))
        ' B's offset drops from 3 to 0, one step for each of the three removed nodes at 0, 1 and
        ' 2.
        Assert.Equal(0, loTree.GetOffset("B"))
        Assert.Null(loTree.GetItemData("A1"))
        Assert.Equal({"B"}, loTree.GetSubNodeKeys("Root"))
    End Sub

    <Fact>
    Public Sub G5_RemovingUnshownNodeLeavesRows()
        Dim loTree As ExGridTree = NewTree()
        loTree.CacheItemData("C", "B", 4, "c", "Gamma")
        ' C was cached but never loaded, so removal drops its data without touching any row.
        loTree.RemoveItemByNodeKey("C")
        Assert.Equal("A,A1,A2,B", Rows(loTree))
        Assert.Null(loTree.GetItemData("C"))
    End Sub

    <Fact>
    Public Sub G6_ExpandAllRecursesAndCollapseAllStopsAtItem()
        Dim loTree As ExGridTree = NewTree()
        Dim loItems = loTree.ExGrid.Items
        ' A1 has no children, yet the recursive expand still marks it expanded.
        loTree.ExpandAll(0, True)
        Assert.True(loItems.ExpandItem(loTree.GetItem("A")))
        Assert.True(loItems.ExpandItem(loTree.GetItem("A1")))
        ' Collapsing A leaves A1's expanded flag as it was, so the collapse does not walk down.
        loTree.CollapseAll(loTree.GetItem("A"))
        Assert.False(loItems.ExpandItem(loTree.GetItem("A")))
        Assert.True(loItems.ExpandItem(loTree.GetItem("A1")))
    End Sub

    <Fact>
    Public Sub G7_GridEventsReachTreeSubscribers()
        Dim loTree As ExGridTree = NewTree(False)
        Dim loAdded As New List(Of Integer)
        Dim liFocusChanges As Integer
        ' NewTree(False) defers the load so these handlers see every row's AddItem.
        AddHandler loTree.AddItem, Sub(liItem) loAdded.Add(liItem)
        AddHandler loTree.FocusChanged, Sub() liFocusChanges += 1
        loTree.LoadTreeLeaf("")
        loTree.SelectItem("B")
        Assert.Equal({"A", "A1", "A2", "B"}, loAdded.Select(Function(liItem) loTree.GetNodeKey(liItem)))
        Assert.Equal(1, liFocusChanges)
    End Sub

    <Fact>
    Public Sub G7_CancelSetBySubscriberStopsExpand()
        Dim loTree As ExGridTree = NewTree()
        Dim lbAfter As Boolean
        ' The ByRef cancel a subscriber sets reaches the tree, which then neither expands A nor
        ' raises AfterExpandItem.
        AddHandler loTree.BeforeExpandItem, Sub(liItem As Integer, ByRef loCancel As Object) loCancel = True
        AddHandler loTree.AfterExpandItem, Sub(liItem) lbAfter = True
        loTree.ExpandAll(loTree.GetItem("A"))
        Assert.False(loTree.ExGrid.Items.ExpandItem(loTree.GetItem("A")))
        Assert.False(lbAfter)
    End Sub

    <Fact>
    Public Sub G8_UpdateBatchesEvenWhenWorkThrowsAndColorPacks()
        Dim loTree As ExGridTree = NewTree()
        Dim lbInside As Boolean
        loTree.Update(Sub() lbInside = loTree.ExGrid.IsUpdating)
        Assert.True(lbInside)
        ' The exception still reaches the caller, and the next line checks the update was ended
        ' anyway.
        Assert.Throws(Of InvalidOperationException)(Sub() loTree.Update(Sub() Throw New InvalidOperationException()))
        Assert.False(loTree.ExGrid.IsUpdating)
        ' Red fills the low byte and green the next: 255 + 128 × 256 = 33023, with blue 0 adding
        ' nothing.
        Assert.Equal(33023UI, loTree.ColorToUInt32(Color.FromArgb(255, 128, 0)))
    End Sub
End Class
