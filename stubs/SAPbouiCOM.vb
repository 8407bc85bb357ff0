' Stand-in for the UI API (SAPbouiCOM) of the ERP client that add-ons run inside: forms, their
' business object and data sources, query data tables and matrices, kept in memory over the
' company database of CompanyDatabase.vb. Only the members that src/boUIExt calls, and what a
' caller needs to set them up.
Imports System.Globalization

Namespace SAPbouiCOM

Public Enum BoFormMode
    fm_OK_MODE
    fm_UPDATE_MODE
End Enum

Public Enum BoOrderType
    ot_RowOrder
    ot_SelectionOrder
End Enum

Public Enum BoDataBindType
    dbt_TableBinded
    dbt_Other
End Enum

Public Enum BoFieldsType
    ft_AlphaNumeric
    ft_Integer
    ft_Float
    ft_Date
End Enum

''' <summary>
''' A table filled by a query on the company database.
''' </summary>
Public Class DataTable
    Friend ReadOnly Result As New QueryResult

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Rows As New DataRows(Result)
    Public ReadOnly Property Columns As New DataColumns(Me)

    Public Sub New(lsUniqueID As String)
        UniqueID = lsUniqueID
    End Sub

    Public Sub ExecuteQuery(lsSql As String)
        CompanyDatabase.Query(lsSql, Result)
        Rows.Offset = 0
    End Sub

    Public Function GetValue(loColumn As Object, liRow As Integer) As Object
        Return Result.Rows(liRow)(Result.IndexOf(loColumn))
    End Function

    Public Function GetValue(loColumn As Object) As Object
        Return GetValue(loColumn, Rows.Offset)
    End Function

    Public Function GetValue(Of T)(loColumn As Object, liRow As Integer, loDefault As T) As T
        Return CompanyDatabase.ConvertOrDefault(GetValue(loColumn, liRow), loDefault)
    End Function

    Public Sub SetValue(loColumn As Object, liRow As Integer, loValue As Object)
        Result.Rows(liRow)(Result.IndexOf(loColumn)) = loValue
    End Sub
End Class

Public Class DataRows
    Private ReadOnly moResult As QueryResult
    Public Property Offset As Integer

    Friend Sub New(loResult As QueryResult)
        moResult = loResult
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moResult.Rows.Count
        End Get
    End Property
End Class

Public Class DataColumns
    Private ReadOnly moTable As DataTable

    Friend Sub New(loTable As DataTable)
        moTable = loTable
    End Sub

    Public Function Exists(lsName As String) As Boolean
        Return moTable.Result.IndexOf(lsName) >= 0
    End Function

    Default Public ReadOnly Property Item(lsName As String) As DataColumn
        Get
            Select Case moTable.Result.Types(moTable.Result.IndexOf(lsName))
                Case "INTEGER" : Return New DataColumn(BoFieldsType.ft_Integer)
                Case "REAL" : Return New DataColumn(BoFieldsType.ft_Float)
                Case "DATE" : Return New DataColumn(BoFieldsType.ft_Date)
                Case Else : Return New DataColumn(BoFieldsType.ft_AlphaNumeric)
            End Select
        End Get
    End Property
End Class

Public Class DataColumn
    Public ReadOnly Property Type As BoFieldsType

    Friend Sub New(leType As BoFieldsType)
        Type = leType
    End Sub
End Class

''' <summary>
''' A form's copy of one table's records, as text.
''' </summary>
Public Class DBDataSource
    Friend ReadOnly Records As TableRecords
    Public Property Offset As Integer

    Friend Sub New(lsTableName As String)
        Records = New TableRecords(lsTableName)
        Records.Load(False)
    End Sub

    Public ReadOnly Property TableName As String
        Get
            Return Records.TableName
        End Get
    End Property

    Public ReadOnly Property Size As Integer
        Get
            Return Records.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Loads all the table's records from the company database.
    ''' </summary>
    Public Sub Query()
        Records.Load(True)
        Offset = 0
    End Sub

    Public Function GetValue(loColumn As Object, liRow As Integer) As String
        Return Records.GetValue(loColumn, liRow)
    End Function

    Public Function GetValue(Of T)(loColumn As Object, liRow As Integer, loDefault As T) As T
        Return CompanyDatabase.ConvertOrDefault(GetValue(loColumn, liRow), loDefault)
    End Function

    Public Sub SetValue(loColumn As Object, liRow As Integer, lsValue As String)
        Records.SetValue(loColumn, liRow, lsValue)
    End Sub

    Public Sub SetValue(loColumn As Object, lsValue As String)
        Records.SetValue(loColumn, Offset, lsValue)
    End Sub
End Class

Public Class Form
    Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
    Public ReadOnly Property BusinessObject As BusinessObject
    Public ReadOnly Property DataSources As New FormDataSources
    Public ReadOnly Property Frozen As Boolean

    Public Sub New(Optional lsObjectType As String = "", Optional lsMainTable As String = "")
        BusinessObject = New BusinessObject(Me, lsObjectType, lsMainTable)
    End Sub

    Public Sub Freeze(lbFreeze As Boolean)
        _Frozen = lbFreeze
    End Sub
End Class

Public Class FormDataSources
    Public ReadOnly Property DBDataSources As New DBDataSources
End Class

Public Class DBDataSources
    Private ReadOnly moItems As New Dictionary(Of String, DBDataSource)(StringComparer.OrdinalIgnoreCase)

    Public Function Add(lsTableName As String) As DBDataSource
        moItems(lsTableName) = New DBDataSource(lsTableName)
        Return moItems(lsTableName)
    End Function

    Public Function Item(lsTableName As String) As DBDataSource
        Return moItems(lsTableName)
    End Function
End Class

''' <summary>
''' The business object that a form shows: its object code and main table.
''' </summary>
Public Class BusinessObject
    Public ReadOnly Property Form As Form
    Public ReadOnly Property Type As String
    Public ReadOnly Property MainTable As String

    Friend Sub New(loForm As Form, lsType As String, lsMainTable As String)
        Form = loForm
        Type = lsType
        MainTable = lsMainTable
    End Sub
