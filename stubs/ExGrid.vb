' Stand-in for the commercial ActiveX grid/tree control that ExGridTree drives, which can't be had here:
' rows kept in memory, only what ExGridTree, ExGridExtMethods and the tests call. Events its own operations
' cause are raised; those only a mouse, a keyboard or drag-and-drop would cause are declared, never raised.
Namespace Exontrol.Control
''' <summary>
''' Each enum here holds the one member that callers use, whereas the control's enums define several
''' values.
''' </summary>
Public Enum LinesAtRootEnum : exLinesAtRoot : End Enum
Public Enum CellSelectEnum : exItemSel : End Enum
Public Enum AppearanceEnum : [None2] : End Enum
Public Enum GridLinesEnum : exNoLines : End Enum
Public Enum EditTypeEnum : EditType : End Enum
Public Enum ScrollBarEnum : exVertical : End Enum
Public Enum ScrollPartEnum : exNoPart : End Enum
''' <summary>
''' These are empty here, whereas the control's OleEvent and ExDataObject carry an event's
''' parameters and drag-and-drop data.
''' </summary>
Public Class OleEvent : End Class
Public Class ExDataObject : End Class

Public Class Column
    Public Property Key As String
    Public Property Caption As String
    Public Property EditType As EditTypeEnum
    Public Property Width As Integer
    Public Property Visible As Boolean = True
End Class

Public Class Columns
    Private ReadOnly moGrid As Grid
    Private ReadOnly moColumns As New List(Of Column)

    Friend Sub New(loGrid As Grid)
        moGrid = loGrid
    End Sub

    Public Function Add(lsCaption As String) As Column
        Dim loColumn As New Column With {.Caption = lsCaption, .Key = lsCaption}
        moColumns.Add(loColumn)
        moGrid.OnAddColumn(loColumn)
        Return loColumn
    End Function

    Public Sub Clear()
        moColumns.Clear()
    End Sub

    ' A String is a column key (-1 if unknown), anything else a column index.
    Friend Function IndexOf(loColIndex As Object) As Integer
        Return If(TypeOf loColIndex Is String, moColumns.FindIndex(Function(loColumn) loColumn.Key = CStr(loColIndex)), CInt(loColIndex))
    End Function
End Class

