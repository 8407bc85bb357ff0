' Stand-in for the business-object runtime of the ERP server, whose classes a business object's
' own code gets and src/boUDOExt extends: the business object, its data access gate, query
' tables, the object's server-side code and its exception. It works on the company database of
' CompanyDatabase.vb.
Imports SAPbouiCOM.CompanyDatabase

Namespace boUDOExt

Public Enum et_ArrayOffset
    Current
End Enum

Public Enum BoFieldsType
    ft_AlphaNumeric
    ft_Integer
    ft_Float
    ft_Date
    ft_YesNo
End Enum

''' <summary>
''' A business object of one object code; its main table is "@" and the code.
''' </summary>
Public Class BusinessObject
    Private ReadOnly moDag As DataAccessGate

    Public Sub New(lsCode As String)
        moDag = New DataAccessGate("@" & lsCode)
    End Sub

    Public ReadOnly Property LastErrorMessage As String
        Get
            Return moDag.Records.LastErrorMessage
        End Get
    End Property

    Public Function GetDAG(leOffset As et_ArrayOffset) As DataAccessGate
        Return moDag
    End Function

    ''' <summary>
    ''' Saves the record at the gate's Offset; 0, or the database's error code.
    ''' </summary>
    Public Function Update(lbUnused As Boolean) As Integer
        Return moDag.Records.Save(moDag.Offset)
    End Function

    Public Function CreateBusinessObject(lsCode As String) As BusinessObject
        Return New BusinessObject(lsCode)
    End Function
End Class

''' <summary>
''' The object's records as text: one new record, until Query loads the table's records.
''' </summary>
Public Class DataAccessGate
    Friend ReadOnly Records As SAPbouiCOM.TableRecords
    Public Property Offset As Integer

    Friend Sub New(lsTableName As String)
        Records = New SAPbouiCOM.TableRecords(lsTableName)
        Records.Load(False)
        Records.AddNew()
    End Sub

    Public Sub Query()
        Records.Load(True)
        Offset = 0
    End Sub

    Public Function GetRecordsCount() As Integer
        Return Records.Rows.Count
    End Function

    Public Function GetValue(loColumn As Object, liRow As Integer) As String
        Return Records.GetValue(loColumn, liRow)
    End Function

    Public Function GetValue(Of T)(loColumn As Object, liRow As Integer, loDefault As T) As T
        Return ConvertOrDefault(GetValue(loColumn, liRow), loDefault)
    End Function

    Public Sub SetValue(loColumn As Object, lsValue As String)
        Records.SetValue(loColumn, Offset, lsValue)
    End Sub
End Class

''' <summary>
''' The result of a query.
''' </summary>
Public Class DataTable
    Friend ReadOnly Result As New SAPbouiCOM.QueryResult

    Public ReadOnly Property Rows As New SAPbouiCOM.DataRows(Result)
    Public ReadOnly Property Columns As New DataColumns(Me)

    Friend Sub New(lsSql As String)
        Query(lsSql, Result)
    End Sub

    Public Function GetValue(loColumn As Object, liRow As Integer) As Object
        Return Result.Rows(liRow)(Result.IndexOf(loColumn))
    End Function

    Public Function GetValue(loColumn As Object) As Object
        Return GetValue(loColumn, Rows.Offset)
    End Function

    Public Function GetValue(Of T)(loColumn As Object, liRow As Integer, loDefault As T) As T
        Return ConvertOrDefault(GetValue(loColumn, liRow), loDefault)
    End Function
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
                Case "YESNO" : Return New DataColumn(BoFieldsType.ft_YesNo)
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
''' The server-side code of one business object.
''' </summary>
Public Class UDOExt
    Public ReadOnly Property MyBusinessObject As BusinessObject

    Public Sub New(loBusinessObject As BusinessObject)
        MyBusinessObject = loBusinessObject
    End Sub

    Public Sub ExecuteQuery(lsSql As String, loCallback As Action(Of DataTable))
        loCallback(New DataTable(lsSql))
    End Sub

    ''' <summary>
    ''' The first cell of the first row, or loDefault when there is no row.
    ''' </summary>
    Public Function ExecuteScalar(lsSql As String, loDefault As Object) As Object
        Dim loResult As Object = loDefault
        ExecuteQuery(lsSql, Sub(loDataTable) If loDataTable.Rows.Count > 0 Then loResult = loDataTable.GetValue(0, 0))
        Return loResult
    End Function
End Class

Public Class UDOException
    Inherits Exception

    Public ReadOnly Property Code As String

    Public Sub New(loBusinessObject As BusinessObject, lsCode As String, lsMessage As String)
        MyBase.New(lsMessage)
        Code = lsCode
    End Sub

    ''' <summary>
    ''' The message is the object's last error.
    ''' </summary>
    Public Sub New(loBusinessObject As BusinessObject, liErrorCode As Integer)
        Me.New(loBusinessObject, liErrorCode.ToString(), loBusinessObject.LastErrorMessage)
    End Sub
End Class

End Namespace
