' Keeps a grid control in step with an in-memory tree of string node keys, so a caller can build a
' hierarchy once and show it as nested rows. Three dictionaries hold the shared state: parent key
' to ordered child keys, node key to cached item data, and grid row handle to node key. Each row
' shows name, code and node key in three columns. The order of calls is: construct the object (or
' call InitTree then ResetTree), call CacheItemData for every node, then call LoadTreeLeaf to
' build rows from the cache depth first. Removals update both the rows and the maps, while swaps
' change only the cached order until the next reload, and the grid events handled at the end are
' re-raised unchanged.
Imports Exontrol.Control

Namespace EXGRIDLib
Public Class ExGridTree
    Public Const ClassID As String = "Exontrol.Grid.1"

#Region "DataSource & Caching"
    ''' <summary>
    ''' Declared WithEvents so the handlers in the Delegate To region attach to it. Every row handle
    ''' stored in the maps belongs to this grid.
    ''' </summary>
    Public WithEvents ExGrid As Grid
    ''' <summary>
    ''' Each event below has the same signature as a grid event. It is raised only from the matching
    ''' handler at the end of the class, so subscribers can listen to the wrapper instead of the
    ''' grid.
    ''' </summary>
    Public Event AddColumn(ByVal Column As Column)
    Public Event AddGroupItem(ByVal Item As Integer)
    Public Event AddItem(ByVal Item As Integer)
    Public Event AfterExpandItem(ByVal Item As Integer)
    Public Event AnchorClick(ByVal AnchorID As String, ByVal Options As String)
    Public Event BeforeExpandItem(ByVal Item As Integer, ByRef Cancel As Object)
    Public Event ButtonClick(ByVal Item As Integer, ByVal ColIndex As Integer, Key As Object)
    Public Event CellImageClick(ByVal Item As Integer, ByVal ColIndex As Integer)
    Public Event CellStateChanged(ByVal Item As Integer, ByVal ColIndex As Integer)
    Public Event Change(ByVal Item As Integer, ByVal ColIndex As Integer, ByRef NewValue As Object)
    Public Event Click()
    Public Event ColumnClick(ByVal Column As Column)
    Public Event DblClick(ByVal Shift As Short, ByVal X As Integer, ByVal Y As Integer)
    Public Event EditOpen()
    Public Event [Error](ByVal [Error] As Integer, ByVal Description As String)
    Public Event [Event](ByVal EventID As Integer)
    Public Event FilterChange()
    Public Event FilterChanging()
    Public Event FocusChanged()
    Public Event FormatColumn(ByVal Item As Integer, ByVal ColIndex As Integer, ByRef Value As Object)
    Public Event HyperLinkClick(ByVal Item As Integer, ByVal ColIndex As Integer)
    Public Event ItemOleEvent(ByVal Item As Integer, ByVal Ev As OleEvent)
    Public Event KeyDown(ByRef KeyCode As Short, ByVal Shift As Short)
    Public Event KeyPress(ByRef KeyAscii As Short)
    Public Event KeyUp(ByRef KeyCode As Short, ByVal Shift As Short)
    Public Event LayoutChanged()
    Public Event MouseDown(ByVal Button As Short, ByVal Shift As Short, ByVal X As Integer, ByVal Y As Integer)
    Public Event MouseMove(ByVal Button As Short, ByVal Shift As Short, ByVal X As Integer, ByVal Y As Integer)
    Public Event MouseUp(ByVal Button As Short, ByVal Shift As Short, ByVal X As Integer, ByVal Y As Integer)
    Public Event OffsetChanged(ByVal Horizontal As Boolean, ByVal NewVal As Integer)
    Public Event OLECompleteDrag(ByVal Effect As Integer)
    Public Event OLEDragDrop(ByVal Data As ExDataObject, ByRef Effect As Integer, ByVal Button As Short, ByVal Shift As Short, ByVal X As Integer, ByVal Y As Integer)
    Public Event OLEDragOver(ByVal Data As ExDataObject, ByRef Effect As Integer, ByVal Button As Short, ByVal Shift As Short, ByVal X As Integer, ByVal Y As Integer, ByVal State As Short)
    Public Event OLEGiveFeedback(ByVal Effect As Integer, ByRef DefaultCursors As Boolean)
    Public Event OLESetData(ByVal Data As ExDataObject, ByVal Format As Short)
    Public Event OLEStartDrag(ByVal Data As ExDataObject, ByRef AllowedEffects As Integer)
    Public Event OversizeChanged(ByVal Horizontal As Boolean, ByVal NewVal As Integer)
    Public Event RClick()
    Public Event RemoveColumn(ByVal Column As Column)
    Public Event RemoveItem(ByVal Item As Integer)
    Public Event ScrollButtonClick(ByVal ScrollBar As ScrollBarEnum, ByVal ScrollPart As ScrollPartEnum)
    Public Event SelectionChanged()
    Public Event Sort()
    Public Event ToolTip(ByVal Item As Integer, ByVal ColIndex As Integer, ByRef Visible As Boolean, ByRef X As Integer, ByRef Y As Integer, ByVal CX As Integer, ByVal CY As Integer)
    Public Event UserEditorClose(ByVal [Object] As Object, ByVal Item As Integer, ByVal ColIndex As Integer)
    Public Event UserEditorOleEvent(ByVal [Object] As Object, ByVal Ev As OleEvent, ByRef CloseEditor As Boolean, ByVal Item As Integer, ByVal ColIndex As Integer)
    Public Event UserEditorOpen(ByVal [Object] As Object, ByVal Item As Integer, ByVal ColIndex As Integer)
    Public Event ValidateValue(ByVal Item As Integer, ByVal ColIndex As Integer, ByVal NewValue As Object, ByRef Cancel As Boolean)

    Public Sub Update(loCustomActions As Action)
        ExGrid.Update(loCustomActions)
    End Sub

    ''' <summary>
    ''' CellValue takes a row handle and a column. Columns are added in the order Name, Code,
    ''' NodeKey, so the third column holds the key that LoadTreeLeaf stored.
    ''' </summary>
    Public Function GetValue(loItem As Object, loColIndex As Object) As Object
        Return Me.ExGrid.Items.CellValue(loItem, loColIndex)
    End Function

    ''' <summary>
    ''' Writes the grid cell only; the cached ExGridTreeItemData keeps its old Name and Code, so the
    ''' next LoadTreeLeaf shows the cached value again.
    ''' </summary>
    Public Sub SetValue(loItem As Object, loColIndex As Object, loValue As Object)
        Me.ExGrid.Items.CellValue(loItem, loColIndex) = loValue
    End Sub

    ''' <summary>
    ''' Packs the colour with red in the low byte, green in the next byte and blue in the third;
    ''' alpha is dropped. Example: R=0, G=128, B=255 gives 0 + 32768 + 16711680 = 16744448. The
    ''' largest possible result is 16777215, which fits in UInt32, so Convert.ToUInt32 cannot
    ''' overflow.
    ''' </summary>
    Public Function ColorToUInt32(loColor As Color) As UInt32
        Dim liNewR As Long = loColor.R
        Dim liNewG As Long = loColor.G * 256
        Dim liNewB As Long = loColor.B * 65536
        Dim liColor As Long = liNewR + liNewG + liNewB
        Return Convert.ToUInt32(liColor)
    End Function

    ''' <summary>
    ''' With lbInit False nothing is prepared: the three dictionaries stay Nothing and the grid
    ''' keeps its columns. InitTree and ResetTree must then run before any cache method, or those
    ''' methods throw NullReferenceException.
    ''' </summary>
    Public Sub New(loExGrid As Grid, Optional lbInit As Boolean = True)
        ExGrid = loExGrid
        If lbInit Then
            InitTree()
            ResetTree()
        End If
    End Sub

