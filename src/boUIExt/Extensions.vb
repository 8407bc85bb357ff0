' Extension methods that read typed values out of SAP Business One UI DataTables and
' DBDataSources, map query results onto objects, run business-object actions through an agent
' form, and keep matrix rows, selection and line numbering consistent. The typed readers come as
' overloads by column name or index, with or without an explicit row. The forms without a row read
' at the source's current Offset, which is why ExecuteQuery and SyncLineData move Offset before
' reading. ExecuteScalar and GetNameByCode build on ExecuteQuery, which builds on the DataTable
' readers. The public ExecuteObjectAction overloads and the batch variant all go through one
' private routine that writes U_Action and U_ActionParams and saves. RefreshMatrixVisOrder reloads
' through LoadFromDataSourceEx, which reapplies the selection captured by GetSelectedRows.
Imports EXGRIDLib
Imports Newtonsoft
Namespace boUIExt

#Region " DataTable 扩展 "

''' <summary>
''' Typed readers for a DataTable; the overloads differ only in column addressing (UID or zero-based
''' index) and in whether the row is given or taken from Rows.Offset, the table's current row.
''' </summary>
Public Module DataTableExtMethods

    ''' <summary>
    ''' Reads the cell at the current row, Rows.Offset, and returns it through the String return
    ''' type; the third argument passed to GetValue is an empty string.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueString(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String) As String
        Return loDt.GetValue(lsColUid, loDt.Rows.Offset, "")
    End Function

    ''' <summary>
    ''' Same as the UID overload but with an explicit zero-based row, so it works without moving
    ''' Rows.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueString(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String, ByVal liOffset As Integer) As String
        Return loDt.GetValue(lsColUid, liOffset, "")
    End Function

    ''' <summary>
    ''' Index-based twin of the UID reader; the column index is zero-based as in the DataTable's
    ''' Columns collection.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueString(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer) As String
        Return loDt.GetValue(liColIndex, loDt.Rows.Offset, "")
    End Function

    ''' <summary>
    ''' Explicit column index and row, leaving Rows.Offset untouched.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueString(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer, ByVal liOffset As Integer) As String
        Return loDt.GetValue(liColIndex, liOffset, "")
    End Function
    ''' <summary>
    ''' 获取表单元格内容，值为是或者否
    ''' </summary>
    ''' <param name="loDt"></param>
    ''' <param name="lsColumn"></param>
    ''' <param name="liRowIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrN(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColumn As String, ByVal liRowIndex As Integer) As String
        '初始化默认值
        GetValueYOrN = loDt.GetValue(lsColumn, liRowIndex, "")
        ' The comparison is exact and case-sensitive, so only "Y" survives; "y", "Yes", "" and
        ' anything else become "N".
        If GetValueYOrN <> "Y" Then
            GetValueYOrN = "N"
        End If
    End Function

    ''' <summary>
    ''' Delegates with the table's current row, so the result follows whatever Rows.Offset was last
    ''' set to, as ExecuteQuery does per row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrN(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColumn As String) As String
        Return GetValueYOrN(loDt, lsColumn, loDt.Rows.Offset)
    End Function
    ''' <summary>
    ''' 获取表单元格内容，值为是、否、或者Null
    ''' </summary>
    ''' <param name="loDt"></param>
    ''' <param name="lsColumn"></param>
    ''' <param name="liRowIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrNOrNull(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColumn As String, ByVal liRowIndex As Integer) As String
        '初始化默认值
        GetValueYOrNOrNull = loDt.GetValue(lsColumn, liRowIndex, "")
        ' Three-way mapping: blank or whitespace-only text becomes Nothing, "Y" stays "Y", and any
        ' other text such as "X" or "y" becomes "N". This lets callers tell an unset flag apart
        ' from a negative one.
        If String.IsNullOrWhiteSpace(GetValueYOrNOrNull) Then
            GetValueYOrNOrNull = Nothing
        ElseIf GetValueYOrNOrNull <> "Y" Then
            GetValueYOrNOrNull = "N"
        End If
    End Function

    ''' <summary>
    ''' Row-less form that reads at Rows.Offset, like the other overloads in this module.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrNOrNull(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColumn As String) As String
        Return GetValueYOrNOrNull(loDt, lsColumn, loDt.Rows.Offset)
    End Function

    ''' <summary>
    ''' Integer reader at the current row; the 0 passed as the third argument matches the Integer
    ''' return type.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String) As Integer
        Return loDt.GetValue(lsColUid, loDt.Rows.Offset, 0)
    End Function

    ''' <summary>
    ''' Integer reader for an explicit zero-based row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String, ByVal liOffset As Integer) As Integer
        Return loDt.GetValue(lsColUid, liOffset, 0)
    End Function

    ''' <summary>
    ''' Integer reader by column index at Rows.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer) As Integer
        Return loDt.GetValue(liColIndex, loDt.Rows.Offset, 0)
    End Function

    ''' <summary>
    ''' Integer reader by column index and explicit row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer, ByVal liOffset As Integer) As Integer
        Return loDt.GetValue(liColIndex, liOffset, 0)
    End Function

    ''' <summary>
    ''' Date reader at the current row; DateTime.MinValue is the third argument given to GetValue.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String) As DateTime
        Return loDt.GetValue(lsColUid, loDt.Rows.Offset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Date reader for an explicit row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String, ByVal liOffset As Integer) As DateTime
        Return loDt.GetValue(lsColUid, liOffset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Date reader by column index at Rows.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer) As DateTime
        Return loDt.GetValue(liColIndex, loDt.Rows.Offset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Date reader by column index and explicit row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer, ByVal liOffset As Integer) As DateTime
        Return loDt.GetValue(liColIndex, liOffset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Decimal readers go through the string form and parse it instead of converting the raw cell
    ''' value.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String) As Decimal
        Dim ldbTem As Decimal
        ' TryParse uses the current culture and sets ldbTem to 0 when parsing fails, so "abc" or
        ' an empty cell yields 0 instead of an exception, while "12.5" yields 12.5 where "." is
        ' the decimal separator. The Boolean result is ignored.
        Decimal.TryParse(loDt.GetValueString(lsColUid, loDt.Rows.Offset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' String-then-parse reader for an explicit row; a failed parse returns 0.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String, ByVal liOffset As Integer) As Decimal
        Dim ldbTem As Decimal
        Decimal.TryParse(loDt.GetValueString(lsColUid, liOffset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' String-then-parse reader by column index at Rows.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer) As Decimal
        Dim ldbTem As Decimal
        Decimal.TryParse(loDt.GetValueString(liColIndex, loDt.Rows.Offset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' String-then-parse reader by column index and explicit row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer, ByVal liOffset As Integer) As Decimal
        Dim ldbTem As Decimal
        Decimal.TryParse(loDt.GetValueString(liColIndex, liOffset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' Double reader at the current row, passing 0.0 as the third argument.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String) As Double
        Return loDt.GetValue(lsColUid, loDt.Rows.Offset, 0.0)
    End Function

    ''' <summary>
    ''' Double reader for an explicit row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String, ByVal liOffset As Integer) As Double
        Return loDt.GetValue(lsColUid, liOffset, 0.0)
    End Function

    ''' <summary>
    ''' Double reader by column index at Rows.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer) As Double
        Return loDt.GetValue(liColIndex, loDt.Rows.Offset, 0.0)
    End Function

    ''' <summary>
    ''' Double reader by column index and explicit row.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer, ByVal liOffset As Integer) As Double
        Return loDt.GetValue(liColIndex, liOffset, 0.0)
    End Function

    ''' <summary>
    ''' 获取主键最大值
    ''' </summary>
    ''' <param name="loDt"></param>
    ''' <param name="lsColUid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    <Obsolete()>
    Public Function GetMaxId(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String) As Integer
        ' The maximum starts at 0, so an empty table or one holding only negative or zero values
        ' returns 0.
        Dim llMaxId As Integer
        Dim llTem As Integer

        ' Scans every row by explicit index, leaving Rows.Offset unchanged; for values 3, 7, 5 the
        ' result is 7.
        For lliRow As Integer = 0 To loDt.Rows.Count - 1
            llTem = loDt.GetValueInteger(lsColUid, lliRow)
            If llTem > llMaxId Then
                llMaxId = llTem
            End If
        Next

        Return llMaxId

    End Function

    ''' <summary>
    ''' Obsolete duplicates of GetValueString with identical bodies, kept alongside the newer names.
    ''' </summary>
    <Obsolete()>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueStr(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String) As String
        Return loDt.GetValue(lsColUid, loDt.Rows.Offset, "")
    End Function

    ''' <summary>
    ''' Explicit-row duplicate of GetValueString.
    ''' </summary>
    <Obsolete()>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueStr(ByVal loDt As SAPbouiCOM.DataTable, ByVal lsColUid As String, ByVal liOffset As Integer) As String
        Return loDt.GetValue(lsColUid, liOffset, "")
    End Function

    ''' <summary>
    ''' Index-based duplicate of GetValueString.
    ''' </summary>
    <Obsolete()>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueStr(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer) As String
        Return loDt.GetValue(liColIndex, loDt.Rows.Offset, "")
    End Function

    ''' <summary>
    ''' Index-and-row duplicate of GetValueString.
    ''' </summary>
    <Obsolete()>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueStr(ByVal loDt As SAPbouiCOM.DataTable, ByVal liColIndex As Integer, ByVal liOffset As Integer) As String
        Return loDt.GetValue(liColIndex, liOffset, "")
    End Function

End Module

#End Region

#Region " DBDataSource 扩展 "

''' <summary>
''' Typed readers for a DBDataSource, mirroring the DataTable module; the current row here is the
''' data source's own Offset rather than Rows.Offset.
''' </summary>
Public Module DBDataSourceExtMethods

    ''' <summary>
    ''' 获取DBDataSource中单元格的内容
    ''' </summary>
    ''' <param name="loDbds"></param>
    ''' <param name="lsColumn"></param>
    ''' <param name="liRowIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrN(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColumn As String, ByVal liRowIndex As Integer) As String

        '初始化默认值
        GetValueYOrN = loDbds.GetValue(lsColumn, liRowIndex)
        ' Exact match on "Y"; every other stored text, including empty, is reported as "N".
        If GetValueYOrN <> "Y" Then
            GetValueYOrN = "N"
        End If

    End Function

    ''' <summary>
    ''' 获取DBDataSource中单元格的内容
    ''' </summary>
    ''' <param name="loDbds"></param>
    ''' <param name="lsColumn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrN(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColumn As String) As String

        ' Reads at loDbds.Offset, the record the data source is positioned on.
        Return GetValueYOrN(loDbds, lsColumn, loDbds.Offset)

    End Function

    ''' <summary>
    ''' 获取DBDataSource中单元格的内容，值为是、否、或者Null
    ''' </summary>
    ''' <param name="loDbds"></param>
    ''' <param name="lsColumn"></param>
    ''' <param name="liRowIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrNOrNull(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColumn As String, ByVal liRowIndex As Integer) As String

        '初始化默认值
        GetValueYOrNOrNull = loDbds.GetValue(lsColumn, liRowIndex)
        ' Blank or whitespace gives Nothing, "Y" stays, and anything else maps to "N".
        If String.IsNullOrWhiteSpace(GetValueYOrNOrNull) Then
            GetValueYOrNOrNull = Nothing
        ElseIf GetValueYOrNOrNull <> "Y" Then
            GetValueYOrNOrNull = "N"
        End If

    End Function

    ''' <summary>
    ''' 获取DBDataSource中单元格的内容，值为是、否、或者Null
    ''' </summary>
    ''' <param name="loDbds"></param>
    ''' <param name="lsColumn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueYOrNOrNull(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColumn As String) As String

        ' Row-less variant positioned at loDbds.Offset.
        Return GetValueYOrNOrNull(loDbds, lsColumn, loDbds.Offset)

    End Function

    ''' <summary>
    ''' Integer reader at loDbds.Offset, passing 0 as the third argument.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String) As Integer
        Return loDbds.GetValue(lsColUid, loDbds.Offset, 0)
    End Function

    ''' <summary>
    ''' Integer reader for an explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String, ByVal liOffset As Integer) As Integer
        Return loDbds.GetValue(lsColUid, liOffset, 0)
    End Function

    ''' <summary>
    ''' Integer reader by column index at loDbds.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer) As Integer
        Return loDbds.GetValue(liColIndex, loDbds.Offset, 0)
    End Function

    ''' <summary>
    ''' Integer reader by column index and explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueInteger(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer, ByVal liOffset As Integer) As Integer
        Return loDbds.GetValue(liColIndex, liOffset, 0)
    End Function

    ''' <summary>
    ''' Date reader at loDbds.Offset, passing DateTime.MinValue as the third argument.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String) As DateTime
        Return loDbds.GetValue(lsColUid, loDbds.Offset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Date reader for an explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String, ByVal liOffset As Integer) As DateTime
        Return loDbds.GetValue(lsColUid, liOffset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Date reader by column index at loDbds.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer) As DateTime
        Return loDbds.GetValue(liColIndex, loDbds.Offset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Date reader by column index and explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDate(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer, ByVal liOffset As Integer) As DateTime
        Return loDbds.GetValue(liColIndex, liOffset, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Unlike the DataTable versions, these parse the string from the two-argument GetValue
    ''' directly.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String) As Decimal
        Dim ldbTem As Decimal
        ' A failed parse leaves ldbTem at 0, so unparsable or empty text reads as 0.
        Decimal.TryParse(loDbds.GetValue(lsColUid, loDbds.Offset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' String-then-parse reader for an explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String, ByVal liOffset As Integer) As Decimal
        Dim ldbTem As Decimal
        Decimal.TryParse(loDbds.GetValue(lsColUid, liOffset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' String-then-parse reader by column index at loDbds.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer) As Decimal
        Dim ldbTem As Decimal
        Decimal.TryParse(loDbds.GetValue(liColIndex, loDbds.Offset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' String-then-parse reader by column index and explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDecimal(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer, ByVal liOffset As Integer) As Decimal
        Dim ldbTem As Decimal
        Decimal.TryParse(loDbds.GetValue(liColIndex, liOffset), ldbTem)
        Return ldbTem
    End Function

    ''' <summary>
    ''' Double reader at loDbds.Offset, passing 0.0 as the third argument.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String) As Double
        Return loDbds.GetValue(lsColUid, loDbds.Offset, 0.0)
    End Function

    ''' <summary>
    ''' Double reader for an explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String, ByVal liOffset As Integer) As Double
        Return loDbds.GetValue(lsColUid, liOffset, 0.0)
    End Function

    ''' <summary>
    ''' Double reader by column index at loDbds.Offset.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer) As Double
        Return loDbds.GetValue(liColIndex, loDbds.Offset, 0.0)
    End Function

    ''' <summary>
    ''' Double reader by column index and explicit record number.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetValueDouble(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal liColIndex As Integer, ByVal liOffset As Integer) As Double
        Return loDbds.GetValue(liColIndex, liOffset, 0.0)
    End Function

    ''' <summary>
    ''' 获取主键最大值
    ''' </summary>
    ''' <param name="loDbds"></param>
    ''' <param name="lsColUid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    <Obsolete()>
    Public Function GetMaxId(ByVal loDbds As SAPbouiCOM.DBDataSource, ByVal lsColUid As String) As Integer
        ' Starts at 0, so an empty data source (Size 0) returns 0.
        Dim llMaxId As Integer
        Dim llTem As Integer

        For lliRow As Integer = 0 To loDbds.Size - 1
            ' Integer.TryParse sets llTem to 0 on unparsable text, so such rows never raise the
            ' maximum; rows "2", "x", "9" give 9.
            Integer.TryParse(loDbds.GetValue(lsColUid, lliRow), llTem)
            If llTem > llMaxId Then
                llMaxId = llTem
            End If
        Next

        Return llMaxId

    End Function

End Module

#End Region

''' <summary>
''' 单据动作参数
''' </summary>
Public Class ObjectActionParam

    ''' <summary>
    ''' Action name written to U_Action; ExecuteObjectAction rejects it when empty or longer than 50
    ''' characters.
    ''' </summary>
    Public Property Action As String

    ''' <summary>
    ''' Payload for U_ActionParams: a String is used as is, other class instances are serialized to
    ''' JSON, and value types use ToString.
    ''' </summary>
    Public Property ActionParams As Object

    ''' <summary>
    ''' When not empty, passed to the agent's SetMessage before the save.
    ''' </summary>
    Public Property Message As String

End Class

''' <summary>
''' Query and business-object helpers hung on FormExt; the action methods share one private routine
''' that expects an agent form already opened by ObjectAgent.RunScript.
''' </summary>
Public Module FormExtExtMethods

    ''' <summary>
    ''' Returns the first mapped item, or Default(T) when the query yields no rows (Nothing for
    ''' classes, 0 for Integer).
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteScalar(Of T)(ByVal loFormExt As FormExt, ByVal lsQuery As String, Optional ByVal lbRemoveUdfPrefix As Boolean = False) As T
        Return ExecuteQuery(Of T)(loFormExt, lsQuery, lbRemoveUdfPrefix).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The list is filled inside the callback passed to FormExt.ExecuteQuery, so it stays empty
    ''' when the callback sees no rows or is not invoked.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteQuery(Of T)(ByVal loFormExt As FormExt, ByVal lsQuery As String, Optional ByVal lbRemoveUdfPrefix As Boolean = False) As Generic.List(Of T)

        Dim loResult As Generic.List(Of T) = New Generic.List(Of T)

        loFormExt.ExecuteQuery(lsQuery,
            Sub(loDt_Sql As SAPbouiCOM.DataTable)
                If loDt_Sql.Rows.Count = 0 Then
                    Return
                End If

                Dim loType As Type = GetType(T)
                ' Value types and String are treated as scalars: each row contributes its first
                ' column, converted with CType, so the query should select the wanted value first.
                If Not loType.IsClass OrElse loType = GetType(String) Then
                    For liRow As Integer = 0 To loDt_Sql.Rows.Count - 1
                        loResult.Add(CType(loDt_Sql.GetValue(0, liRow), T))
                    Next
                Else
                    ' Only public instance properties whose names exactly match a result column
                    ' take part; other properties keep their constructed defaults.
                    Dim loProperties As Generic.IEnumerable(Of Reflection.PropertyInfo) = loType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public).Where(Function(loPropertyInfo As Reflection.PropertyInfo) loDt_Sql.Columns.Exists(loPropertyInfo.Name))
                    Dim loUdfProperties As Generic.IEnumerable(Of Reflection.PropertyInfo) = Nothing
                    If lbRemoveUdfPrefix Then
                        ' With lbRemoveUdfPrefix a property Name also matches a column U_Name, so
                        ' a class can omit the user-defined-field prefix.
                        loUdfProperties = loType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public).Where(Function(loPropertyInfo As Reflection.PropertyInfo) loDt_Sql.Columns.Exists(String.Format("U_{0}", loPropertyInfo.Name)))
                    End If

                    For liRow As Integer = 0 To loDt_Sql.Rows.Count - 1
                        ' Moving Offset is required because the Boolean path below uses the
                        ' row-less GetValueYOrN, which reads at Rows.Offset.
                        loDt_Sql.Rows.Offset = liRow
                        ' Activator.CreateInstance needs a public parameterless constructor on T.
                        Dim loItem As T = CType(Activator.CreateInstance(loType), T)

                        For Each loProperty As Reflection.PropertyInfo In loProperties
                            ' A Boolean property fed by an alphanumeric column is set True only
                            ' for "Y"; other column types are assigned as read.
                            If loProperty.PropertyType Is GetType(Boolean) AndAlso loDt_Sql.Columns.Item(loProperty.Name).Type = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric Then
                                loProperty.SetValue(loItem, loDt_Sql.GetValueYOrN(loProperty.Name) = "Y")
                            Else
                                loProperty.SetValue(loItem, loDt_Sql.GetValue(loProperty.Name))
                            End If
                        Next

                        If lbRemoveUdfPrefix Then
                            ' The prefixed mapping runs after the plain one, so when both Name and
                            ' U_Name columns exist the U_Name value wins; for example U_Active =
                            ' "Y" sets a Boolean Active to True.
                            For Each loProperty As Reflection.PropertyInfo In loUdfProperties
                                Dim lsColumn As String = String.Format("U_{0}", loProperty.Name)
                                If loProperty.PropertyType Is GetType(Boolean) AndAlso loDt_Sql.Columns.Item(lsColumn).Type = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric Then
                                    loProperty.SetValue(loItem, loDt_Sql.GetValueYOrN(lsColumn) = "Y")
                                Else
                                    loProperty.SetValue(loItem, loDt_Sql.GetValue(lsColumn))
                                End If
                            Next
                        End If

                        loResult.Add(loItem)
                    Next
                End If
            End Sub)

        Return loResult

    End Function

    ''' <summary>
    ''' Looks up one name column by code. A null or empty code returns an empty string without
    ''' running a query.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetNameByCode(ByVal loFormExt As FormExt, ByVal lsTableName As String, ByVal lsCodeFieldName As String, ByVal lsNameFieldName As String, ByVal lsCode As String) As String
        If String.IsNullOrEmpty(lsCode) Then
            Return String.Empty
        Else
            ' Table and field names have "]" doubled so they stay inside the bracketed
            ' identifiers, and the code has "'" doubled inside its quoted literal, so A'1 becomes
            ' 'A''1'. A null name argument becomes an empty string first.
            Return loFormExt.ExecuteScalar(String.Format("select t10.[{0}] from [{1}] t10 (nolock) where t10.[{2}] = '{3}'", If(lsNameFieldName, "").Replace("]", "]]"), If(lsTableName, "").Replace("]", "]]"), If(lsCodeFieldName, "").Replace("]", "]]"), lsCode.Replace("'", "''")), "")
        End If
    End Function

    ''' <summary>
    ''' Opens the object through ObjectAgent.RunScript and runs one action on the agent. The result
    ''' stays False unless the callback runs and the save leaves the form in OK mode.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteObjectAction(ByVal loFormExt As FormExt, ByVal lsObjectCode As String, ByVal loActionParam As ObjectActionParam, Optional ByVal loParentForm As SAPbouiCOM.Form = Nothing) As Boolean

        Dim lbResult As Boolean = False
        boUILib.ObjectAgent.RunScript(lsObjectCode, loParentForm,
            Sub(loObjectAgent As boUILib.ObjectAgent)
                lbResult = ExecuteObjectAction(loFormExt, loActionParam, loObjectAgent)
            End Sub)
        Return lbResult

    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteObjectAction(ByVal loFormExt As FormExt, ByVal lsObjectCode As String, ByVal lsAction As String, Optional ByVal loActionParams As Object = Nothing, Optional ByVal lsMessage As String = Nothing, Optional ByVal loParentForm As SAPbouiCOM.Form = Nothing) As Boolean
        ' Convenience overload that packs loose arguments into an ObjectActionParam.
        Return ExecuteObjectAction(loFormExt, lsObjectCode, New ObjectActionParam With {.Action = lsAction, .ActionParams = loActionParams, .Message = lsMessage}, loParentForm)
    End Function

    ''' <summary>
    ''' Runs several actions against one agent inside a single RunScript call and returns how many
    ''' succeeded.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteObjectActionBatch(ByVal loFormExt As FormExt, ByVal lsObjectCode As String, ByVal loActionParams As Generic.List(Of ObjectActionParam), Optional ByVal lbContinueWhenFailed As Boolean = False, Optional ByVal loParentForm As SAPbouiCOM.Form = Nothing) As Integer

        ' A null or empty list is rejected with UIException before the object is opened.
        If loActionParams Is Nothing OrElse loActionParams.Count = 0 Then
            Throw New UIException("B0", "B0190001", "参数""loActionParams""不能为空")
        End If

        Dim liSuccessCount As Integer = 0
        boUILib.ObjectAgent.RunScript(lsObjectCode, loParentForm,
            Sub(loObjectAgent As boUILib.ObjectAgent)
                ' Stops at the first failure unless lbContinueWhenFailed is set; with four actions
                ' where the third fails, the result is 2, or 3 if continuing and the fourth
                ' succeeds.
                For Each loActionParam As ObjectActionParam In loActionParams
                    If ExecuteObjectAction(loFormExt, loActionParam, loObjectAgent) Then
                        liSuccessCount += 1
                    ElseIf Not lbContinueWhenFailed Then
                        Exit For
                    End If
                Next
            End Sub)
        Return liSuccessCount

    End Function

    ''' <summary>
    ''' Shared worker: validates the parameter, writes it onto the main table of the agent's form,
    ''' saves, and reports success by the resulting form mode.
    ''' </summary>
    Private Function ExecuteObjectAction(ByVal loFormExt As FormExt, ByVal loActionParam As ObjectActionParam, ByVal loObjectAgent As boUILib.ObjectAgent) As Boolean

        If loActionParam Is Nothing Then
            Throw New UIException("B0", "A0E11000001", "参数""loActionParam""不能为空")
        End If
        If String.IsNullOrEmpty(loActionParam.Action) Then
            Throw New UIException("A0E", "A0E11000002", "参数""loActionParam.Action""不能为空")
        End If
        ' Action longer than 50 characters is refused before anything is written to the form.
        If loActionParam.Action.Length > 50 Then
            Throw New UIException("A0E", "A0E11000003", "参数""loActionParam.Action""长度不能超过50")
        End If

        Dim lsActionParams As String = Nothing
        If loActionParam.ActionParams IsNot Nothing Then
            ' String is tested first because String is also a class and would otherwise be
            ' serialized to JSON with surrounding quotes.
            If TypeOf loActionParam.ActionParams Is String Then
                lsActionParams = CStr(loActionParam.ActionParams)
            ElseIf loActionParam.ActionParams.GetType().IsClass Then
                ' Other class instances become JSON through Newtonsoft; value types fall through
                ' to ToString, so 42 becomes "42".
                lsActionParams = Json.JsonConvert.SerializeObject(loActionParam.ActionParams)
            Else
                lsActionParams = loActionParam.ActionParams.ToString()
            End If
        End If

        If Not String.IsNullOrEmpty(loActionParam.Message) Then
            loObjectAgent.SetMessage(loActionParam.Message, 0)
        End If

        ' The target data source is the one named by the form's business object MainTable, which
        ' is expected to carry U_Action and U_ActionParams columns.
        Dim loDbds As SAPbouiCOM.DBDataSource = loObjectAgent.Form.DataSources.DBDataSources.Item(loObjectAgent.Form.BusinessObject.MainTable)
        loDbds.SetValue("U_Action", loActionParam.Action)
        If Not String.IsNullOrEmpty(lsActionParams) Then
            ' When there is no payload this column is not written, so whatever it already holds is
            ' left in place.
            loDbds.SetValue("U_ActionParams", lsActionParams)
        End If

        ' Forcing update mode before Update(False) makes the agent save the changed fields.
        loObjectAgent.Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        loObjectAgent.Update(False)
        ' Success is inferred from the form returning to OK mode after the save; any other mode
        ' counts as failure.
        Return loObjectAgent.Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

    End Function

End Module

''' <summary>
''' Form-level helpers for SAPbouiCOM.Form.
''' </summary>
Public Module FormExtMethods

    <Obsolete()>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub FreezeForm(ByVal loForm As SAPbouiCOM.Form, ByVal loCustomActions As Action)

        ' Freeze is released in Finally, so an exception from the action still unfreezes the form.
        Try
            loForm.Freeze(True)
            loCustomActions.Invoke()
        Finally
            loForm.Freeze(False)
        End Try

    End Sub
    
End Module

''' <summary>
''' 矩阵数值，包括Matrix 与 DBDataSource
''' </summary>
Public Module MatrixExtMethods

    ''' <summary>
    ''' 返回矩阵中的勾选选中行的行号
    ''' </summary>
    ''' <param name="loMatrix"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetSelectedRows(ByVal loMatrix As SAPbouiCOM.Matrix) As Generic.List(Of Integer)

        ' Collects selected row numbers in the order the user selected them.
        GetSelectedRows = New Generic.List(Of Integer)
        Dim liRow As Integer = loMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
        ' GetNextSelectedRow is restarted from the last returned row; the loop ends at the first
        ' non-positive result, so no selection gives an empty list.
        Do While liRow > 0
            GetSelectedRows.Add(liRow)
            liRow = loMatrix.GetNextSelectedRow(liRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
        Loop

    End Function
    ''' <summary>
    ''' 判断矩阵中是否有勾选行
    ''' </summary>
    ''' <param name="loMtx"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function HasSelectedRow(ByVal loMtx As SAPbouiCOM.Matrix) As Boolean
        ' Only checks whether the first selected row in row order is positive; no rows are
        ' collected.
        Return loMtx.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_RowOrder) > 0
    End Function

    ''' <summary>
    ''' 同步DBDataSource与DataTable至指定行号，待执行完指定行后，还原DBDataSource与DataTable之CurrentIndex
    ''' </summary>
    ''' <param name="loMtx"></param>
    ''' <param name="liRow"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SyncLineData(ByVal loMtx As SAPbouiCOM.Matrix, ByVal liRow As Integer, ByVal loAction As Action, Optional ByVal lbGetLineDataFirst As Boolean = True)

        ' A null action returns at once without touching any offsets or line data.
        If loAction Is Nothing Then
            Return
        End If

        Dim lodicDbdsBeforeSwap As Generic.Dictionary(Of String, Integer) = New Generic.Dictionary(Of String, Integer)
        Dim lodicDtBeforeSwap As Generic.Dictionary(Of String, Integer) = New Generic.Dictionary(Of String, Integer)

        Dim loDbds As SAPbouiCOM.DBDataSource
        Dim loDt As SAPbouiCOM.DataTable

        Try

            ' Matrix rows are 1-based while data source offsets are 0-based, so row 3 maps to
            ' offset 2.
            Dim lliOffset As Integer = liRow - 1

            ' Each bound DBDataSource or DataTable is moved to the row's offset; the previous
            ' offset is recorded only when it differs, keyed by TableName or UniqueID.
            For Each loDsTem As Object In loMtx.DataSources
                If TypeOf loDsTem Is SAPbouiCOM.DBDataSource Then
                    loDbds = loDsTem
                    If lliOffset <> loDbds.Offset Then
                        lodicDbdsBeforeSwap.Add(loDbds.TableName, loDbds.Offset)
                        loDbds.Offset = lliOffset
                    End If
                ElseIf TypeOf loDsTem Is SAPbouiCOM.DataTable Then
                    loDt = loDsTem
                    If lliOffset <> loDt.Rows.Offset Then
                        lodicDtBeforeSwap.Add(loDt.UniqueID, loDt.Rows.Offset)
                        loDt.Rows.Offset = lliOffset
                    End If
                End If
            Next

            ' GetLineData copies the matrix row into the data sources before the action, so the
            ' action sees on-screen edits; skip it to work from the stored values.
            If lbGetLineDataFirst Then loMtx.GetLineData(liRow)
            loAction.Invoke()
            ' SetLineData writes the action's changes back to the matrix row; it is not reached
            ' when the action throws.
            loMtx.SetLineData(liRow)

        Finally
            ' Restoration runs even after an exception, and only sources that were actually moved
            ' are reset; for example a source moved from 0 to 2 goes back to 0.
            If lodicDtBeforeSwap.Count > 0 OrElse lodicDbdsBeforeSwap.Count > 0 Then
                For Each loDsTem As Object In loMtx.DataSources
                    If TypeOf loDsTem Is SAPbouiCOM.DBDataSource Then
                        loDbds = loDsTem
                        If lodicDbdsBeforeSwap.ContainsKey(loDbds.TableName) Then
                            loDbds.Offset = lodicDbdsBeforeSwap(loDbds.TableName)
                        End If
                    ElseIf TypeOf loDsTem Is SAPbouiCOM.DataTable Then
                        loDt = loDsTem
                        If lodicDtBeforeSwap.ContainsKey(loDt.UniqueID) Then
                            loDt.Rows.Offset = lodicDtBeforeSwap(loDt.UniqueID)
                        End If
                    End If
                Next
            End If
        End Try

    End Sub

    ''' <summary>
    ''' 加载数据至矩阵(保留矩阵之所选行号)
    ''' </summary>
    ''' <param name="loMatrix"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub LoadFromDataSourceEx(ByVal loMatrix As SAPbouiCOM.Matrix, Optional ByVal loForm As SAPbouiCOM.Form = Nothing)

        ' Without an explicit form the matrix's parent must be a Form, otherwise UIException is
        ' raised.
        If loForm Is Nothing Then
            If TypeOf loMatrix.Parent Is SAPbouiCOM.Form Then
                loForm = loMatrix.Parent
            Else
                Throw New UIException("M0", "Matrix", "未指定Matrix所在的窗口")
            End If
        End If
        ' Freezing hides the reload and reselection from the user; Finally unfreezes even on
        ' failure.
        loForm.Freeze(True)
        Try
            '保存
            Dim lliRows As Generic.List(Of Integer) = GetSelectedRows(loMatrix)
            ' Selection is captured before reloading and reapplied after it.
            loMatrix.LoadFromDataSource()
            '还原
            If lliRows.Count > 0 Then
                For Each liRow As Integer In lliRows
                    ' Rows beyond the reloaded VisualRowCount are skipped; a saved row 5 is
                    ' dropped when the reload yields 3 rows.
                    If liRow > 0 AndAlso liRow <= loMatrix.VisualRowCount Then
                        loMatrix.SelectRow(liRow, True, False)
                    End If
                Next
            End If

        Finally
            loForm.Freeze(False)
        End Try

    End Sub

    ''' <summary>
    ''' 刷新矩阵序号
    ''' </summary>
    ''' <param name="loMatrix"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub RefreshMatrixVisOrder(ByVal loMatrix As SAPbouiCOM.Matrix)

        ' Applies only to table-bound matrices; other binding types are left untouched.
        If loMatrix.DataSourceType = SAPbouiCOM.BoDataBindType.dbt_TableBinded Then
            Dim loDbds As SAPbouiCOM.DBDataSource = loMatrix.DataSource
            ' Flushing first keeps pending matrix edits in the data source before it is renumbered
            ' and reloaded.
            loMatrix.FlushToDataSource()
            Dim lliSize As Integer = loDbds.Size - 1
            For lliRow As Integer = 0 To lliSize
                ' VisOrder is rewritten as 1-based text matching the record position, so a Size of
                ' 3 yields "1", "2", "3".
                loDbds.SetValue("VisOrder", lliRow, (lliRow + 1).ToString())
            Next
            ' Reloads without a form argument, so the matrix's parent must be a Form.
            LoadFromDataSourceEx(loMatrix)
        End If

    End Sub

End Module

''' <summary>
''' Matrix的XML模板
''' </summary>
Public Class MatrixXmlTemplate

    ''' <summary>
    ''' 单个可编辑特性变更XML
    ''' </summary>
    Public Const CellEditableUpdateXmlTemplate = "<Cell colNum=""{0}"" editable=""{1}"" />"
    ''' <summary>
    ''' 单个Cell可见性变更XML
    ''' </summary>
    Public Const CellVisibleUpdateXmlTemplate = "<Cell colNum=""{0}"" visible=""{1}"" />"
    ''' <summary>
    ''' 单行Cell变更XML
    ''' </summary>
    Public Const RowUpdateXmlTemplate = "<Row rowNum=""{0}""><Cells>{1}</Cells></Row>"
    ''' <summary>
    ''' Matrix变更XML
    ''' </summary>
    Public Const MatrixUpdateXmlTemplate = "<CommonSetting><Rows>{0}</Rows></CommonSetting>"

End Class
End Namespace

Namespace EXGRIDLib
''' <summary>
''' 树状表格新增节点之相对位置
''' </summary>
Public Enum ExGridTreeItemAddRelationShip As Integer
    ''' <summary>
    ''' Position of a new tree node relative to an existing item; Next is bracketed because it is a
    ''' VB keyword.
    ''' </summary>
    Previous = 0
    [Next] = 1
    Child = 2
End Enum
End Namespace
