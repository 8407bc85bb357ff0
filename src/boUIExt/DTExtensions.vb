' UI-side counterparts that run actions through a form's object agent. Each public entry point
' opens a boUILib.ObjectAgent.RunScript scope for the business object's type and form. Inside that
' callback, the private ExecuteAction checks the request and writes U_Action and U_ActionParams
' into the main table's DBDataSource. It then switches the form to update mode and calls the
' agent's Update. ExecuteActionBatch reuses one scope for a whole list, and a separate module
' reads a column's original editable and visible attributes.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Namespace boUIExt
Public Module BusinessObjectExtMethods

    <Extension()>
    Public Function ExecuteAction(ByVal loBo As BusinessObject, ByVal loActionParam As ObjectActionParam) As Boolean
        Dim lb_Ret As Boolean = False
        boUILib.ObjectAgent.RunScript(loBo.Type, loBo.Form,
                                      Sub(loObjectAgent As boUILib.ObjectAgent)
                                          ' The result leaves the RunScript callback through the
                                          ' captured local lb_Ret.
                                          lb_Ret = loBo.ExecuteAction(loActionParam, loObjectAgent)
                                      End Sub)
        Return lb_Ret
    End Function

    ''' <param name="loActionParams">类(Ext的实体)、json字符串、其他对象</param>
    <Extension()>
    Public Function ExecuteAction(ByVal loBo As BusinessObject, ByVal lsAction As String, Optional ByVal loActionParams As Object = Nothing, Optional lsMessage As String = Nothing) As Boolean
        Return loBo.ExecuteAction(New ObjectActionParam With {
                                  .Action = lsAction,
                                  .ActionParams = loActionParams,
                                  .Message = lsMessage})
    End Function

    ''' <summary>
    ''' 执行批量操作,前提条件是:相同的boSdk(LineXXX,UDOXXX,SystemXXX),相同CopyFromForm(主表),相同执行条件(如果有的话)
    ''' 如果执行不通过,会抛出异常
    ''' </summary>
    ''' <param name="loBo"></param>
    ''' <param name="loActionParams">需要检查是否有相同的Action</param>
    Public Function ExecuteActionBatch(loBo As BusinessObject, loActionParams As List(Of ObjectActionParam), Optional lbContinueWhenFailed As Boolean = False) As Integer
        If loActionParams Is Nothing OrElse loActionParams.Count = 0 Then
            Throw New UIException("B0", "B0190001", "参数""loActionParams""不能为空") '执行批量操作失败!
        End If
        ' Not declared as an extension, so it is called as ExecuteActionBatch(bo, list). It counts
        ' successes: with three items where the second fails, it returns 1 by default, or 2 when
        ' lbContinueWhenFailed is True and the third succeeds. Exceptions thrown for an item are
        ' not caught and end the batch.
        Dim liRet_SuccCount As Integer = 0
        boUILib.ObjectAgent.RunScript(loBo.Type, loBo.Form,
                                      Sub(loObjectAgent As boUILib.ObjectAgent)
                                          For Each loParam In loActionParams
                                              If loBo.ExecuteAction(loParam, loObjectAgent) Then
                                                  liRet_SuccCount += 1
                                              Else
                                                  If lbContinueWhenFailed Then
                                                      Continue For
                                                  Else
                                                      Exit For
                                                  End If
                                              End If
                                          Next
                                      End Sub)
        Return liRet_SuccCount
    End Function
    <Extension()>
    Private Function ExecuteAction(loBo As BusinessObject, loActionParam As ObjectActionParam, loObjectAgent As boUILib.ObjectAgent) As Boolean
        If loActionParam Is Nothing Then
            Throw New UIException("B0", "A0E11000001", "参数""loActionParam""不能为空")
        End If
        If String.IsNullOrEmpty(loActionParam.Action) Then
            Throw New UIException("A0E", "A0E11000002", "参数""loActionParam.Action""不能为空")
        End If

        If loActionParam.Action.Length > 50 Then
            Throw New UIException("A0E", "A0E11000003", "参数""loActionParam.Action""长度不能超过50")
        End If

        ' Starts as String.Empty and is always written below, so a call without a payload stores
        ' an empty U_ActionParams, unlike the boUDOExt version, which leaves the field untouched.
        Dim lsActionParams As String = String.Empty

        If loActionParam.ActionParams IsNot Nothing Then
            ' String is checked before IsClass so that text payloads, such as a ready-made JSON
            ' string, are stored as given instead of being serialised again as a quoted string.
            If TypeOf loActionParam.ActionParams Is String Then
                lsActionParams = CStr(loActionParam.ActionParams)
            Else
                If loActionParam.ActionParams.GetType().IsClass Then
                    lsActionParams = JsonConvert.SerializeObject(loActionParam.ActionParams)
                Else
                    lsActionParams = loActionParam.ActionParams.ToString()
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(loActionParam.Message) Then
            ' The message is set on the agent before the fields are written and before Update
            ' runs.
            loObjectAgent.SetMessage(loActionParam.Message, 0)
        End If
        Dim loDBDS = loObjectAgent.Form.DataSources.DBDataSources.Item(loBo.MainTable)
        loDBDS.SetValue("U_Action", loActionParam.Action)
        loDBDS.SetValue("U_ActionParams", lsActionParams)
        loObjectAgent.Form.Mode = BoFormMode.fm_UPDATE_MODE
        Return loObjectAgent.Update(False)
    End Function


End Module

Public Module ColumnExtMethods

    <Extension()>
    Public Function OriginalEditable(loColumn As Column) As Boolean
        ' Only an original attribute value of "1" counts as True; any other value, including an
        ' empty one, gives False.
        Dim lsVal = loColumn.GetOriginalAttributeValue("editable", False)
        Return lsVal = "1"
    End Function
    <Extension()>
    Public Function OriginalVisible(loColumn As Column) As Boolean
        Dim lsVal = loColumn.GetOriginalAttributeValue("visible", False)
        Return lsVal = "1"
    End Function
End Module
End Namespace