End Class

''' <summary>
''' A matrix column, bound to a column (alias) of a DBDataSource or DataTable. Its cells count
''' rows from 1.
''' </summary>
Public Class Column
    Private ReadOnly moOriginalAttributes As New Dictionary(Of String, String)
    Friend ReadOnly DataSource As Object
    Friend ReadOnly [Alias] As String
    Friend ReadOnly Cells As New List(Of String)

    Public Property Editable As Boolean
    Public Property Visible As Boolean

    Friend Sub New(loDataSource As Object, lsAlias As String, lbEditable As Boolean, lbVisible As Boolean)
        DataSource = loDataSource
        [Alias] = lsAlias
        Editable = lbEditable
        Visible = lbVisible
        moOriginalAttributes("editable") = If(lbEditable, "1", "0")
        moOriginalAttributes("visible") = If(lbVisible, "1", "0")
    End Sub

    Public Property Value(liRow As Integer) As String
        Get
            Return Cells(liRow - 1)
        End Get
        Set(lsValue As String)
            Cells(liRow - 1) = lsValue
        End Set
    End Property

    ''' <summary>
    ''' The attribute as the column was first defined, whatever it was set to since.
    ''' </summary>
    Public Function GetOriginalAttributeValue(lsName As String, lbUnused As Boolean) As String
        Dim lsValue As String = ""
        moOriginalAttributes.TryGetValue(lsName, lsValue)
        Return lsValue
    End Function
End Class

Public Class Matrix
    Private ReadOnly moSelectedRows As New List(Of Integer)

    Public ReadOnly Property Parent As Object
    Public ReadOnly Property Columns As New List(Of Column)
    Public ReadOnly Property VisualRowCount As Integer

    Public Sub New(loParent As Object)
        Parent = loParent
    End Sub

    Public Function AddColumn(loDataSource As Object, lsAlias As String, Optional lbEditable As Boolean = True, Optional lbVisible As Boolean = True) As Column
        Columns.Add(New Column(loDataSource, lsAlias, lbEditable, lbVisible))
        Return Columns.Last()
    End Function

    ''' <summary>
    ''' The DBDataSources and DataTables bound to its columns.
    ''' </summary>
    Public ReadOnly Property DataSources As List(Of Object)
        Get
            Return Columns.Select(Function(loColumn) loColumn.DataSource).Where(Function(loSource) loSource IsNot Nothing).Distinct().ToList()
        End Get
    End Property

    Public ReadOnly Property DataSourceType As BoDataBindType
        Get
            Dim loSources = DataSources
            Return If(loSources.Count = 1 AndAlso TypeOf loSources(0) Is DBDataSource, BoDataBindType.dbt_TableBinded, BoDataBindType.dbt_Other)
        End Get
    End Property

    Public ReadOnly Property DataSource As Object
        Get
            Return If(DataSourceType = BoDataBindType.dbt_TableBinded, DataSources(0), Nothing)
        End Get
    End Property

    Private Shared Function SourceOffset(loSource As Object) As Integer
        Return If(TypeOf loSource Is DataTable, loSource.Rows.Offset, loSource.Offset)
    End Function

    Private Shared Function SourceValue(loSource As Object, lsAlias As String, liRow As Integer) As String
        Return Convert.ToString(loSource.GetValue(lsAlias, liRow), CultureInfo.InvariantCulture)
    End Function

    Private Iterator Function BoundColumns() As IEnumerable(Of Column)
        For Each loColumn In Columns
            If loColumn.DataSource IsNot Nothing Then Yield loColumn
        Next
    End Function

    ''' <summary>
    ''' The next selected row after liRow (0: the first), in selection or row order; -1 when none
    ''' is left.
    ''' </summary>
    Public Function GetNextSelectedRow(liRow As Integer, leOrder As BoOrderType) As Integer
        If leOrder = BoOrderType.ot_RowOrder Then
            Dim loAfter = moSelectedRows.Where(Function(liSelected) liSelected > liRow).ToList()
            Return If(loAfter.Count = 0, -1, loAfter.Min())
        End If
        Dim liIndex As Integer = If(liRow = 0, 0, moSelectedRows.IndexOf(liRow) + 1)
        If (liIndex = 0 AndAlso liRow <> 0) OrElse liIndex >= moSelectedRows.Count Then Return -1
        Return moSelectedRows(liIndex)
    End Function

    ''' <summary>
    ''' Selects or unselects that one row, leaving the others as they are.
    ''' </summary>
    Public Sub SelectRow(liRow As Integer, lbSelect As Boolean, lbMultiSelect As Boolean)
        moSelectedRows.Remove(liRow)
        If lbSelect Then moSelectedRows.Add(liRow)
    End Sub

    ''' <summary>
    ''' The row's cells into the bound sources, at their Offset.
    ''' </summary>
    Public Sub GetLineData(liRow As Integer)
        For Each loColumn In BoundColumns()
            loColumn.DataSource.SetValue(loColumn.Alias, SourceOffset(loColumn.DataSource), loColumn.Value(liRow))
        Next
    End Sub

    ''' <summary>
    ''' The bound sources, at their Offset, into the row's cells.
    ''' </summary>
    Public Sub SetLineData(liRow As Integer)
        For Each loColumn In BoundColumns()
            loColumn.Value(liRow) = SourceValue(loColumn.DataSource, loColumn.Alias, SourceOffset(loColumn.DataSource))
        Next
    End Sub

    ''' <summary>
    ''' Every row from the bound sources; the selection is cleared.
    ''' </summary>
    Public Sub LoadFromDataSource()
        moSelectedRows.Clear()
        _VisualRowCount = 0
        For Each loColumn In BoundColumns()
            Dim loSource As Object = loColumn.DataSource
            _VisualRowCount = If(TypeOf loSource Is DataTable, loSource.Rows.Count, loSource.Size)
            loColumn.Cells.Clear()
            For liRow As Integer = 0 To VisualRowCount - 1
                loColumn.Cells.Add(SourceValue(loSource, loColumn.Alias, liRow))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Every cell into the bound sources.
    ''' </summary>
    Public Sub FlushToDataSource()
        For Each loColumn In BoundColumns()
            For liRow As Integer = 1 To VisualRowCount
                loColumn.DataSource.SetValue(loColumn.Alias, liRow - 1, loColumn.Value(liRow))
            Next
        Next
    End Sub
End Class

End Namespace