#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Maps row handles to node keys, but only for rows that currently exist. LoadTreeLeaf rebuilds
    ''' it, and removals and ClearCachedItemInfo trim it. It turns a focused or clicked row back
    ''' into a key.
    ''' </summary>
    Public ItemNodeKeyMapping As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Maps node keys to cached node data. An entry outlives its row; its Item is 0 while the node
    ''' has no row.
    ''' </summary>
    Public NodeKeyItemDataMapping As Dictionary(Of String, ExGridTreeItemData)
    ''' <summary>
    ''' Maps a parent key to its ordered child keys, and this order is the order in which
    ''' LoadTreeLeaf adds rows. Top-level nodes sit under the empty-parent key ("Root" by default),
    ''' and every cached node also has its own list, which is empty if it has no children.
    ''' </summary>
    Public ParentChildrenNodeKeyMapping As Dictionary(Of String, List(Of String))

    Public ReadOnly Property FocusItem As Integer
        Get
            Return ExGrid.Items.FocusItem
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 when the focused row is not mapped to a cached node.
    ''' </summary>
    Public ReadOnly Property FocusOffset As Integer
        Get
            Return Me.GetOffset(ExGrid.Items.FocusItem)
        End Get
    End Property
#End Region

#Region "Init & Reset Tree"
    ''' <summary>
    ''' Clearing columns first stops repeated calls from adding duplicate columns. Try/Finally makes
    ''' sure EndUpdate runs after BeginUpdate even if a setting throws.
    ''' </summary>
    Public Sub InitTree()
        Try
            ExGrid.BeginUpdate()
            With ExGrid
                .Columns.Clear()
                .LinesAtRoot = LinesAtRootEnum.exLinesAtRoot
                .SingleSel = True
                .FullRowSelect = CellSelectEnum.exItemSel
                .HideSelection = False
                .Appearance = AppearanceEnum.[None2]
                .DrawGridLines = GridLinesEnum.exNoLines
                .MarkSearchColumn = False
                .AutoEdit = False
                .HeaderVisible = False
            End With

            ' Keep the column order Name, Code, NodeKey: LoadTreeLeaf fills each row with a
            ' three-element array in that order.
            ExGridExtMethods.AddColumn(ExGrid, "Name", "名称", EditTypeEnum.EditType, 150, True)
            ExGridExtMethods.AddColumn(ExGrid, "Code", "代码", EditTypeEnum.EditType, 0, False)
            ExGridExtMethods.AddColumn(ExGrid, "NodeKey", "NodeKey", EditTypeEnum.EditType, 0, False)
        Finally
            ExGrid.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' New dictionaries replace the old ones instead of being cleared. A child list handed out
    ''' earlier by GetSubNodeKeys therefore keeps its old contents and no longer affects the tree.
    ''' </summary>
    Public Sub ResetTree()
        ItemNodeKeyMapping = New Dictionary(Of Integer, String)
        ParentChildrenNodeKeyMapping = New Dictionary(Of String, List(Of String))
        NodeKeyItemDataMapping = New Dictionary(Of String, ExGridTreeItemData)
        ExGrid.Items.RemoveAllItems()
    End Sub
#End Region

#Region "Get Tree Data"

    ''' <summary>
    ''' Records one node in the cache without touching the grid; rows appear only when LoadTreeLeaf
    ''' runs. Nodes may be cached in any order, since a parent list is created on demand and an
    ''' existing child list is kept. Item starts at 0, meaning the node has no row yet. A duplicate
    ''' lsNodeKey makes Dictionary.Add throw ArgumentException, so cache each key only once per
    ''' ResetTree.
    ''' </summary>
    Public Sub CacheItemData(lsNodeKey As String,
                             lsFNodeKey As String,
                             liOffset As Integer,
                             lsCode As String,
                             lsName As String,
                             Optional lsRefNodeKey As String = Nothing,
                             Optional lbAddBefore As Boolean = False,
                             Optional lsEmptyFNodeKey As String = "Root")
        ' An empty key is ignored, and all three maps stay unchanged.
        If String.IsNullOrEmpty(lsNodeKey) Then
            Exit Sub
        End If

        ' An empty parent key files the node under lsEmptyFNodeKey, which LoadTreeLeaf and
        ' ExchangeNodeKey read for an empty key as well. All three calls need the same value.
        If String.IsNullOrEmpty(lsFNodeKey) Then
            lsFNodeKey = lsEmptyFNodeKey
        End If

        '添加至 ParentChildrenNodeKeyMapping
        If ParentChildrenNodeKeyMapping.ContainsKey(lsFNodeKey) Then
            ' Placement relative to lsRefNodeKey: with siblings [A, B, C] and reference B,
            ' lbAddBefore True gives [A, X, B, C] and False gives [A, B, X, C]. A missing or
            ' unknown reference appends the node at the end.
            If Not String.IsNullOrEmpty(lsRefNodeKey) Then
                If ParentChildrenNodeKeyMapping(lsFNodeKey).Contains(lsRefNodeKey) Then
                    Dim liIndex As Integer = ParentChildrenNodeKeyMapping(lsFNodeKey).IndexOf(lsRefNodeKey)
                    If lbAddBefore Then
                        ParentChildrenNodeKeyMapping(lsFNodeKey).Insert(liIndex, lsNodeKey)
                    Else
                        ParentChildrenNodeKeyMapping(lsFNodeKey).Insert(liIndex + 1, lsNodeKey)
                    End If
                Else
                    ParentChildrenNodeKeyMapping(lsFNodeKey).Add(lsNodeKey)
                End If
            Else
                ParentChildrenNodeKeyMapping(lsFNodeKey).Add(lsNodeKey)
            End If
        Else
            ' This is the first child seen for this parent, so a new list is started and any
            ' reference key has no effect.
            ParentChildrenNodeKeyMapping.Add(lsFNodeKey, New List(Of String) From {
                lsNodeKey
            })
        End If

        ' Giving every node its own child list lets later children append to it, and
        ' ExchangeNodeKey uses the presence of this entry to tell that a key is known.
        If Not ParentChildrenNodeKeyMapping.ContainsKey(lsNodeKey) Then
            ParentChildrenNodeKeyMapping.Add(lsNodeKey, New List(Of String))
        End If

        '添加 NodeKeyItemDataMapping
        NodeKeyItemDataMapping.Add(lsNodeKey, New ExGridTreeItemData With {
                                       .Code = lsCode,
                                       .Name = lsName,
                                       .NodeKey = lsNodeKey,
                                       .FNodeKey = lsFNodeKey,
                                       .Offset = liOffset,
                                       .Item = 0
                                       })
    End Sub

    ''' <summary>
    ''' Creates grid rows from the cache for the children of lsFNodeKey, then recurses into each
    ''' child to build the whole subtree. An empty lsFNodeKey rebuilds the entire grid from the
    ''' lsEmptyFNodeKey list; any other key rebuilds only that parent's subtree under its existing
    ''' row. The callback runs once for each new row, before that row's children exist. Each
    ''' recursive call passes a child key, which is never empty, so lsEmptyFNodeKey matters only at
    ''' the top.
    ''' </summary>
    Public Sub LoadTreeLeaf(lsFNodeKey As String, Optional loCustomActions As Action(Of String, Integer) = Nothing, Optional lsEmptyFNodeKey As String = "Root")
        Dim loChildrenNodeKeys As List(Of String)
        Dim liFItem As Integer
        If String.IsNullOrEmpty(lsFNodeKey) Then
            If ParentChildrenNodeKeyMapping.ContainsKey(lsEmptyFNodeKey) Then
                loChildrenNodeKeys = ParentChildrenNodeKeyMapping(lsEmptyFNodeKey)
            Else
                loChildrenNodeKeys = New List(Of String)
            End If

            ' Full reload: every row is removed, so every cached Item is zeroed and the row map
            ' restarted; otherwise stale handles would point at deleted rows.
            ExGrid.Items.RemoveAllItems()

            ItemNodeKeyMapping = New Dictionary(Of Integer, String)

            '重置缓存中的 Item 信息
            For Each loKeyValuePair As KeyValuePair(Of String, ExGridTreeItemData) In NodeKeyItemDataMapping
                loKeyValuePair.Value.Item = 0
            Next
            liFItem = 0
        Else
            If ParentChildrenNodeKeyMapping.ContainsKey(lsFNodeKey) Then
                loChildrenNodeKeys = ParentChildrenNodeKeyMapping(lsFNodeKey)
            Else
                loChildrenNodeKeys = New List(Of String)
            End If

            ' Throws KeyNotFoundException if lsFNodeKey was never cached. If the parent is cached
            ' but has no row (Item 0), its children take the AddItem branch below and appear as
            ' top-level rows.
            liFItem = NodeKeyItemDataMapping(lsFNodeKey).Item
            ' Removes the old child rows. ClearCachedItemInfo then zeroes Item and drops the row
            ' mapping for the whole subtree below, so the maps hold only rows about to be
            ' recreated.
            ExGrid.RemoveSubItems(liFItem)

            For Each lsNodeKey As String In loChildrenNodeKeys
                ClearCachedItemInfo(lsNodeKey)
            Next
        End If

        Dim liItem As Integer
        ' The loop walks the live cached list. A callback that adds or removes siblings of the
        ' node being loaded changes the list mid-loop, and For Each then throws
        ' InvalidOperationException.
        For Each lsNodeKey As String In loChildrenNodeKeys
            Dim loTreeItemData As ExGridTreeItemData = NodeKeyItemDataMapping(lsNodeKey)
            ' liFItem 0 means top level, so AddItem appends a root row; otherwise InsertItem
            ' places the new row under liFItem. In both cases the value array follows the column
            ' order.
            If liFItem = 0 Then
                liItem = ExGrid.Items.AddItem(New Object() {
                    loTreeItemData.Name,
                    loTreeItemData.Code,
                    lsNodeKey
                })
            Else
                liItem = ExGrid.Items.InsertItem(liFItem, Nothing, New Object() {
                    loTreeItemData.Name,
                    loTreeItemData.Code,
                    lsNodeKey
                })
            End If

            ' Both maps are updated so the node can be found from its row (GetNodeKey) and the row
            ' from its node (GetItem).
            NodeKeyItemDataMapping(lsNodeKey).Item = liItem

            ItemNodeKeyMapping.Add(liItem, lsNodeKey)

            If loCustomActions Is Nothing Then

            Else
                loCustomActions.Invoke(lsNodeKey, liItem)
            End If

            ' Each child's whole subtree is built before its next sibling is added. Example: with
            ' Root → [A, B] and A → [A1], rows and callbacks come in the order A, A1, B.
            LoadTreeLeaf(lsNodeKey, loCustomActions) '递归调用以加载树的每一层
        Next
    End Sub

