' Typed readers over a form DataTable that mirror the DataAccessGate helpers, plus string getters.
' Overloads take a column name or an index, and either an explicit row or, when it is omitted,
' loDt.Rows.Offset. Callers that loop over rows with the short forms must therefore move
' Rows.Offset first. String-based readers pass "" as the last argument to GetValue, and the
' Integer, Date and Double readers use its generic form.
Imports System.Runtime.CompilerServices

Namespace boUDOExt

Public Module DataTableExtMethods
    'GetValueString
    <Extension()>
    Public Function GetValueString(loDt As DataTable, lsColUid As String) As String
        Return loDt.GetValue(lsColUid, loDt.Rows.Offset, "")
    End Function
    <Extension()>
    Public Function GetValueString(loDt As DataTable, lsColUid As String, liOffset As Integer) As String
        Return loDt.GetValue(lsColUid, liOffset, "")
    End Function
    <Extension()>
    Public Function GetValueString(loDt As DataTable, liColIndex As Integer) As String
        Return loDt.GetValue(liColIndex, loDt.Rows.Offset, "")
    End Function
    <Extension()>
    Public Function GetValueString(loDt As DataTable, liColIndex As Integer, liOffset As Integer) As String
        Return loDt.GetValue(liColIndex, liOffset, "")
    End Function
    'GetValueYOrN
    ''' <summary>
    ''' 获取值,并转换成 Y 或N
    ''' </summary>
    <Extension()>
    Public Function GetValueYOrN(loDt As DataTable, lsColumn As String, liRowIndex As Integer) As String
        ' Only the exact value Y survives; empty, Nothing and any other text such as N or 1 become
        ' "N".
        Dim lsVal As String = loDt.GetValue(lsColumn, liRowIndex, "")
        If lsVal <> "Y" Then
            lsVal = "N"
        End If
        Return lsVal
    End Function
    <Extension()>
    Public Function GetValueYOrN(loDt As DataTable, lsColumn As String) As String
        ' Uses Rows.Offset as the row, which is why ExecuteQuery in UDOExtExtMethods sets
        ' Rows.Offset before it maps each result row onto a Boolean property.
        Return loDt.GetValueYOrN(lsColumn, loDt.Rows.Offset)
    End Function
    ''' <summary>
    ''' 获取值,并转换成 Y 或 N 或Null
    ''' </summary>
    <Extension()>
    Public Function GetValueYOrNOrNull(loDt As DataTable, lsColumn As String, liRowIndex As Integer) As String
        Dim lsVal As String = loDt.GetValue(lsColumn, liRowIndex, "")
        ' Returns Nothing for an empty or whitespace cell, which keeps "unset" apart from "N": " "
        ' gives Nothing, "Y" gives "Y" and "0" gives "N".
        If String.IsNullOrWhiteSpace(lsVal) Then
            lsVal = Nothing
        ElseIf lsVal <> "Y" Then
            lsVal = "N"
        End If
        Return lsVal
    End Function
    <Extension()>
    Public Function GetValueYOrNOrNull(loDt As DataTable, lsColumn As String) As String
        Return loDt.GetValueYOrNOrNull(lsColumn, loDt.Rows.Offset)
    End Function
    'GetValueInteger
    <Extension()>
    Public Function GetValueInteger(loDt As DataTable, lsColUid As String) As Integer
        Return loDt.GetValue(Of Integer)(lsColUid, loDt.Rows.Offset, 0)
    End Function
    <Extension()>
    Public Function GetValueInteger(loDt As DataTable, lsColUid As String, liOffset As Integer) As Integer
        Return loDt.GetValue(Of Integer)(lsColUid, liOffset, 0)
    End Function
    <Extension()>
    Public Function GetValueInteger(loDt As DataTable, liColIndex As Integer) As Integer
        Return loDt.GetValue(Of Integer)(liColIndex, loDt.Rows.Offset, 0)
    End Function
    <Extension()>
    Public Function GetValueInteger(loDt As DataTable, liColIndex As Integer, liOffset As Integer) As Integer
        Return loDt.GetValue(Of Integer)(liColIndex, liOffset, 0)
    End Function
    'GetDate
    <Extension()>
    Public Function GetDate(loDt As DataTable, lsColUid As String) As Date
        ' Nothing passed for a Date is that type's default value, Date.MinValue.
        Return loDt.GetValue(Of Date)(lsColUid, loDt.Rows.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDate(loDt As DataTable, lsColUid As String, liOffset As Integer) As Date
        Return loDt.GetValue(Of Date)(lsColUid, liOffset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDate(loDt As DataTable, liColIndex As Integer) As Date
        Return loDt.GetValue(Of Date)(liColIndex, loDt.Rows.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDate(loDt As DataTable, liColIndex As Integer, liOffset As Integer) As Date
        Return loDt.GetValue(Of Date)(liColIndex, liOffset, Nothing)
    End Function
    'GetValueDecimal
    <Extension()>
    Public Function GetValueDecimal(loDt As DataTable, lsColUid As String) As Decimal
        Dim lcRetVal As Decimal
        ' The cell is read as a string and parsed with Decimal.TryParse; on failure lcRetVal stays
        ' 0, so "7.25" yields 7.25 and "" or "n/a" yield 0, using the current culture's
        ' separators.
        Decimal.TryParse(loDt.GetValue(lsColUid, loDt.Rows.Offset, ""), lcRetVal)
        Return lcRetVal
    End Function
    <Extension()>
    Public Function GetValueDecimal(loDt As DataTable, lsColUid As String, liOffset As Integer) As Decimal
        Dim lcRetVal As Decimal
        Decimal.TryParse(loDt.GetValue(lsColUid, liOffset, ""), lcRetVal)
        Return lcRetVal
    End Function
    <Extension()>
    Public Function GetValueDecimal(loDt As DataTable, liColIndex As Integer) As Decimal
        Dim lcRetVal As Decimal
        Decimal.TryParse(loDt.GetValue(liColIndex, loDt.Rows.Offset, ""), lcRetVal)
        Return lcRetVal
    End Function
    <Extension()>
    Public Function GetValueDecimal(loDt As DataTable, liColIndex As Integer, liOffset As Integer) As Decimal
        Dim lcRetVal As Decimal
        Decimal.TryParse(loDt.GetValue(liColIndex, liOffset, ""), lcRetVal)
        Return lcRetVal
    End Function
    'GetValueDouble
    <Extension()>
    Public Function GetValueDouble(loDt As DataTable, lsColUid As String) As Double
        ' For Double, Nothing converts to 0.0, so this group and the Integer group pass the same
        ' value despite the different spelling.
        Return loDt.GetValue(Of Double)(lsColUid, loDt.Rows.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDouble(loDt As DataTable, lsColUid As String, liOffset As Integer) As Double
        Return loDt.GetValue(Of Double)(lsColUid, liOffset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDouble(loDt As DataTable, liColIndex As Integer) As Double
        Return loDt.GetValue(Of Double)(liColIndex, loDt.Rows.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDouble(loDt As DataTable, liColIndex As Integer, liOffset As Integer) As Double
        Return loDt.GetValue(Of Double)(liColIndex, liOffset, Nothing)
    End Function
    'GetMaxId
    <Obsolete>
    <Extension()>
    Public Function GetMaxId(loDt As DataTable, lsColUid As String) As Integer
        ' Starts at its default of 0 and is never lowered, so negative ids and an empty table both
        ' produce 0.
        Dim liRet_MaxId As Integer
        Dim liVal As Integer
        ' Each row is read through GetValueInteger with an explicit row index, and the loop itself
        ' never changes Rows.Offset; the values 2, 9, 4 give 9.
        For i As Integer = 0 To loDt.Rows.Count - 1
            liVal = loDt.GetValueInteger(lsColUid, i)
            If liVal > liRet_MaxId Then
                liRet_MaxId = liVal
            End If
        Next
        Return liRet_MaxId
    End Function
    'GetValueStr
    <Obsolete>
    <Extension()>
    Public Function GetValueStr(loDt As DataTable, lsColUid As String) As String
        ' Reads the same as the matching GetValueString overload; the Obsolete attribute makes the
        ' compiler warn callers of each GetValueStr form.
        Return loDt.GetValue(lsColUid, loDt.Rows.Offset, "")
    End Function
    <Obsolete>
    <Extension()>
    Public Function GetValueStr(loDt As DataTable, lsColUid As String, liOffset As Integer) As String
        Return loDt.GetValue(lsColUid, liOffset, "")
    End Function
    <Obsolete>
    <Extension()>
    Public Function GetValueStr(loDt As DataTable, liColIndex As Integer) As String
        Return loDt.GetValue(liColIndex, loDt.Rows.Offset, "")
    End Function
    <Obsolete>
    <Extension()>
    Public Function GetValueStr(loDt As DataTable, liColIndex As Integer, liOffset As Integer) As String
        Return loDt.GetValue(liColIndex, liOffset, "")
    End Function


End Module
End Namespace
