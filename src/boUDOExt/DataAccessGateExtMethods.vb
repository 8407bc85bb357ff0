' Typed readers over a DataAccessGate row. Each group has overloads that take a column name or an
' index, with or without a row offset; the forms without an offset read loDag.Offset. The Yes/No
' readers normalise flags and the Decimal readers parse the string value. The Integer, Date and
' Double readers delegate to the gate's generic GetValue, and GetMaxId scans every record.
Imports System.Runtime.CompilerServices

Namespace boUDOExt
Public Module DataAccessGateExtMethods
    'GetValueYOrN
    <Extension()>
    Public Function GetValueYOrN(loDag As DataAccessGate, lsColumn As String, liRowIndex As Integer) As String
        ' Visual Basic compares Nothing as an empty string, so a missing value and any text other
        ' than Y, such as "N", "" or "1", all yield "N".
        Dim lsVal As String = loDag.GetValue(lsColumn, liRowIndex)
        If lsVal <> "Y" Then
            lsVal = "N"
        End If
        Return lsVal
    End Function
    <Extension()>
    Public Function GetValueYOrN(loDag As DataAccessGate, lsColumn As String) As String
        Return loDag.GetValueYOrN(lsColumn, loDag.Offset)
    End Function
    'GetValueYOrNOrNull
    <Extension()>
    Public Function GetValueYOrNOrNull(loDag As DataAccessGate, lsColumn As String, liRowIndex As Integer) As String
        Dim lsVal As String = loDag.GetValue(lsColumn, liRowIndex)
        ' Gives a three-way flag: empty, Nothing or whitespace-only values become Nothing, so
        ' callers can tell "not set" from "N"; for example "" gives Nothing, "Y" gives "Y" and "X"
        ' gives "N".
        If String.IsNullOrWhiteSpace(lsVal) Then
            lsVal = Nothing
        ElseIf lsVal <> "Y" Then
            lsVal = "N"
        End If
        Return lsVal
    End Function
    <Extension()>
    Public Function GetValueYOrNOrNull(loDag As DataAccessGate, lsColumn As String) As String
        Return loDag.GetValueYOrNOrNull(lsColumn, loDag.Offset)
    End Function
    'GetValueInteger
    <Extension()>
    Public Function GetValueInteger(loDag As DataAccessGate, lsColUid As String) As Integer
        ' Passes 0 as the last argument of the generic GetValue; the Date and Double groups below
        ' pass Nothing, which for those value types is their default value (Date.MinValue and 0).
        Return loDag.GetValue(Of Integer)(lsColUid, loDag.Offset, 0)
    End Function
    <Extension()>
    Public Function GetValueInteger(loDag As DataAccessGate, lsColUid As String, liOffset As Integer) As Integer
        Return loDag.GetValue(Of Integer)(lsColUid, liOffset, 0)
    End Function
    <Extension()>
    Public Function GetValueInteger(loDag As DataAccessGate, liColIndex As Integer) As Integer
        Return loDag.GetValue(Of Integer)(liColIndex, loDag.Offset, 0)
    End Function
    <Extension()>
    Public Function GetValueInteger(loDag As DataAccessGate, liColIndex As Integer, liOffset As Integer) As Integer
        Return loDag.GetValue(Of Integer)(liColIndex, liOffset, 0)
    End Function
    'GetDate
    <Extension()>
    Public Function GetDate(loDag As DataAccessGate, lsColUid As String) As Date
        Return loDag.GetValue(Of Date)(lsColUid, loDag.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDate(loDag As DataAccessGate, lsColUid As String, liOffset As Integer) As Date
        Return loDag.GetValue(Of Date)(lsColUid, liOffset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDate(loDag As DataAccessGate, liColIndex As Integer) As Date
        Return loDag.GetValue(Of Date)(liColIndex, loDag.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDate(loDag As DataAccessGate, liColIndex As Integer, liOffset As Integer) As Date
        Return loDag.GetValue(Of Date)(liColIndex, liOffset, Nothing)
    End Function
    'GetValueDecimal
    <Extension()>
    Public Function GetValueDecimal(loDag As DataAccessGate, lsColUid As String) As Decimal
        Dim lcRetVal As Decimal
        ' TryParse leaves lcRetVal at 0 when the text is empty, Nothing or not a number, so
        ' "12.50" returns 12.5 and "abc" returns 0; parsing follows the current culture.
        Decimal.TryParse(loDag.GetValue(lsColUid, loDag.Offset), lcRetVal)
        Return lcRetVal
    End Function
    <Extension()>
    Public Function GetValueDecimal(loDag As DataAccessGate, lsColUid As String, liOffset As Integer) As Decimal
        Dim lcRetVal As Decimal
        Decimal.TryParse(loDag.GetValue(lsColUid, liOffset), lcRetVal)
        Return lcRetVal
    End Function
    <Extension()>
    Public Function GetValueDecimal(loDag As DataAccessGate, liColIndex As Integer) As Decimal
        Dim lcRetVal As Decimal
        Decimal.TryParse(loDag.GetValue(liColIndex, loDag.Offset), lcRetVal)
        Return lcRetVal
    End Function
    <Extension()>
    Public Function GetValueDecimal(loDag As DataAccessGate, liColIndex As Integer, liOffset As Integer) As Decimal
        Dim lcRetVal As Decimal
        Decimal.TryParse(loDag.GetValue(liColIndex, liOffset), lcRetVal)
        Return lcRetVal
    End Function
    'GetValueDouble
    <Extension()>
    Public Function GetValueDouble(loDag As DataAccessGate, lsColUid As String) As Double
        Return loDag.GetValue(Of Double)(lsColUid, loDag.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDouble(loDag As DataAccessGate, lsColUid As String, liOffset As Integer) As Double
        Return loDag.GetValue(Of Double)(lsColUid, liOffset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDouble(loDag As DataAccessGate, liColIndex As Integer) As Double
        Return loDag.GetValue(Of Double)(liColIndex, loDag.Offset, Nothing)
    End Function
    <Extension()>
    Public Function GetValueDouble(loDag As DataAccessGate, liColIndex As Integer, liOffset As Integer) As Double
        Return loDag.GetValue(Of Double)(liColIndex, liOffset, Nothing)
    End Function
    'GetMaxId
    <Obsolete>
    <Extension()>
    Public Function GetMaxId(loDag As DataAccessGate, lsColUid As String) As Integer
        ' The loop reads records 0 through GetRecordsCount()-1, and the running maximum starts at
        ' 0, so an empty gate or only negative values return 0.
        Dim liRet_MaxId As Integer = 0
        Dim liVal As Integer
        For i As Integer = 0 To loDag.GetRecordsCount() - 1
            ' TryParse resets liVal to 0 on failure, so an unparsable cell never carries over the
            ' previous record's number; the values "3", "x", "7" give 7.
            Integer.TryParse(loDag.GetValue(lsColUid, i), liVal)
            If liVal > liRet_MaxId Then
                liRet_MaxId = liVal
            End If
        Next
        Return liRet_MaxId
    End Function


End Module
End Namespace
