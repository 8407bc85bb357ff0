' Maps SQL query results into typed values or objects, and runs actions on child business objects.
' ExecuteQuery hands a callback to UDOExt's own ExecuteQuery, and that callback receives the
' result DataTable. For scalar types it converts the first column, and for classes it fills public
' properties by column name. ExecuteScalar takes the first element of that list, GetNameByCode
' builds a lookup query, and ExecuteObjectAction creates a business object for a code and writes
' an action to it.
Imports System.Runtime.CompilerServices

Namespace boUDOExt

Public Module UDOExtExtMethods

    <Extension()>
    Public Function ExecuteScalar(Of T)(loUDOExt As UDOExt, lsQuery As String, Optional lbRemoveUdfPrefix As Boolean = False) As T
        ' FirstOrDefault gives T's default when there are no rows, for example 0 for Integer or
        ' Nothing for String, so an empty result looks the same as a real 0.
        Return loUDOExt.ExecuteQuery(Of T)(lsQuery, lbRemoveUdfPrefix).FirstOrDefault()
    End Function

    <Extension()>
    Public Function ExecuteQuery(Of T)(loUDOExt As UDOExt, lsQuery As String, Optional lbRemoveUdfPrefix As Boolean = False) As List(Of T)
        Dim llst_Ret As New List(Of T)
        loUDOExt.ExecuteQuery(lsQuery,
                              Sub(loDt_Sql As DataTable)
                                  If loDt_Sql.Rows.Count = 0 Then
                                      Exit Sub
                                  End If
                                  Dim lo_Type = GetType(T)
                                  ' Value types and String are treated as scalars: only column 0
                                  ' of each row is converted to T, and any other columns are
                                  ' ignored.
                                  If (Not lo_Type.IsClass) OrElse lo_Type Is GetType(String) Then
                                      For i As Integer = 0 To loDt_Sql.Rows.Count - 1
                                          llst_Ret.Add(CType(loDt_Sql.GetValue(0, i), T))
                                      Next
                                  Else
                                      ' A deferred LINQ query that matches public instance
                                      ' properties to columns by exact name; it is enumerated
                                      ' again for every row in the loop below.
                                      Dim lo_PropertyInfos = From ls_pi In lo_Type.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                                                             Where loDt_Sql.Columns.Exists(ls_pi.Name)
                                      Dim lo_PropertyInfoUs As IEnumerable(Of Reflection.PropertyInfo) = Nothing
                                      If lbRemoveUdfPrefix Then
                                          lo_PropertyInfoUs = From ls_pi In lo_Type.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                                                              Where loDt_Sql.Columns.Exists($"U_{ls_pi.Name}")
                                      End If
                                      For i As Integer = 0 To loDt_Sql.Rows.Count - 1
                                          ' GetValueYOrN below reads Rows.Offset, so without this
                                          ' step every object would take row 0's flag values.
                                          loDt_Sql.Rows.Offset = i
                                          ' T needs a public parameterless constructor, because
                                          ' Activator.CreateInstance throws otherwise.
                                          Dim lo_Ret As T = CType(Activator.CreateInstance(lo_Type), T)
                                          For Each lo_PropertyInfo In lo_PropertyInfos
                                              ' A Boolean property fed from a Yes/No column is
                                              ' True only for Y; every other property receives the
                                              ' raw GetValue result, so that value must be
                                              ' assignable to the property or SetValue throws.
                                              If lo_PropertyInfo.PropertyType Is GetType(Boolean) AndAlso loDt_Sql.Columns(lo_PropertyInfo.Name).Type = BoFieldsType.ft_YesNo Then
                                                  lo_PropertyInfo.SetValue(lo_Ret, loDt_Sql.GetValueYOrN(lo_PropertyInfo.Name) = "Y")
                                              Else
                                                  lo_PropertyInfo.SetValue(lo_Ret, loDt_Sql.GetValue(lo_PropertyInfo.Name))
                                              End If
                                          Next
                                          ' Prefixed columns are applied after the exact-name
                                          ' pass, so when both Status and U_Status exist, the
                                          ' property Status ends up with the U_Status value.
                                          If lbRemoveUdfPrefix Then
                                              For Each lo_PropertyInfo In lo_PropertyInfoUs
                                                  Dim lsUColName As String = $"U_{lo_PropertyInfo.Name}"
                                                  If lo_PropertyInfo.PropertyType Is GetType(Boolean) AndAlso loDt_Sql.Columns(lsUColName).Type = BoFieldsType.ft_YesNo Then
                                                      lo_PropertyInfo.SetValue(lo_Ret, loDt_Sql.GetValueYOrN(lsUColName) = "Y")
                                                  Else
                                                      lo_PropertyInfo.SetValue(lo_Ret, loDt_Sql.GetValue(lsUColName))
                                                  End If
                                              Next
                                          End If
                                          llst_Ret.Add(lo_Ret)
                                      Next
                                  End If
                              End Sub)
        Return llst_Ret
    End Function

    <Extension()>
    Public Function GetNameByCode(loUDOExt As UDOExt, lsTableName As String, lsCodeFieldName As String, lsNameFieldName As String, lsCode As String) As String
        If String.IsNullOrEmpty(lsCode) Then
            ' An empty or Nothing code returns String.Empty without running any query.
            Return String.Empty
        End If
        ' Single quotes in the code are doubled, so a code such as A'1 becomes 'A''1' in the SQL
        ' literal.
        Dim lsQuery_Name As String = $"select t10.[{lsNameFieldName}] from [{lsTableName}] t10 (nolock) where t10.[{lsCodeFieldName}] = '{lsCode.Replace("'", "''")}'"
        Return loUDOExt.ExecuteScalar(lsQuery_Name, "")
    End Function

    ''' <summary>
    ''' loUDOExt相当于父Bo,lsCode为子对象
    ''' </summary>
    <Extension()>
    Public Function ExecuteObjectAction(loUDOExt As UDOExt, lsObjectCode As String, loActionParam As ObjectActionParam) As Boolean
        Dim lo_Bo = loUDOExt.MyBusinessObject.CreateBusinessObject(lsObjectCode)
        Return lo_Bo.ExecuteAction(loActionParam)
    End Function

    <Extension()>
    Public Function ExecuteObjectAction(loUDOExt As UDOExt, lsObjectCode As String, lsAction As String, Optional loActionParams As Object = Nothing) As Boolean
        Dim lo_ActionParam As New ObjectActionParam With {
            .Action = lsAction,
            .ActionParams = loActionParams
        }
        Return loUDOExt.ExecuteObjectAction(lsObjectCode, lo_ActionParam)
    End Function


End Module
End Namespace
