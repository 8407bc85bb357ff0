Imports boUIExt
Imports boUILib
Imports SAPbouiCOM
Imports Xunit

Public Class UIExtTests
    Inherits CompanyDatabaseFixture

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts from a fresh
    ''' form, extension and data source and nothing carries over between tests.
    ''' </summary>
    Private ReadOnly moForm As New Form("ACT", "@ACT")
    Private ReadOnly moFormExt As New FormExt(moForm)
    Private ReadOnly moDbds As DBDataSource = moForm.DataSources.DBDataSources.Add("@ACT")

    Public Sub New()
        ' Loads the @ACT rows into the data source before any test sets Offset or reads values;
        ' the tests rely on two rows, Code 1 "One" and Code 2 "Two".
        moDbds.Query()
    End Sub

    Private Function SavedActions(lsTable As String) As List(Of String)
        ' Each row becomes "Action|Params", with ifnull turning a missing part into empty text:
        ' "|old" means no action and params "old". Ordering by Code lets the result be compared
        ' row by row.
        Return moFormExt.ExecuteQuery(Of String)($"select ifnull(U_Action, '') || '|' || ifnull(U_ActionParams, '') from [{lsTable}] order by Code")
    End Function

    ''' <summary>
    ''' Adds one "Name" column per source in the order given, so column 0 shows the first source and
    ''' column 1 the second, then fills the matrix from them.
    ''' </summary>
    Private Function LoadedMatrix(ParamArray loDataSources() As Object) As Matrix
        Dim loMatrix As New Matrix(moForm)
        For Each loDataSource In loDataSources
            loMatrix.AddColumn(loDataSource, "Name")
        Next
        loMatrix.LoadFromDataSource()
        Return loMatrix
    End Function

    <Fact>
    Public Sub ExecuteAction_SavesThroughTheFormsObjectAgent()
        ' Offset 1 points at the second row, so the action is saved there and the first row keeps
        ' its "|old" value.
        moDbds.Offset = 1
        Assert.True(moForm.BusinessObject.ExecuteAction("Approve", New With {.Id = 5}, "Approving"))
        ' The anonymous object is stored as JSON, so New With {.Id = 5} is saved as {"Id":5}.
        Assert.Equal({"|old", "Approve|{""Id"":5}"}, SavedActions("@ACT"))
        Assert.Equal(BoFormMode.fm_OK_MODE, moForm.Mode)
        Dim loBatch = {"Close", "Refuse", "Open"}.Select(Function(lsAction) New ObjectActionParam With {.Action = lsAction, .ActionParams = 7}).ToList()
        ' The same three actions give 1 without the third argument and 2 with True. Passing True
        ' lets the batch go on past an action that does not succeed.
        Assert.Equal(1, ExecuteActionBatch(moForm.BusinessObject, loBatch))
        Assert.Equal(2, ExecuteActionBatch(moForm.BusinessObject, loBatch, True))
        ' Only the second row changed, and it holds the last action run with its params, "Open|7".
        Assert.Equal({"|old", "Open|7"}, SavedActions("@ACT"))
        Assert.Throws(Of UIException)(Function() ExecuteActionBatch(moForm.BusinessObject, New List(Of ObjectActionParam)))
        ' An action name of 51 characters is rejected with UIException rather than saved.
        Assert.Throws(Of UIException)(Function() moForm.BusinessObject.ExecuteAction(New String("x"c, 51)))
    End Sub

    <Fact>
    Public Sub Column_KeepsItsOriginalAttributes()
        ' The column is created editable and hidden. The later changes must not alter what
        ' OriginalEditable and OriginalVisible report.
        Dim loColumn As Column = New Matrix(moForm).AddColumn(moDbds, "Name", lbEditable:=True, lbVisible:=False)
        loColumn.Editable = False
        loColumn.Visible = True
        Assert.True(loColumn.OriginalEditable())
        Assert.False(loColumn.OriginalVisible())
    End Sub

    <Fact>
    <Obsolete("GetMaxId and GetValueStr are obsolete")>
    Public Sub DataTable_TypedReads()
        Dim loDt As New SAPbouiCOM.DataTable("DT")
        loDt.ExecuteQuery("select * from [@ACT] t0 (nolock) order by Code")
        loDt.Rows.Offset = 1
        ' Each reader takes a column name or index, with an optional row. With no row it reads the
        ' current Rows.Offset (1, "Two"); with row 0 it reads "One". Index 1 is the Name column.
        Assert.Equal({"Two", "One", "Two", "One"}, {loDt.GetValueString("Name"), loDt.GetValueString("Name", 0), loDt.GetValueString(1), loDt.GetValueString(1, 0)})
        Assert.Equal({"Two", "One", "Two", "One"}, {loDt.GetValueStr("Name"), loDt.GetValueStr("Name", 0), loDt.GetValueStr(1), loDt.GetValueStr(1, 0)})
        Assert.Equal({"Y", "N"}, {loDt.GetValueYOrN("U_Active", 0), loDt.GetValueYOrN("U_Active")})
        ' The cell that GetValueYOrN reads as "N" comes back Nothing here. A non-Y text such as
        ' the Name "One" still reads as "N".
        Assert.Equal({"Y", Nothing, "N"}, {loDt.GetValueYOrNOrNull("U_Active", 0), loDt.GetValueYOrNOrNull("U_Active"), loDt.GetValueYOrNOrNull("Name", 0)})
        Assert.Equal({7, 3, 7, 3}, {loDt.GetValueInteger("U_Qty"), loDt.GetValueInteger("U_Qty", 0), loDt.GetValueInteger(5), loDt.GetValueInteger(5, 0)})
        ' With no row, the current row gives Date.MinValue and the zero readings 0D and 0.0 below.
        ' Row 0 gives its stored values.
        Assert.Equal({Date.MinValue, New Date(2024, 1, 31), Date.MinValue, New Date(2024, 1, 31)}, {loDt.GetValueDate("U_Due"), loDt.GetValueDate("U_Due", 0), loDt.GetValueDate(7), loDt.GetValueDate(7, 0)})
        Assert.Equal({0D, 2.5D, 0D, 2.5D}, {loDt.GetValueDecimal("U_Price"), loDt.GetValueDecimal("U_Price", 0), loDt.GetValueDecimal(6), loDt.GetValueDecimal(6, 0)})
        Assert.Equal({0.0, 2.5, 0.0, 2.5}, {loDt.GetValueDouble("U_Price"), loDt.GetValueDouble("U_Price", 0), loDt.GetValueDouble(6), loDt.GetValueDouble(6, 0)})
        ' 7 is the larger of the two U_Qty values, 3 and 7.
        Assert.Equal(7, loDt.GetMaxId("U_Qty"))
    End Sub

    <Fact>
    <Obsolete("GetMaxId is obsolete")>
    Public Sub DBDataSource_TypedReads()
        moDbds.Offset = 1
        Assert.Equal({"Y", "N"}, {moDbds.GetValueYOrN("U_Active", 0), moDbds.GetValueYOrN("U_Active")})
        Assert.Equal({"Y", Nothing, "N"}, {moDbds.GetValueYOrNOrNull("U_Active", 0), moDbds.GetValueYOrNOrNull("U_Active"), moDbds.GetValueYOrNOrNull("Name", 0)})
        Assert.Equal({7, 3, 7, 3}, {moDbds.GetValueInteger("U_Qty"), moDbds.GetValueInteger("U_Qty", 0), moDbds.GetValueInteger(5), moDbds.GetValueInteger(5, 0)})
        Assert.Equal({Date.MinValue, New Date(2024, 1, 31), Date.MinValue, New Date(2024, 1, 31)}, {moDbds.GetValueDate("U_Due"), moDbds.GetValueDate("U_Due", 0), moDbds.GetValueDate(7), moDbds.GetValueDate(7, 0)})
        Assert.Equal({0D, 2.5D, 0D, 2.5D}, {moDbds.GetValueDecimal("U_Price"), moDbds.GetValueDecimal("U_Price", 0), moDbds.GetValueDecimal(6), moDbds.GetValueDecimal(6, 0)})
        Assert.Equal({0.0, 2.5, 0.0, 2.5}, {moDbds.GetValueDouble("U_Price"), moDbds.GetValueDouble("U_Price", 0), moDbds.GetValueDouble(6), moDbds.GetValueDouble(6, 0)})
        Assert.Equal(7, moDbds.GetMaxId("U_Qty"))
    End Sub

    <Fact>
    Public Sub ExecuteQuery_FillsValuesAndObjects()
        ' With two selected columns, only the first column (U_Qty) fills the Integer list.
        Assert.Equal({3, 7}, moFormExt.ExecuteQuery(Of Integer)("select U_Qty, Name from [@ACT] order by Code"))
        Assert.Equal(2, moFormExt.ExecuteScalar(Of Integer)("select count(*) from [@ACT]"))
        ' A query that returns no rows yields Nothing rather than throwing.
        Assert.Null(moFormExt.ExecuteScalar(Of String)("select Name from [@ACT] where 1 = 0"))
        ' The True flag lets U_Active and U_Qty fill the Active and Qty properties. In the plain
        ' call below, only the aliased "Active" fills, and Qty stays 0.
        Dim loRows = moFormExt.ExecuteQuery(Of ActRow)("select Code, Name, U_Active, U_Qty from [@ACT] order by Code", True)
        Assert.Equal({"1 One True 3", "2 Two False 7"}, loRows.Select(Function(loRow) $"{loRow.Code} {loRow.Name} {loRow.Active} {loRow.Qty}"))
        Dim loPlain = moFormExt.ExecuteScalar(Of ActRow)("select Code, U_Active as Active, U_Qty from [@ACT] order by Code")
        Assert.Equal({1, 0}, {loPlain.Code, loPlain.Qty})
        Assert.True(loPlain.Active)
    End Sub

    <Fact>
    Public Sub GetNameByCode_LooksTheNameUp()
        ' The code contains a quote, yet the lookup must still find its row.
        Assert.Equal("Quote Ltd", moFormExt.GetNameByCode("OCRD", "CardCode", "CardName", "C'1"))
        ' An unknown table with a Nothing code yields an empty string rather than an exception.
        Assert.Equal("", moFormExt.GetNameByCode("NoSuchTable", "CardCode", "CardName", Nothing))
    End Sub

    <Fact>
    Public Sub ExecuteObjectAction_SucceedsWhenTheFormIsBackInOKMode()
        Assert.True(moFormExt.ExecuteObjectAction("LOG", "Created", New With {.By = "ACT"}, "Logging"))
        Assert.Equal({"Created|{""By"":""ACT""}"}, SavedActions("@LOG"))
        ' "Refuse" returns False, which is why the batches below count it as not done.
        Assert.False(moFormExt.ExecuteObjectAction("LOG", "Refuse"))
        Dim loBatch = {"Close", "Refuse", "Open"}.Select(Function(lsAction) New ObjectActionParam With {.Action = lsAction}).ToList()
        Assert.Equal(1, moFormExt.ExecuteObjectActionBatch("LOG", loBatch))
        Assert.Equal(2, moFormExt.ExecuteObjectActionBatch("LOG", loBatch, True))
        Assert.Equal({"Created|{""By"":""ACT""}", "Close|", "Open|"}, SavedActions("@LOG"))
        ' A Nothing batch is rejected with UIException, like an empty batch.
        Assert.Throws(Of UIException)(Function() moFormExt.ExecuteObjectActionBatch("LOG", Nothing))
    End Sub

    <Fact>
    <Obsolete("FreezeForm is obsolete")>
    Public Sub FreezeForm_UnfreezesEvenWhenTheWorkThrows()
        Dim lbFrozenDuringWork As Boolean
        ' FreezeForm must run the work while the form is frozen, let the exception through, and
        ' still unfreeze the form afterwards.
        Assert.Throws(Of InvalidOperationException)(Sub() moForm.FreezeForm(Sub()
                                                                                  lbFrozenDuringWork = moForm.Frozen
                                                                                  Throw New InvalidOperationException()
                                                                              End Sub))
        Assert.True(lbFrozenDuringWork)
        Assert.False(moForm.Frozen)
    End Sub

    <Fact>
    Public Sub GetSelectedRows_KeepsTheSelectionOrder()
        Dim loMatrix = LoadedMatrix(moDbds)
        Assert.False(loMatrix.HasSelectedRow())
        ' SelectRow takes the 1-based row, whether to select it, and whether to add it to the
        ' existing selection. Row 2 is picked first, then row 1 is added.
        loMatrix.SelectRow(2, True, False)
        loMatrix.SelectRow(1, True, True)
        ' GetSelectedRows keeps the order of selection, not row order.
        Assert.Equal({2, 1}, loMatrix.GetSelectedRows())
        Assert.True(loMatrix.HasSelectedRow())
    End Sub

    <Fact>
    Public Sub SyncLineData_WorksOnTheLineAndRestoresOffsets()
        Dim loDt As New SAPbouiCOM.DataTable("DT")
        loDt.ExecuteQuery("select Name from [@ACT] order by Code")
        Dim loMatrix = LoadedMatrix(moDbds, loDt)
        ' Matrix rows are 1-based, so this edits the second line, which is held only in the matrix
        ' for now.
        loMatrix.Columns(0).Value(2) = "Edited"
        Dim lsSeen As String = Nothing
        ' Inside the work, both sources point at the line's row (offset 1). The data source
        ' already holds the matrix edit, and the SetValue on it is written back to the matrix
        ' line.
        loMatrix.SyncLineData(2, Sub()
                                     lsSeen = moDbds.GetValue("Name", moDbds.Offset) & "," & loDt.GetValueString("Name")
                                     moDbds.SetValue("Name", "Done")
                                 End Sub)
        Assert.Equal("Edited,Two", lsSeen)
        Assert.Equal({"Done", "Two"}, {loMatrix.Columns(0).Value(2), loMatrix.Columns(1).Value(2)})
        ' Both offsets are back at 0 after the work.
        Assert.Equal({0, 0}, {moDbds.Offset, loDt.Rows.Offset})
    End Sub

    <Fact>
    Public Sub LoadFromDataSourceEx_ReloadsAndKeepsTheSelection()
        Dim loMatrix = LoadedMatrix(moDbds)
        loMatrix.SelectRow(2, True, False)
        loMatrix.SelectRow(1, True, True)
        ' SetValue uses a 0-based row, so index 1 is matrix row 2.
        moDbds.SetValue("Name", 1, "Changed")
        loMatrix.LoadFromDataSourceEx()
        Assert.Equal("Changed", loMatrix.Columns(0).Value(2))
        Assert.Equal({2, 1}, loMatrix.GetSelectedRows())
        Assert.False(moForm.Frozen)
        ' A matrix with no form cannot reload and throws UIException.
        Assert.Throws(Of UIException)(Sub() Call New Matrix(Nothing).LoadFromDataSourceEx())
    End Sub

    <Fact>
    Public Sub RefreshMatrixVisOrder_RenumbersAndKeepsEdits()
        CompanyDatabase.Execute("create table [@LIN] (LineId INTEGER PRIMARY KEY, VisOrder INTEGER, Item TEXT)")
        ' VisOrder is stored out of sequence (5, 9, 2), so the renumbering is visible.
        CompanyDatabase.Execute("insert into [@LIN] values (1, 5, 'A'), (2, 9, 'B'), (3, 2, 'C')")
        Dim loLines = moForm.DataSources.DBDataSources.Add("@LIN")
        loLines.Query()
        Dim loMatrix As New Matrix(moForm)
        Dim loVisOrder = loMatrix.AddColumn(loLines, "VisOrder")
        Dim loItem = loMatrix.AddColumn(loLines, "Item")
        loMatrix.LoadFromDataSource()
        loItem.Value(3) = "Edited"
        loMatrix.RefreshMatrixVisOrder()
        Assert.Equal({"1", "2", "3"}, {loVisOrder.Value(1), loVisOrder.Value(2), loVisOrder.Value(3)})
        Assert.Equal({"A", "B", "Edited"}, {loItem.Value(1), loItem.Value(2), loItem.Value(3)})
    End Sub

    <Fact>
    Public Sub MatrixXmlTemplate_FillsWithStringFormat()
        ' The cell templates take the column number, then the 0 or 1 flag, so (2, 0) gives
        ' colNum="2" editable="0". The row template wraps the cells under a row number, and the
        ' matrix template wraps that row.
        Dim lsCells = String.Format(MatrixXmlTemplate.CellEditableUpdateXmlTemplate, 2, 0) & String.Format(MatrixXmlTemplate.CellVisibleUpdateXmlTemplate, 3, 1)
        Assert.Equal("<CommonSetting><Rows><Row rowNum=""1""><Cells><Cell colNum=""2"" editable=""0"" /><Cell colNum=""3"" visible=""1"" /></Cells></Row></Rows></CommonSetting>",
                     String.Format(MatrixXmlTemplate.MatrixUpdateXmlTemplate, String.Format(MatrixXmlTemplate.RowUpdateXmlTemplate, 1, lsCells)))
    End Sub

End Class