Public Class Items
    Private Class Row
        Public Parent As Integer
        Public Children As New List(Of Integer)
        Public Values As List(Of Object)
        Public Expanded As Boolean
    End Class

    Private ReadOnly moGrid As Grid
    Private ReadOnly moRows As New Dictionary(Of Integer, Row)
    Private ReadOnly moTopItems As New List(Of Integer)
    Private ReadOnly moSelected As New HashSet(Of Integer)
    Private miNextItem As Integer = 1
    Private miFocusItem As Integer

    Friend Sub New(loGrid As Grid)
        moGrid = loGrid
    End Sub

    Private Function GetRow(liItem As Integer) As Row
        Dim loRow As Row = Nothing
        If Not moRows.TryGetValue(liItem, loRow) Then Throw New ArgumentException("No item " & liItem)
        Return loRow
    End Function

    ' The children of an item; those of 0 are the top-level items.
    Private Function ChildList(liItem As Integer) As List(Of Integer)
        Return If(liItem = 0, moTopItems, GetRow(liItem).Children)
    End Function

    Public Function AddItem(Optional loValues As Object = Nothing) As Integer
        Return InsertItem(0, Nothing, loValues)
    End Function

    ' Adds a last child of liParent (0: top level); loValues: cells or one value; loData is not kept.
    Public Function InsertItem(liParent As Integer, loData As Object, Optional loValues As Object = Nothing) As Integer
        Dim liItem As Integer = miNextItem
        ChildList(liParent).Add(liItem)
        miNextItem += 1
        Dim loCells As IEnumerable(Of Object) = If(TypeOf loValues Is Array, CType(loValues, Array).Cast(Of Object)(), {loValues})
        moRows.Add(liItem, New Row With {.Parent = liParent, .Values = loCells.ToList()})
        moGrid.OnAddItem(liItem)
        Return liItem
    End Function

    ' Removes one item; one that still has children throws.
    Public Sub RemoveItem(liItem As Integer)
        Dim loRow As Row = GetRow(liItem)
        If loRow.Children.Count > 0 Then Throw New InvalidOperationException("Item " & liItem & " has children")
        ChildList(loRow.Parent).Remove(liItem)
        moRows.Remove(liItem)
        moGrid.OnRemoveItem(liItem)
        If moSelected.Remove(liItem) Then moGrid.OnSelectionChanged()
        If miFocusItem = liItem Then
            miFocusItem = 0
            moGrid.OnFocusChanged()
        End If
    End Sub

    Public Sub RemoveAllItems()
        For Each liItem As Integer In ItemsFrom(0).AsEnumerable().Reverse()
            RemoveItem(liItem)
        Next
    End Sub

    ' Descendants from the top, each parent before its children.
    Private Function ItemsFrom(liItem As Integer) As List(Of Integer)
        Dim loResult As New List(Of Integer)
        For Each liChild As Integer In ChildList(liItem)
            loResult.Add(liChild)
            loResult.AddRange(ItemsFrom(liChild))
        Next
        Return loResult
    End Function

    Public ReadOnly Property ItemCount As Integer
        Get
            Return moRows.Count
        End Get
    End Property

    ' Rows counted from the top, collapsed or not.
    Public ReadOnly Property ItemByIndex(liIndex As Integer) As Integer
        Get
            Return ItemsFrom(0)(liIndex)
        End Get
    End Property

    Public ReadOnly Property ItemParent(liItem As Integer) As Integer
        Get
            Return If(liItem = 0, 0, GetRow(liItem).Parent)
        End Get
    End Property

    ' The first child, or for 0 the first top-level item; 0 when there is none.
    Public ReadOnly Property ItemChild(liItem As Integer) As Integer
        Get
            Return ChildList(liItem).FirstOrDefault()
        End Get
    End Property

    ' The next item under the same parent, or 0.
    Public ReadOnly Property NextSiblingItem(liItem As Integer) As Integer
        Get
            Dim loSiblings As List(Of Integer) = ChildList(GetRow(liItem).Parent)
            Return loSiblings.ElementAtOrDefault(loSiblings.IndexOf(liItem) + 1)
        End Get
    End Property

    Public ReadOnly Property FocusItem As Integer
        Get
            Return miFocusItem
        End Get
    End Property

    ' Selecting also focuses the item; with Grid.SingleSel it unselects the others.
    Public Property SelectItem(liItem As Integer) As Boolean
        Get
            Return GetRow(liItem) IsNot Nothing AndAlso moSelected.Contains(liItem)
        End Get
        Set(lbValue As Boolean)
            GetRow(liItem)
            Dim lbOthers As Boolean = lbValue AndAlso moGrid.SingleSel AndAlso moSelected.RemoveWhere(Function(liOther) liOther <> liItem) > 0
            If If(lbValue, moSelected.Add(liItem), moSelected.Remove(liItem)) OrElse lbOthers Then moGrid.OnSelectionChanged()
            If lbValue AndAlso miFocusItem <> liItem Then
                miFocusItem = liItem
                moGrid.OnFocusChanged()
            End If
        End Set
    End Property

    ' A change raises BeforeExpandItem (Cancel = True keeps the item as it was), then AfterExpandItem.
    Public Property ExpandItem(liItem As Integer) As Boolean
        Get
            Return GetRow(liItem).Expanded
        End Get
        Set(lbValue As Boolean)
            Dim loRow As Row = GetRow(liItem)
            If loRow.Expanded = lbValue OrElse moGrid.OnBeforeExpandItem(liItem) Then Exit Property
            loRow.Expanded = lbValue
            moGrid.OnAfterExpandItem(liItem)
        End Set
    End Property

    ' loColIndex is a column index or key; a cell never set reads as Nothing.
    Public Property CellValue(liItem As Integer, loColIndex As Object) As Object
        Get
            Return GetRow(liItem).Values.ElementAtOrDefault(moGrid.Columns.IndexOf(loColIndex))
        End Get
        Set(loValue As Object)
            Dim loValues As List(Of Object) = GetRow(liItem).Values
            Dim liIndex As Integer = moGrid.Columns.IndexOf(loColIndex)
            Do While loValues.Count <= liIndex
                loValues.Add(Nothing)
            Loop
            loValues(liIndex) = loValue
        End Set
    End Property
End Class

