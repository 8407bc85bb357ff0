' Records an action request on a business object's current row and saves it. The parameter-object
' overload checks the action name and turns the optional payload into text. It then writes both
' into the U_Action and U_ActionParams fields through the current DataAccessGate and calls Update.
' The string overload only wraps its arguments in an ObjectActionParam and delegates.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Namespace boUDOExt
Public Module BusinessObjectExtMethods

    <Extension()>
    Public Function ExecuteAction(ByVal loBo As BusinessObject, ByVal loActionParam As ObjectActionParam) As Boolean
        If loActionParam Is Nothing Then
            Throw New UDOException(loBo, "A0E11000001", "参数""loActionParam""不能为空")
        End If
        If String.IsNullOrEmpty(loActionParam.Action) Then
            Throw New UDOException(loBo, "A0E11000002", "参数""loActionParam.Action""不能为空")
        End If

        If loActionParam.Action.Length > 50 Then
            Throw New UDOException(loBo, "A0E11000003", "参数""loActionParam.Action""长度不能超过50")
        End If

        Dim lsActionParams As String = Nothing

        If loActionParam.ActionParams IsNot Nothing Then
            ' String must be tested before IsClass because String is itself a class; otherwise a
            ' text payload such as abc would be JSON-encoded with surrounding quotes. Value types
            ' such as 5 or True go through ToString.
            If TypeOf loActionParam.ActionParams Is String Then
                lsActionParams = CStr(loActionParam.ActionParams)
            ElseIf loActionParam.ActionParams.GetType().IsClass Then
                lsActionParams = JsonConvert.SerializeObject(loActionParam.ActionParams)
            Else
                lsActionParams = loActionParam.ActionParams.ToString()
            End If
        End If

        Dim loDag As DataAccessGate = loBo.GetDAG(et_ArrayOffset.Current)
        loDag.SetValue("U_Action", loActionParam.Action)
        If Not String.IsNullOrEmpty(lsActionParams) Then
            loDag.SetValue("U_ActionParams", lsActionParams)
        End If
        ' Any nonzero result raises a UDOException carrying that code, so this method either
        ' returns True or throws and never returns False.
        Dim liRet As Integer = loBo.Update(False)
        If liRet <> 0 Then
            Throw New UDOException(loBo, liRet)
        End If
        Return True
    End Function

    <Extension()>
    Public Function ExecuteAction(ByVal loBo As BusinessObject, ByVal lsAction As String, Optional ByVal loActionParams As Object = Nothing) As Boolean
        Return loBo.ExecuteAction(New ObjectActionParam With {
                                  .Action = lsAction,
                                  .ActionParams = loActionParams})
    End Function

End Module
End Namespace
