' Stand-in for the company database that the ERP client and its business-object runtime work on.
' It is one SQLite file (Microsoft.Data.Sqlite); the setting COMPANY_DB, a connection string,
' points it elsewhere. The SQL that the library sends is SQL Server's: its (nolock) table hint is
' dropped before SQLite runs it.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace SAPbouiCOM
Public Class CompanyDatabase

    Public Shared Property ConnectionString As String = If(Environment.GetEnvironmentVariable("COMPANY_DB"),
        "Data Source=" & Path.Combine(Path.GetTempPath(), "company.db"))

    ''' <summary>
    ''' Runs a statement that returns no rows, such as the DDL or the inserts that set up the
    ''' company's tables; the values go in as the parameters @p0, @p1, ...
    ''' </summary>
    Public Shared Sub Execute(lsSql As String, ParamArray loValues() As Object)
        Using loConnection = Open(), loCommand = loConnection.CreateCommand()
            loCommand.CommandText = lsSql
            For liIndex As Integer = 0 To loValues.Length - 1
                loCommand.Parameters.AddWithValue("@p" & liIndex, If(loValues(liIndex), DBNull.Value))
            Next
            loCommand.ExecuteNonQuery()
        End Using
    End Sub

    Friend Shared Function Open() As SqliteConnection
        Dim loConnection As New SqliteConnection(ConnectionString)
        loConnection.Open()
        Return loConnection
    End Function

    ''' <summary>
    ''' Runs a query into loResult: INTEGER columns give Integer, REAL Double, DATE Date, any other String; NULL
    ''' gives Nothing.
    ''' </summary>
    Friend Shared Sub Query(lsSql As String, loResult As QueryResult)
        loResult.Names.Clear()
        loResult.Types.Clear()
        loResult.Rows.Clear()
        Using loConnection = Open(), loCommand = loConnection.CreateCommand()
            loCommand.CommandText = Regex.Replace(lsSql, "\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
            Using loReader = loCommand.ExecuteReader()
                For liColumn As Integer = 0 To loReader.FieldCount - 1
                    loResult.Names.Add(loReader.GetName(liColumn))
                    loResult.Types.Add(loReader.GetDataTypeName(liColumn).Split("("c)(0).Trim().ToUpperInvariant())
                Next
                While loReader.Read()
                    Dim loRow(loReader.FieldCount - 1) As Object
                    For liColumn As Integer = 0 To loReader.FieldCount - 1
                        If loReader.IsDBNull(liColumn) Then Continue For
                        Select Case loResult.Types(liColumn)
                            Case "INTEGER" : loRow(liColumn) = CInt(loReader.GetInt64(liColumn))
                            Case "REAL" : loRow(liColumn) = loReader.GetDouble(liColumn)
                            Case "DATE" : loRow(liColumn) = loReader.GetDateTime(liColumn)
                            Case Else : loRow(liColumn) = Convert.ToString(loReader.GetValue(liColumn), CultureInfo.InvariantCulture)
                        End Select
                    Next
                    loResult.Rows.Add(loRow)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A value of the default's type, or the default when the value is empty or does not convert.
    ''' </summary>
    Friend Shared Function ConvertOrDefault(Of T)(loValue As Object, loDefault As T) As T
        If loValue Is Nothing OrElse String.IsNullOrEmpty(loValue.ToString()) Then Return loDefault
        Try
            Return CType(Convert.ChangeType(loValue, GetType(T), CultureInfo.InvariantCulture), T)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Return loDefault
        End Try
    End Function

End Class

''' <summary>
''' The columns (name and declared SQL type) and rows of a query's result.
''' </summary>
Friend Class QueryResult
    Public ReadOnly Names As New List(Of String)
    Public ReadOnly Types As New List(Of String)
    Public ReadOnly Rows As New List(Of Object())

    Public Function IndexOf(loColumn As Object) As Integer
        If TypeOf loColumn Is String Then
            Return Names.FindIndex(Function(lsName) String.Equals(lsName, loColumn, StringComparison.OrdinalIgnoreCase))
        End If
        Return CInt(loColumn)
    End Function
End Class

''' <summary>
''' The records of one table as text (NULL as ""), each saved back by insert or replace on its key.
''' </summary>
Friend Class TableRecords
    Public ReadOnly TableName As String
    Public ReadOnly Columns As New List(Of String)
    Public ReadOnly Rows As New List(Of Dictionary(Of String, String))
    Public LastErrorCode As Integer
    Public LastErrorMessage As String = ""

    Public Sub New(lsTableName As String)
        TableName = lsTableName
    End Sub

    Private ReadOnly Property QuotedTableName As String
        Get
            Return "[" & TableName.Replace("]", "]]") & "]"
        End Get
    End Property

    ''' <summary>
    ''' Reads the table's columns and, with lbRows, all its rows. A table that is not there yet
    ''' leaves both empty; saving into it then fails.
    ''' </summary>
    Public Sub Load(lbRows As Boolean)
        Columns.Clear()
        Rows.Clear()
        Try
            Using loConnection = CompanyDatabase.Open(), loCommand = loConnection.CreateCommand()
                loCommand.CommandText = "select * from " & QuotedTableName
                Using loReader = loCommand.ExecuteReader()
                    For liColumn As Integer = 0 To loReader.FieldCount - 1
                        Columns.Add(loReader.GetName(liColumn))
                    Next
                    While lbRows AndAlso loReader.Read()
                        Rows.Add(ReadRecord(loReader))
                    End While
                End Using
            End Using
        Catch ex As SqliteException
        End Try
    End Sub

    Private Function ReadRecord(loReader As SqliteDataReader) As Dictionary(Of String, String)
        Dim loRecord As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For liColumn As Integer = 0 To loReader.FieldCount - 1
            loRecord(loReader.GetName(liColumn)) = Convert.ToString(loReader.GetValue(liColumn), CultureInfo.InvariantCulture)
        Next
        Return loRecord
    End Function

    ''' <summary>
    ''' Adds a new, empty record and gives its row.
    ''' </summary>
    Public Function AddNew() As Integer
        Rows.Add(Columns.ToDictionary(Function(lsColumn) lsColumn, Function(lsColumn) "", StringComparer.OrdinalIgnoreCase))
        Return Rows.Count - 1
    End Function

    Private Function ColumnName(loColumn As Object) As String
        Return If(TypeOf loColumn Is String, CStr(loColumn), Columns(CInt(loColumn)))
    End Function

    Public Function GetValue(loColumn As Object, liRow As Integer) As String
        Dim lsValue As String = Nothing
        Rows(liRow).TryGetValue(ColumnName(loColumn), lsValue)
        Return If(lsValue, "")
    End Function

    Public Sub SetValue(loColumn As Object, liRow As Integer, lsValue As String)
        Dim lsColumn As String = ColumnName(loColumn)
        If Not Columns.Contains(lsColumn, StringComparer.OrdinalIgnoreCase) Then Columns.Add(lsColumn)
        Rows(liRow)(lsColumn) = lsValue
    End Sub

    ''' <summary>
    ''' Saves the record at liRow (an empty value as NULL, so a new record gets its key from the
    ''' database) and reads it back. Gives 0, or the database's error code, keeping its message.
    ''' </summary>
    Public Function Save(liRow As Integer) As Integer
        Dim loRecord = Rows(liRow)
        Dim loColumns As List(Of String) = loRecord.Keys.ToList()
        Try
            Using loConnection = CompanyDatabase.Open()
                Using loCommand = loConnection.CreateCommand()
                    loCommand.CommandText = String.Format("insert or replace into {0} ({1}) values ({2})", QuotedTableName,
                        String.Join(", ", loColumns.Select(Function(lsColumn) "[" & lsColumn.Replace("]", "]]") & "]")),
                        String.Join(", ", loColumns.Select(Function(lsColumn, liIndex) "@p" & liIndex)))
                    For liIndex As Integer = 0 To loColumns.Count - 1
                        Dim lsValue As String = loRecord(loColumns(liIndex))
                        loCommand.Parameters.AddWithValue("@p" & liIndex, If(String.IsNullOrEmpty(lsValue), DBNull.Value, lsValue))
                    Next
                    loCommand.ExecuteNonQuery()
                End Using
                Using loCommand = loConnection.CreateCommand()
                    loCommand.CommandText = "select * from " & QuotedTableName & " where rowid = last_insert_rowid()"
                    Using loReader = loCommand.ExecuteReader()
                        If loReader.Read() Then Rows(liRow) = ReadRecord(loReader)
                    End Using
                End Using
            End Using
            LastErrorCode = 0
            LastErrorMessage = ""
        Catch ex As SqliteException
            LastErrorCode = ex.SqliteErrorCode
            LastErrorMessage = ex.Message
        End Try
        Return LastErrorCode
    End Function

End Class
End Namespace
