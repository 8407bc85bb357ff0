' Stand-in for the add-on UI framework (boUILib) that src/boUIExt extends: the add-on's forms,
' the object agent that runs work on a business object, and its exception. It works on the
' SAPbouiCOM stand-in and its company database; the status bar is standard output.
Namespace boUILib

Public Class UIException
    Inherits Exception

    Public ReadOnly Property Category As String
    Public ReadOnly Property Code As String

    Public Sub New(lsCategory As String, lsCode As String, lsMessage As String)
        MyBase.New(lsMessage)
        Category = lsCategory
        Code = lsCode
    End Sub
End Class

''' <summary>
''' An add-on's form, over one client form.
''' </summary>
Public Class FormExt
    Public ReadOnly Property Form As SAPbouiCOM.Form

    Public Sub New(loForm As SAPbouiCOM.Form)
        Form = loForm
    End Sub

    Public Sub ExecuteQuery(lsSql As String, loCallback As Action(Of SAPbouiCOM.DataTable))
        Dim loDataTable As New SAPbouiCOM.DataTable("Query")
        loDataTable.ExecuteQuery(lsSql)
        loCallback(loDataTable)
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

''' <summary>
''' Runs work on one business object through a form that shows it.
''' </summary>
Public Class ObjectAgent
    Public ReadOnly Property Form As SAPbouiCOM.Form

    Private Sub New(loForm As SAPbouiCOM.Form)
        Form = loForm
    End Sub

    ''' <summary>
    ''' The agent's form is loParentForm when it shows the object, else a new form for it whose
    ''' main DBDataSource holds one new record.
    ''' </summary>
    Public Shared Sub RunScript(lsObjectCode As String, loParentForm As SAPbouiCOM.Form, loCallback As Action(Of ObjectAgent))
        Dim loForm As SAPbouiCOM.Form = loParentForm
        If loForm Is Nothing OrElse loForm.BusinessObject.Type <> lsObjectCode Then
            loForm = New SAPbouiCOM.Form(lsObjectCode, "@" & lsObjectCode)
            loForm.DataSources.DBDataSources.Add(loForm.BusinessObject.MainTable).Records.AddNew()
        End If
        loCallback(New ObjectAgent(loForm))
    End Sub

    Public Sub SetMessage(lsText As String, liType As Integer)
        Console.WriteLine(lsText)
    End Sub

    ''' <summary>
    ''' Saves the main record at its Offset. When the database takes it the form goes to OK mode
    ''' and this gives True; when it refuses it the mode stays and this gives False.
    ''' </summary>
    Public Function Update(lbUnused As Boolean) As Boolean
        Dim loDBDataSource = Form.DataSources.DBDataSources.Item(Form.BusinessObject.MainTable)
        If loDBDataSource.Records.Save(loDBDataSource.Offset) <> 0 Then Return False
        Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Return True
    End Function
End Class

End Namespace
