Imports System.Runtime.CompilerServices
Imports Exontrol.Control

Namespace EXGRIDLib
''' <summary>
''' AddColumn and RemoveItem share their names with events of the grid, so callers reach them
''' through the module's name.
''' </summary>
Public Module ExGridExtMethods
    <Extension()>
    Public Function AddColumn(loGrid As Grid, lsKey As String, lsCaption As String, loEditType As EditTypeEnum, liWidth As Integer, lbVisible As Boolean) As Column
        Dim loColumn As Column = loGrid.Columns.Add(lsCaption)
        loColumn.Key = lsKey
        loColumn.EditType = loEditType
        loColumn.Width = liWidth
        loColumn.Visible = lbVisible
        Return loColumn
    End Function

    ''' <summary>
    ''' Removes the item with its sub-items. An item of 0 removes nothing.
    ''' </summary>
    <Extension()>
    Public Sub RemoveItem(loGrid As Grid, liItem As Integer)
        If liItem = 0 Then
            Exit Sub
        End If

        RemoveSubItems(loGrid, liItem)
        loGrid.Items.RemoveItem(liItem)
    End Sub

    ''' <summary>
    ''' Removes the item's descendants but keeps the item. An item of 0 removes nothing.
    ''' </summary>
    <Extension()>
    Public Sub RemoveSubItems(loGrid As Grid, liItem As Integer)
        If liItem = 0 Then
            Exit Sub
        End If

        Dim liChild As Integer = loGrid.Items.ItemChild(liItem)
        Do While liChild <> 0
            ' Take the next sibling before the child is gone.
            Dim liNext As Integer = loGrid.Items.NextSiblingItem(liChild)
            RemoveItem(loGrid, liChild)
            liChild = liNext
        Loop
    End Sub

    ''' <summary>
    ''' Runs the action between BeginUpdate and EndUpdate. EndUpdate runs even when the action throws.
    ''' </summary>
    <Extension()>
    Public Sub Update(loGrid As Grid, loAction As Action)
        loGrid.BeginUpdate()
        Try
            loAction.Invoke()
        Finally
            loGrid.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Expands the item, or every top-level item for 0; with lbRecurse their descendants too.
    ''' lbBatch runs it all in one BeginUpdate/EndUpdate batch.
    ''' </summary>
    <Extension()>
    Public Sub ExpandAll(loGrid As Grid, liItem As Integer, lbRecurse As Boolean, lbBatch As Boolean)
        SetExpanded(loGrid, liItem, lbRecurse, True, lbBatch)
    End Sub

    ''' <summary>
    ''' Collapses the item, or every top-level item for 0; with lbRecurse their descendants too.
    ''' lbBatch runs it all in one BeginUpdate/EndUpdate batch.
    ''' </summary>
    <Extension()>
    Public Sub CollapseAll(loGrid As Grid, liItem As Integer, lbRecurse As Boolean, lbBatch As Boolean)
        SetExpanded(loGrid, liItem, lbRecurse, False, lbBatch)
    End Sub

    Private Sub SetExpanded(loGrid As Grid, liItem As Integer, lbRecurse As Boolean, lbExpand As Boolean, lbBatch As Boolean)
        If lbBatch Then
            loGrid.Update(Sub() ExpandTree(loGrid, liItem, lbRecurse, lbExpand))
        Else
            ExpandTree(loGrid, liItem, lbRecurse, lbExpand)
        End If
    End Sub

    Private Sub ExpandTree(loGrid As Grid, liItem As Integer, lbRecurse As Boolean, lbExpand As Boolean)
        If liItem <> 0 Then
            loGrid.Items.ExpandItem(liItem) = lbExpand
        End If

        ' Item 0 stands for the top level, whose items are always handled.
        If liItem = 0 OrElse lbRecurse Then
            Dim liChild As Integer = loGrid.Items.ItemChild(liItem)
            Do While liChild <> 0
                ExpandTree(loGrid, liChild, lbRecurse, lbExpand)
                liChild = loGrid.Items.NextSiblingItem(liChild)
            Loop
        End If
    End Sub
End Module
End Namespace