#End Region

#Region "Select & UnSelect Item"
    ''' <summary>
    ''' 0 selects the first row by index, if the grid has any rows.
    ''' </summary>
    Public Sub SelectItem(liItem As Integer)
        If liItem = 0 Then
            If ExGrid.Items.ItemCount > 0 Then
                ExGrid.Items.SelectItem(ExGrid.Items.ItemByIndex(0)) = True
            End If
        Else
            ExGrid.Items.SelectItem(liItem) = True
        End If
    End Sub

    ''' <summary>
    ''' An unknown key does nothing. A cached node without a row has Item 0, so the call selects the
    ''' first row instead.
    ''' </summary>
    Public Sub SelectItem(lsNodeKey As String)
        If NodeKeyItemDataMapping.ContainsKey(lsNodeKey) Then
            SelectItem(NodeKeyItemDataMapping(lsNodeKey).Item)
        End If
    End Sub

    Public Sub UnSelectItem(liItem As Integer)
        ExGrid.Items.SelectItem(liItem) = False
    End Sub

    ''' <summary>
    ''' Unknown keys are ignored. The row handle comes from the cache, so for a node without a row
    ''' the grid receives 0.
    ''' </summary>
    Public Sub UnSelectItem(lsNodeKey As String)
        If NodeKeyItemDataMapping.ContainsKey(lsNodeKey) Then
            UnSelectItem(NodeKeyItemDataMapping(lsNodeKey).Item)
        End If
    End Sub
#End Region

#Region "Exchange Between Nodes"
    ''' <summary>
    ''' Swaps the order of two siblings in the cache only. Grid rows keep their order until the
    ''' parent is reloaded with LoadTreeLeaf. Both nodes must have the same parent row; top-level
    ''' rows are looked up under lsEmptyFNodeKey.
    ''' </summary>
    Public Sub ExchangeNodeKey(lsNodeKey1 As String, lsNodeKey2 As String, Optional lsEmptyFNodeKey As String = "Root")
        '1.交换在父节点 ParentChildrenNodeKeyMapping 中的位置
        If ParentChildrenNodeKeyMapping.ContainsKey(lsNodeKey1) AndAlso ParentChildrenNodeKeyMapping.ContainsKey(lsNodeKey2) Then
            ' Compares the grid parents of both rows, so both nodes need rows. A top-level parent
            ' is expected to be 0, which GetNodeKey turns into an empty string and the next line
            ' replaces with lsEmptyFNodeKey.
            If ExGrid.Items.ItemParent(GetItem(lsNodeKey1)) = ExGrid.Items.ItemParent(GetItem(lsNodeKey2)) Then
                Dim lsFNodeKey As String = GetNodeKey(ExGrid.Items.ItemParent(GetItem(lsNodeKey1)))
                If String.IsNullOrEmpty(lsFNodeKey) Then lsFNodeKey = lsEmptyFNodeKey
                If ParentChildrenNodeKeyMapping(lsFNodeKey).Contains(lsNodeKey1) AndAlso ParentChildrenNodeKeyMapping(lsFNodeKey).Contains(lsNodeKey2) Then
                    Dim liIndex1, liIndex2 As Integer
                    ' The scan records each key's position. Example: in [A, B, C], A and C are
                    ' found at 0 and 2, and the swap leaves [C, B, A]. Passing the same key twice
                    ' leaves the list unchanged.
                    For liIndex As Integer = 0 To ParentChildrenNodeKeyMapping(lsFNodeKey).Count - 1
                        If ParentChildrenNodeKeyMapping(lsFNodeKey)(liIndex) = lsNodeKey1 Then
                            liIndex1 = liIndex
                        End If

                        If ParentChildrenNodeKeyMapping(lsFNodeKey)(liIndex) = lsNodeKey2 Then
                            liIndex2 = liIndex
                        End If
                    Next

                    If liIndex1 >= 0 AndAlso liIndex2 >= 0 Then
                        ParentChildrenNodeKeyMapping(lsFNodeKey)(liIndex1) = lsNodeKey2
                        ParentChildrenNodeKeyMapping(lsFNodeKey)(liIndex2) = lsNodeKey1
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Get ItemNodeKeyMapping"
    ''' <summary>
    ''' Row 0 and unmapped rows both give String.Empty, never Nothing. ExchangeNodeKey and
    ''' RemoveItemByItem depend on this empty result.
    ''' </summary>
    Public Function GetNodeKey(liItem As Integer) As String
        Dim lsResult As String = String.Empty
        If liItem = 0 Then
        Else
            If ItemNodeKeyMapping.ContainsKey(liItem) Then
                lsResult = ItemNodeKeyMapping(liItem)
            Else
            End If
        End If

        Return lsResult
    End Function