Public Class Grid
    Public Event AddColumn(Column As Column)
    Public Event AddGroupItem(Item As Integer)
    Public Event AddItem(Item As Integer)
    Public Event AfterExpandItem(Item As Integer)
    Public Event AnchorClick(AnchorID As String, Options As String)
    Public Event BeforeExpandItem(Item As Integer, ByRef Cancel As Object)
    Public Event ButtonClick(Item As Integer, ColIndex As Integer, Key As Object)
    Public Event CellImageClick(Item As Integer, ColIndex As Integer)
    Public Event CellStateChanged(Item As Integer, ColIndex As Integer)
    Public Event Change(Item As Integer, ColIndex As Integer, ByRef NewValue As Object)
    Public Event Click()
    Public Event ColumnClick(Column As Column)
    Public Event DblClick(Shift As Short, X As Integer, Y As Integer)
    Public Event EditOpen()
    Public Event [Error]([Error] As Integer, Description As String)
    Public Event [Event](EventID As Integer)
    Public Event FilterChange()
    Public Event FilterChanging()
    Public Event FocusChanged()
    Public Event FormatColumn(Item As Integer, ColIndex As Integer, ByRef Value As Object)
    Public Event HyperLinkClick(Item As Integer, ColIndex As Integer)
    Public Event ItemOleEvent(Item As Integer, Ev As OleEvent)
    Public Event KeyDown(ByRef KeyCode As Short, Shift As Short)
    Public Event KeyPress(ByRef KeyAscii As Short)
    Public Event KeyUp(ByRef KeyCode As Short, Shift As Short)
    Public Event LayoutChanged()
    Public Event MouseDown(Button As Short, Shift As Short, X As Integer, Y As Integer)
    Public Event MouseMove(Button As Short, Shift As Short, X As Integer, Y As Integer)
    Public Event MouseUp(Button As Short, Shift As Short, X As Integer, Y As Integer)
    Public Event OffsetChanged(Horizontal As Boolean, NewVal As Integer)
    Public Event OLECompleteDrag(Effect As Integer)
    Public Event OLEDragDrop(Data As ExDataObject, ByRef Effect As Integer, Button As Short, Shift As Short, X As Integer, Y As Integer)
    Public Event OLEDragOver(Data As ExDataObject, ByRef Effect As Integer, Button As Short, Shift As Short, X As Integer, Y As Integer, State As Short)
    Public Event OLEGiveFeedback(Effect As Integer, ByRef DefaultCursors As Boolean)
    Public Event OLESetData(Data As ExDataObject, Format As Short)
    Public Event OLEStartDrag(Data As ExDataObject, ByRef AllowedEffects As Integer)
    Public Event OversizeChanged(Horizontal As Boolean, NewVal As Integer)
    Public Event RClick()
    Public Event RemoveColumn(Column As Column)
    Public Event RemoveItem(Item As Integer)
    Public Event ScrollButtonClick(ScrollBar As ScrollBarEnum, ScrollPart As ScrollPartEnum)
    Public Event SelectionChanged()
    Public Event Sort()
    Public Event ToolTip(Item As Integer, ColIndex As Integer, ByRef Visible As Boolean, ByRef X As Integer, ByRef Y As Integer, CX As Integer, CY As Integer)
    Public Event UserEditorClose([Object] As Object, Item As Integer, ColIndex As Integer)
    Public Event UserEditorOleEvent([Object] As Object, Ev As OleEvent, ByRef CloseEditor As Boolean, Item As Integer, ColIndex As Integer)
    Public Event UserEditorOpen([Object] As Object, Item As Integer, ColIndex As Integer)
    Public Event ValidateValue(Item As Integer, ColIndex As Integer, NewValue As Object, ByRef Cancel As Boolean)

    Private miUpdateDepth As Integer
    Public ReadOnly Property Columns As New Columns(Me)
    Public ReadOnly Property Items As New Items(Me)

    ''' <summary>
    ''' Except SingleSel, which SelectItem reads, these properties only store their values here,
    ''' whereas in the control they change how it draws and selects.
    ''' </summary>
    Public Property LinesAtRoot As LinesAtRootEnum
    Public Property SingleSel As Boolean
    Public Property FullRowSelect As CellSelectEnum
    Public Property HideSelection As Boolean
    Public Property Appearance As AppearanceEnum
    Public Property DrawGridLines As GridLinesEnum
    Public Property MarkSearchColumn As Boolean
    Public Property AutoEdit As Boolean
    Public Property HeaderVisible As Boolean

    ' Calls nest.
    Public Sub BeginUpdate()
        ' Only the depth is counted here. The control stops painting until EndUpdate, but this
        ' class has no painting, and AddItem and other events are still raised at once while
        ' updating.
        miUpdateDepth += 1
    End Sub

    Public Sub EndUpdate()
        If miUpdateDepth > 0 Then miUpdateDepth -= 1
    End Sub

    ' True between BeginUpdate and its matching EndUpdate, for tests.
    Public ReadOnly Property IsUpdating As Boolean
        Get
            Return miUpdateDepth > 0
        End Get
    End Property

    Friend Sub OnAddColumn(loColumn As Column)
        RaiseEvent AddColumn(loColumn)
    End Sub

    Friend Sub OnAddItem(liItem As Integer)
        RaiseEvent AddItem(liItem)
    End Sub

    Friend Sub OnRemoveItem(liItem As Integer)
        RaiseEvent RemoveItem(liItem)
    End Sub

    Friend Sub OnSelectionChanged()
        RaiseEvent SelectionChanged()
    End Sub

    Friend Sub OnFocusChanged()
        RaiseEvent FocusChanged()
    End Sub

    ' Returns True when a handler cancelled.
    Friend Function OnBeforeExpandItem(liItem As Integer) As Boolean
        Dim loCancel As Object = False
        RaiseEvent BeforeExpandItem(liItem, loCancel)
        Return CBool(loCancel)
    End Function

    Friend Sub OnAfterExpandItem(liItem As Integer)
        RaiseEvent AfterExpandItem(liItem)
    End Sub
End Class
End Namespace