#End Region

#Region "Get & Set Offset"
    ''' <summary>
    ''' Returns the cached object itself, so changing its fields (such as Offset) changes the cache.
    ''' A Nothing key makes Dictionary.ContainsKey throw ArgumentNullException.
    ''' </summary>
    Public Function GetItemData(lsNodeKey As String) As ExGridTreeItemData
        If NodeKeyItemDataMapping.ContainsKey(lsNodeKey) Then
            Return NodeKeyItemDataMapping(lsNodeKey)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Finds only rows that are currently mapped; a handle from before a reload or removal returns
    ''' Nothing.
    ''' </summary>
    Public Function GetItemData(liItem As Integer) As ExGridTreeItemData
        If ItemNodeKeyMapping.ContainsKey(liItem) Then
            Return NodeKeyItemDataMapping(Me.GetNodeKey(liItem))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds one to liLevel for the row and for each ancestor above it, so passing 0 gives a 1-based
    ''' depth. Example: for a child of a top-level row, the first call reaches 1 and the parent's
    ''' call reaches 2; that parent reports 0, so the result is 2. If the row or any ancestor is
    ''' unmapped, the -1 from that level becomes the result.
    ''' </summary>
    Public Function GetItemLevel(liLevel As Integer, Optional liItem As Integer = 0) As Integer
        '1.直接判断，若 Item 不存在则返回 -1
        '2.若 Item 存在，且 Item 不是根结点，则循环向上直到根结点
        If liItem = 0 Then
            ' Row 0 stands for the focused row.
            liItem = ExGrid.Items.FocusItem
        End If

        If ItemNodeKeyMapping.ContainsKey(liItem) Then
            liLevel += 1
            Dim liParent As Integer = ExGrid.Items.ItemParent(liItem)
            If liParent <> 0 Then
                liLevel = GetItemLevel(liLevel, liParent)
            End If
            Return liLevel
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' -1 marks an unmapped row. Offsets are whatever the caller passed to CacheItemData or
    ''' SetOffset, and only RemoveItemByNodeKey adjusts them.
    ''' </summary>
    Public Function GetOffset(liItem As Integer) As Integer
        Dim loItemData As ExGridTreeItemData = Me.GetItemData(liItem)
        If loItemData Is Nothing Then
            Return -1
        Else
            Return loItemData.Offset
        End If
    End Function
    ''' <summary>
    ''' Returns -1 for an unknown key; a Nothing key throws, as in GetItemData.
    ''' </summary>
    Public Function GetOffset(lsNodeKey As String) As Integer
        Dim loItemData As ExGridTreeItemData = Me.GetItemData(lsNodeKey)
        If loItemData Is Nothing Then
            Return -1
        Else
            Return loItemData.Offset
        End If
    End Function

    ''' <summary>
    ''' Unlike GetOffset, there is no check here: an unknown key throws KeyNotFoundException.
    ''' </summary>
    Public Sub SetOffset(lsNodeKey As String, liOffset As Integer)
        NodeKeyItemDataMapping(lsNodeKey).Offset = liOffset
    End Sub

    ''' <summary>
    ''' An unmapped row gives an empty key from GetNodeKey, and the lookup then throws because
    ''' CacheItemData never stores an empty key.
    ''' </summary>
    Public Sub SetOffset(liItem As Integer, liOffset As Integer)
        NodeKeyItemDataMapping(GetNodeKey(liItem)).Offset = liOffset
    End Sub

    ''' <summary>
    ''' Returns 0 both for an unknown key and for a cached node that has no row yet.
    ''' </summary>
    Public Function GetItem(lsNodeKey As String) As Integer
        Dim loItemData As ExGridTreeItemData = GetItemData(lsNodeKey)
        If loItemData Is Nothing Then
            Return 0
        Else
            Return loItemData.Item
        End If
    End Function


    ''' <summary>
    ''' Returns the live cached list, not a copy. Reordering or editing it changes what LoadTreeLeaf
    ''' loads, and RemoveItemByNodeKey later edits this same list.
    ''' </summary>
    Public Function GetSubNodeKeys(lsNodeKey As String) As List(Of String)
        If ParentChildrenNodeKeyMapping.ContainsKey(lsNodeKey) Then
            Return ParentChildrenNodeKeyMapping(lsNodeKey)
        Else
            Return New List(Of String)
        End If
    End Function

    ''' <summary>
    ''' The row is first mapped to its key; an unmapped row gives a new empty list.
    ''' </summary>
    Public Function GetSubNodeKeys(liItem As Integer) As List(Of String)
        If ItemNodeKeyMapping.ContainsKey(liItem) Then
            Return GetSubNodeKeys(ItemNodeKeyMapping(liItem))
        Else
            Return New List(Of String)
        End If
    End Function

#End Region

#Region "Collapse All And Expand All"
    ''' <summary>
    ''' Changes only the grid's expanded state; the cache is not read or changed.
    ''' </summary>
    Public Sub ExpandAll(Optional liItem As Integer = 0, Optional lbRecurse As Boolean = False)
        ExGrid.ExpandAll(liItem, lbRecurse, True)
    End Sub

    Public Sub CollapseAll(Optional liItem As Integer = 0, Optional lbRecurse As Boolean = False)
        ExGrid.CollapseAll(liItem, lbRecurse, True)
    End Sub

#End Region

#Region "Remove Nodes"

    ''' <summary>
    ''' Deletes a node and its whole subtree from both the grid and the cache, children first. The
    ''' callback for a node runs after its descendants are gone but while its own cache entry still
    ''' exists, so it can read the node's data. Example: removing A with children [A1, A2] calls
    ''' back A2, A1, then A.
    ''' </summary>
    Public Sub RemoveItemByNodeKey(lsNodeKey As String, Optional loCustomAction As Action(Of String) = Nothing) '删除指定节点及其下方所有节点
        If String.IsNullOrEmpty(lsNodeKey) Then
            Exit Sub
        End If

        Dim liOffset As Integer
        Dim liCachedOffset As Integer
        Dim liItem As Integer
        Dim lsCachedNodeKey As String

        '1.删除所有子节点
        If ParentChildrenNodeKeyMapping.ContainsKey(lsNodeKey) Then
            Dim loChildrenNodeKeys As List(Of String) = ParentChildrenNodeKeyMapping(lsNodeKey)
            ' Walking backwards is required because each recursive call removes the child key from
            ' this same list in step 4. Walking forwards would skip the sibling that moves into
            ' the freed index.
            For liIndex As Integer = loChildrenNodeKeys.Count - 1 To 0 Step -1
                Dim lsChildNodeKey = loChildrenNodeKeys(liIndex)
                Me.RemoveItemByNodeKey(lsChildNodeKey, loCustomAction)
            Next
        End If

        If loCustomAction Is Nothing Then

        Else
            loCustomAction(lsNodeKey)
        End If

        '2.删除自身
        ExGridExtMethods.RemoveItem(ExGrid, GetItem(lsNodeKey))

        '获取自身所在行偏移值
        liOffset = GetOffset(lsNodeKey)

        '修改其它节点的偏移值
        For liIndex As Integer = 0 To NodeKeyItemDataMapping.Count - 1
            ' Offsets above the removed node's offset drop by one to close the gap. Example:
            ' offsets A=0, B=1, C=2; removing B leaves C at 1. Because children are removed first,
            ' each removal in a subtree shifts the offsets once. Only Offset fields change, not
            ' the dictionary, so indexing through it here is allowed.
            lsCachedNodeKey = NodeKeyItemDataMapping.Keys(liIndex)
            liCachedOffset = NodeKeyItemDataMapping.Values(liIndex).Offset

            If liCachedOffset > liOffset Then
                NodeKeyItemDataMapping(lsCachedNodeKey).Offset -= 1 '偏移减一
            End If
        Next

        '3.删除节点缓存信息
        If ParentChildrenNodeKeyMapping.ContainsKey(lsNodeKey) Then
            ' This list is already empty, because each child removed itself from it in step 4 of
            ' its own recursive call.
            ParentChildrenNodeKeyMapping.Remove(lsNodeKey)
        End If

        If NodeKeyItemDataMapping.ContainsKey(lsNodeKey) Then
            ' The row handle is read from the cache entry, which still exists here, so its row-map
            ' entry can be dropped before the node data goes.
            liItem = NodeKeyItemDataMapping(lsNodeKey).Item

            If ItemNodeKeyMapping.ContainsKey(liItem) Then
                ItemNodeKeyMapping.Remove(liItem)
            End If

            NodeKeyItemDataMapping.Remove(lsNodeKey)
        End If

        '4.修改其它节点的父节点信息
        For Each loKeyValuePair In ParentChildrenNodeKeyMapping
            If loKeyValuePair.Value.Contains(lsNodeKey) Then
                loKeyValuePair.Value.Remove(lsNodeKey)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Row 0 stands for the focused row. A row not mapped to a node gives an empty key, and
    ''' RemoveItemByNodeKey then returns at once without removing anything.
    ''' </summary>
    Public Sub RemoveItemByItem(Optional liItem As Integer = 0, Optional loCustomAction As Action(Of String) = Nothing) '删除指定节点及其下方所有节点
        If liItem = 0 Then
            liItem = ExGrid.Items.FocusItem
        End If

        Dim lsNodeKey As String = Me.GetNodeKey(liItem)
        RemoveItemByNodeKey(lsNodeKey, loCustomAction)
    End Sub

#End Region

#Region "Clear Item Info"
    ''' <summary>
    ''' Recursively forgets the rows of a node and all its descendants: their handles leave the row
    ''' map and each Item returns to 0. Names, codes, offsets and child lists stay cached. Throws
    ''' KeyNotFoundException for a key that was never cached; removing an absent handle from
    ''' ItemNodeKeyMapping just returns False.
    ''' </summary>
    Private Sub ClearCachedItemInfo(lsNodeKey As String)
        Dim liItem As Integer = NodeKeyItemDataMapping(lsNodeKey).Item
        ItemNodeKeyMapping.Remove(liItem)

        NodeKeyItemDataMapping(lsNodeKey).Item = 0

        If ParentChildrenNodeKeyMapping.ContainsKey(lsNodeKey) Then
            If ParentChildrenNodeKeyMapping(lsNodeKey).Count > 0 Then
                For Each lsSubNodeKey As String In ParentChildrenNodeKeyMapping(lsNodeKey)
                    ClearCachedItemInfo(lsSubNodeKey)
                Next
            End If
        End If
    End Sub
#End Region

#Region "Delegate To"
    ''' <summary>
    ''' Each handler passes its arguments straight to the wrapper event of the same name. For ByRef
    ''' parameters such as Cancel, NewValue, Effect and KeyCode, a change made by a subscriber flows
    ''' back through RaiseEvent to the grid.
    ''' </summary>
    Private Sub ExGrid_AddColumn(Column As Column) Handles ExGrid.AddColumn
        RaiseEvent AddColumn(Column)
    End Sub

    Private Sub ExGrid_AddGroupItem(Item As Integer) Handles ExGrid.AddGroupItem
        RaiseEvent AddGroupItem(Item)
    End Sub

    ''' <summary>
    ''' The maps are not touched here; LoadTreeLeaf fills them with the handle that AddItem or
    ''' InsertItem returns.
    ''' </summary>
    Private Sub ExGrid_AddItem(Item As Integer) Handles ExGrid.AddItem
        RaiseEvent AddItem(Item)
    End Sub

    Private Sub ExGrid_AfterExpandItem(Item As Integer) Handles ExGrid.AfterExpandItem
        RaiseEvent AfterExpandItem(Item)
    End Sub

    Private Sub ExGrid_AnchorClick(AnchorID As String, Options As String) Handles ExGrid.AnchorClick
        RaiseEvent AnchorClick(AnchorID, Options)
    End Sub

    Private Sub ExGrid_BeforeExpandItem(Item As Integer, ByRef Cancel As Object) Handles ExGrid.BeforeExpandItem
        RaiseEvent BeforeExpandItem(Item, Cancel)
    End Sub

    Private Sub ExGrid_ButtonClick(Item As Integer, ColIndex As Integer, Key As Object) Handles ExGrid.ButtonClick
        RaiseEvent ButtonClick(Item, ColIndex, Key)
    End Sub

    Private Sub ExGrid_CellImageClick(Item As Integer, ColIndex As Integer) Handles ExGrid.CellImageClick
        RaiseEvent CellImageClick(Item, ColIndex)
    End Sub

    Private Sub ExGrid_CellStateChanged(Item As Integer, ColIndex As Integer) Handles ExGrid.CellStateChanged
        RaiseEvent CellStateChanged(Item, ColIndex)
    End Sub

    ''' <summary>
    ''' A subscriber can replace NewValue by reference. The cached Name and Code are not updated by
    ''' a grid edit.
    ''' </summary>
    Private Sub ExGrid_Change(Item As Integer, ColIndex As Integer, ByRef NewValue As Object) Handles ExGrid.Change
        RaiseEvent Change(Item, ColIndex, NewValue)
    End Sub

    Private Sub ExGrid_Click() Handles ExGrid.Click
        RaiseEvent Click()
    End Sub

    Private Sub ExGrid_ColumnClick(Column As Column) Handles ExGrid.ColumnClick
        RaiseEvent ColumnClick(Column)
    End Sub

    Private Sub ExGrid_DblClick(Shift As Short, X As Integer, Y As Integer) Handles ExGrid.DblClick
        RaiseEvent DblClick(Shift, X, Y)
    End Sub

    Private Sub ExGrid_EditOpen() Handles ExGrid.EditOpen
        RaiseEvent EditOpen()
    End Sub

    Private Sub ExGrid_Error([Error] As Integer, Description As String) Handles ExGrid.Error
        RaiseEvent [Error]([Error], Description)
    End Sub

    Private Sub ExGrid_Event(EventID As Integer) Handles ExGrid.Event
        RaiseEvent [Event](EventID)
    End Sub

    Private Sub ExGrid_FilterChange() Handles ExGrid.FilterChange
        RaiseEvent FilterChange()
    End Sub

    Private Sub ExGrid_FilterChanging() Handles ExGrid.FilterChanging
        RaiseEvent FilterChanging()
    End Sub

    Private Sub ExGrid_FocusChanged() Handles ExGrid.FocusChanged
        RaiseEvent FocusChanged()
    End Sub

    Private Sub ExGrid_FormatColumn(Item As Integer, ColIndex As Integer, ByRef Value As Object) Handles ExGrid.FormatColumn
        RaiseEvent FormatColumn(Item, ColIndex, Value)
    End Sub

    Private Sub ExGrid_HyperLinkClick(Item As Integer, ColIndex As Integer) Handles ExGrid.HyperLinkClick
        RaiseEvent HyperLinkClick(Item, ColIndex)
    End Sub

    Private Sub ExGrid_ItemOleEvent(Item As Integer, Ev As OleEvent) Handles ExGrid.ItemOleEvent
        RaiseEvent ItemOleEvent(Item, Ev)
    End Sub

    Private Sub ExGrid_KeyDown(ByRef KeyCode As Short, Shift As Short) Handles ExGrid.KeyDown
        RaiseEvent KeyDown(KeyCode, Shift)
    End Sub

    Private Sub ExGrid_KeyPress(ByRef KeyAscii As Short) Handles ExGrid.KeyPress
        RaiseEvent KeyPress(KeyAscii)
    End Sub

    Private Sub ExGrid_KeyUp(ByRef KeyCode As Short, Shift As Short) Handles ExGrid.KeyUp
        RaiseEvent KeyUp(KeyCode, Shift)
    End Sub

    Private Sub ExGrid_LayoutChanged() Handles ExGrid.LayoutChanged
        RaiseEvent LayoutChanged()
    End Sub

    Private Sub ExGrid_MouseDown(Button As Short, Shift As Short, X As Integer, Y As Integer) Handles ExGrid.MouseDown
        RaiseEvent MouseDown(Button, Shift, X, Y)
    End Sub

    Private Sub ExGrid_MouseMove(Button As Short, Shift As Short, X As Integer, Y As Integer) Handles ExGrid.MouseMove
        RaiseEvent MouseMove(Button, Shift, X, Y)
    End Sub

    Private Sub ExGrid_MouseUp(Button As Short, Shift As Short, X As Integer, Y As Integer) Handles ExGrid.MouseUp
        RaiseEvent MouseUp(Button, Shift, X, Y)
    End Sub

    Private Sub ExGrid_OffsetChanged(Horizontal As Boolean, NewVal As Integer) Handles ExGrid.OffsetChanged
        RaiseEvent OffsetChanged(Horizontal, NewVal)
    End Sub

    Private Sub ExGrid_OLECompleteDrag(Effect As Integer) Handles ExGrid.OLECompleteDrag
        RaiseEvent OLECompleteDrag(Effect)
    End Sub

    Private Sub ExGrid_OLEDragDrop(Data As ExDataObject, ByRef Effect As Integer, Button As Short, Shift As Short, X As Integer, Y As Integer) Handles ExGrid.OLEDragDrop
        RaiseEvent OLEDragDrop(Data, Effect, Button, Shift, X, Y)
    End Sub

    Private Sub ExGrid_OLEDragOver(Data As ExDataObject, ByRef Effect As Integer, Button As Short, Shift As Short, X As Integer, Y As Integer, State As Short) Handles ExGrid.OLEDragOver
        RaiseEvent OLEDragOver(Data, Effect, Button, Shift, X, Y, State)
    End Sub

    Private Sub ExGrid_OLEGiveFeedback(Effect As Integer, ByRef DefaultCursors As Boolean) Handles ExGrid.OLEGiveFeedback
        RaiseEvent OLEGiveFeedback(Effect, DefaultCursors)
    End Sub

    Private Sub ExGrid_OLESetData(Data As ExDataObject, Format As Short) Handles ExGrid.OLESetData
        RaiseEvent OLESetData(Data, Format)
    End Sub

    Private Sub ExGrid_OLEStartDrag(Data As ExDataObject, ByRef AllowedEffects As Integer) Handles ExGrid.OLEStartDrag
        RaiseEvent OLEStartDrag(Data, AllowedEffects)
    End Sub

    Private Sub ExGrid_OversizeChanged(Horizontal As Boolean, NewVal As Integer) Handles ExGrid.OversizeChanged
        RaiseEvent OversizeChanged(Horizontal, NewVal)
    End Sub

    Private Sub ExGrid_RClick() Handles ExGrid.RClick
        RaiseEvent RClick()
    End Sub

    Private Sub ExGrid_RemoveColumn(Column As Column) Handles ExGrid.RemoveColumn
        RaiseEvent RemoveColumn(Column)
    End Sub

    ''' <summary>
    ''' The cache is not updated from this handler; only RemoveItemByNodeKey and LoadTreeLeaf keep
    ''' the maps in step with removed rows.
    ''' </summary>
    Private Sub ExGrid_RemoveItem(Item As Integer) Handles ExGrid.RemoveItem
        RaiseEvent RemoveItem(Item)
    End Sub

    Private Sub ExGrid_ScrollButtonClick(ScrollBar As ScrollBarEnum, ScrollPart As ScrollPartEnum) Handles ExGrid.ScrollButtonClick
        RaiseEvent ScrollButtonClick(ScrollBar, ScrollPart)
    End Sub

    Private Sub ExGrid_SelectionChanged() Handles ExGrid.SelectionChanged
        RaiseEvent SelectionChanged()
    End Sub

    Private Sub ExGrid_Sort() Handles ExGrid.Sort
        RaiseEvent Sort()
    End Sub

    ''' <summary>
    ''' Visible, X and Y come back from subscribers by reference, while CX and CY are passed by
    ''' value.
    ''' </summary>
    Private Sub ExGrid_ToolTip(Item As Integer, ColIndex As Integer, ByRef Visible As Boolean, ByRef X As Integer, ByRef Y As Integer, CX As Integer, CY As Integer) Handles ExGrid.ToolTip
        RaiseEvent ToolTip(Item, ColIndex, Visible, X, Y, CX, CY)
    End Sub

    Private Sub ExGrid_UserEditorClose([Object] As Object, Item As Integer, ColIndex As Integer) Handles ExGrid.UserEditorClose
        RaiseEvent UserEditorClose([Object], Item, ColIndex)
    End Sub

    Private Sub ExGrid_UserEditorOleEvent([Object] As Object, Ev As OleEvent, ByRef CloseEditor As Boolean, Item As Integer, ColIndex As Integer) Handles ExGrid.UserEditorOleEvent
        RaiseEvent UserEditorOleEvent([Object], Ev, CloseEditor, Item, ColIndex)
    End Sub

    Private Sub ExGrid_UserEditorOpen([Object] As Object, Item As Integer, ColIndex As Integer) Handles ExGrid.UserEditorOpen
        RaiseEvent UserEditorOpen([Object], Item, ColIndex)
    End Sub

    ''' <summary>
    ''' Cancel set by a subscriber returns to the grid by reference. NewValue is passed by value, so
    ''' a subscriber cannot replace it here.
    ''' </summary>
    Private Sub ExGrid_ValidateValue(Item As Integer, ColIndex As Integer, NewValue As Object, ByRef Cancel As Boolean) Handles ExGrid.ValidateValue
        RaiseEvent ValidateValue(Item, ColIndex, NewValue, Cancel)
    End Sub

#End Region
End Class
End Namespace
