Imports boUDOExt
Imports Xunit

Public Class UDOExtTests
    Inherits CompanyDatabaseFixture

    Private Shared Function SavedActions(lsTable As String) As List(Of String)
        ' ifnull turns a null part into "", so a row with neither value reads "|"; ordering by
        ' Code matches the gate's offsets 0 and 1.
        Return New UDOExt(New BusinessObject("ACT")).ExecuteQuery(Of String)($"select ifnull(U_Action, '') || '|' || ifnull(U_ActionParams, '') from [{lsTable}] order by Code")
    End Function

    <Fact>
    Public Sub ExecuteAction_SavesActionAndParamsOnTheCurrentRecord()
        Dim loBo As New BusinessObject("ACT")
        Dim loDag As DataAccessGate = loBo.GetDAG(et_ArrayOffset.Current)
        ' Query loads both rows and resets Offset to 0, so the first action goes to Code 1.
        loDag.Query()
        ' With no params the row keeps its stored U_ActionParams, hence "Approve|old".
        Assert.True(loBo.ExecuteAction("Approve"))
        loDag.Offset = 1
        ' An object's params are stored as JSON, here {"Id":5}.
        loBo.ExecuteAction("Approve", New With {.Id = 5})
        Assert.Equal({"Approve|old", "Approve|{""Id"":5}"}, SavedActions("@ACT"))
        ' A whole ObjectActionParam overwrites row 2's action and params, the number 7 stored as
        ' "7".
        loBo.ExecuteAction(New ObjectActionParam With {.Action = "Close", .ActionParams = 7})
        loDag.Offset = 0
        ' A string param is stored as given, not encoded as JSON, even when it looks like broken
        ' JSON.
        loBo.ExecuteAction("Open", "{raw")
        Assert.Equal({"Open|{raw", "Close|7"}, SavedActions("@ACT"))
    End Sub

    <Fact>
    Public Sub ExecuteAction_RejectsAMissingOrBadActionBeforeWriting()
        Dim loBo As New BusinessObject("ACT")
        loBo.GetDAG(et_ArrayOffset.Current).Query()
        ' A null param, an empty action and an action over 50 characters each throw with a code of
        ' their own.
        Assert.Equal("A0E11000001", Assert.Throws(Of UDOException)(Function() loBo.ExecuteAction(CType(Nothing, ObjectActionParam))).Code)
        Assert.Equal("A0E11000002", Assert.Throws(Of UDOException)(Function() loBo.ExecuteAction("")).Code)
        Assert.Equal("A0E11000003", Assert.Throws(Of UDOException)(Function() loBo.ExecuteAction(New String("x"c, 51))).Code)
        ' Fifty characters is still accepted, so 50 is the longest action.
        Assert.True(loBo.ExecuteAction(New String("x"c, 50)))
        ' The accepted call passed no params, so row 1 keeps "old".
        Assert.Equal("old", loBo.GetDAG(et_ArrayOffset.Current).GetValue("U_ActionParams", 0))
    End Sub

    <Fact>
    Public Sub ExecuteAction_ThrowsTheSaveCodeWhenTheDatabaseRefuses()
        Dim loBo As New BusinessObject("ACT")
        loBo.GetDAG(et_ArrayOffset.Current).Query()
        ' The fixture's CHECK on U_Action refuses this value, so the save fails and the database's
        ' error code and message come back in the UDOException.
        Dim loException = Assert.Throws(Of UDOException)(Function() loBo.ExecuteAction("Refuse"))
        Assert.Equal("19", loException.Code)
        Assert.Contains("CHECK constraint failed", loException.Message)
        ' Neither row changed in the file, since the refused save wrote nothing.
        Assert.Equal({"|old", "|"}, SavedActions("@ACT"))
    End Sub

    <Fact>
    <Obsolete("GetMaxId is obsolete")>
    Public Sub DataAccessGate_TypedReads()
        Dim loDag As DataAccessGate = New BusinessObject("ACT").GetDAG(et_ArrayOffset.Current)
        loDag.Query()
        ' Offset 1 is row 2: U_Active blank, U_Qty 7, U_Price and U_Due null; calls passing row 0
        ' read row 1 instead.
        loDag.Offset = 1
        ' A blank reads as "N" here but as Nothing from GetValueYOrNOrNull, while other non-"Y"
        ' text such as the Name "Two" reads as "N".
        Assert.Equal({"Y", "N"}, {loDag.GetValueYOrN("U_Active", 0), loDag.GetValueYOrN("U_Active")})
        Assert.Equal({"Y", Nothing, "N"}, {loDag.GetValueYOrNOrNull("U_Active", 0), loDag.GetValueYOrNOrNull("U_Active"), loDag.GetValueYOrNOrNull("Name")})
        ' Index 5 is U_Qty counting from Code at 0 in the fixture's column order; 6 is U_Price and
        ' 7 U_Due.
        Assert.Equal({7, 3, 7, 3}, {loDag.GetValueInteger("U_Qty"), loDag.GetValueInteger("U_Qty", 0), loDag.GetValueInteger(5), loDag.GetValueInteger(5, 0)})
        Assert.Equal({Date.MinValue, New Date(2024, 1, 31), Date.MinValue, New Date(2024, 1, 31)}, {loDag.GetDate("U_Due"), loDag.GetValueDate("U_Due", 0), loDag.GetValueDate(7), loDag.GetValueDate(7, 0)})
        Assert.Equal({0D, 2.5D, 0D, 2.5D}, {loDag.GetValueDecimal("U_Price"), loDag.GetValueDecimal("U_Price", 0), loDag.GetValueDecimal(6), loDag.GetValueDecimal(6, 0)})
        Assert.Equal({0.0, 2.5, 0.0, 2.5}, {loDag.GetValueDouble("U_Price"), loDag.GetValueDouble("U_Price", 0), loDag.GetValueDouble(6), loDag.GetValueDouble(6, 0)})
        Assert.Equal(7, loDag.GetMaxId("U_Qty"))
    End Sub

    <Fact>
    <Obsolete("GetMaxId and GetValueStr are obsolete")>
    Public Sub DataTable_TypedReads()
        Dim loUdo As New UDOExt(New BusinessObject("ACT"))
        loUdo.ExecuteQuery("select * from [@ACT] t0 (nolock) order by Code",
            Sub(loDt As DataTable)
                ' Reads without a row use Rows.Offset, so name-only reads see row 2, "Two".
                loDt.Rows.Offset = 1
                Assert.Equal({"Two", "One", "Two", "One"}, {loDt.GetValueString("Name"), loDt.GetValueString("Name", 0), loDt.GetValueString(1), loDt.GetValueString(1, 0)})
                Assert.Equal({"Two", "One", "Two", "One"}, {loDt.GetValueStr("Name"), loDt.GetValueStr("Name", 0), loDt.GetValueStr(1), loDt.GetValueStr(1, 0)})
                Assert.Equal({"Y", "N"}, {loDt.GetValueYOrN("U_Active", 0), loDt.GetValueYOrN("U_Active")})
                Assert.Equal({"Y", Nothing, "N"}, {loDt.GetValueYOrNOrNull("U_Active", 0), loDt.GetValueYOrNOrNull("U_Active"), loDt.GetValueYOrNOrNull("Name", 0)})
                Assert.Equal({7, 3, 7, 3}, {loDt.GetValueInteger("U_Qty"), loDt.GetValueInteger("U_Qty", 0), loDt.GetValueInteger(5), loDt.GetValueInteger(5, 0)})
                Assert.Equal({Date.MinValue, New Date(2024, 1, 31), Date.MinValue, New Date(2024, 1, 31)}, {loDt.GetDate("U_Due"), loDt.GetValueDate("U_Due", 0), loDt.GetValueDate(7), loDt.GetValueDate(7, 0)})
                Assert.Equal({0D, 2.5D, 0D, 2.5D}, {loDt.GetValueDecimal("U_Price"), loDt.GetValueDecimal("U_Price", 0), loDt.GetValueDecimal(6), loDt.GetValueDecimal(6, 0)})
                Assert.Equal({0.0, 2.5, 0.0, 2.5}, {loDt.GetValueDouble("U_Price"), loDt.GetValueDouble("U_Price", 0), loDt.GetValueDouble(6), loDt.GetValueDouble(6, 0)})
                Assert.Equal(7, loDt.GetMaxId("U_Qty"))
                ' None of the reads with an explicit row moved the offset.
                Assert.Equal(1, loDt.Rows.Offset)
            End Sub)
    End Sub

    <Fact>
    Public Sub ExecuteQuery_FillsValuesAndObjects()
        Dim loUdo As New UDOExt(New BusinessObject("ACT"))
        ' Only the first column fills an Integer list, so Name is ignored.
        Assert.Equal({3, 7}, loUdo.ExecuteQuery(Of Integer)("select U_Qty, Name from [@ACT] order by Code"))
        Assert.Equal(2, loUdo.ExecuteScalar(Of Integer)("select count(*) from [@ACT]"))
        ' A query with no rows gives Nothing for String rather than an error.
        Assert.Null(loUdo.ExecuteScalar(Of String)("select Name from [@ACT] where 1 = 0"))
        ' With True, U_Active and U_Qty fill Active and Qty with the U_ prefix dropped, and "Y"
        ' and a blank become True and False.
        Dim loRows = loUdo.ExecuteQuery(Of ActRow)("select Code, Name, U_Active, U_Qty from [@ACT] order by Code", True)
        Assert.Equal({"1 One True 3", "2 Two False 7"}, loRows.Select(Function(loRow) $"{loRow.Code} {loRow.Name} {loRow.Active} {loRow.Qty}"))
        ' Without True, U_Qty fills nothing and Qty stays 0, while the alias Active still matches;
        ' the scalar takes the first row, Code 1.
        Dim loPlain = loUdo.ExecuteScalar(Of ActRow)("select Code, U_Active as Active, U_Qty from [@ACT] order by Code")
        Assert.Equal({1, 0}, {loPlain.Code, loPlain.Qty})
        Assert.True(loPlain.Active)
    End Sub

    <Fact>
    Public Sub GetNameByCode_LooksTheNameUp()
        Dim loUdo As New UDOExt(New BusinessObject("ACT"))
        ' The single quote in "C'1" must not break the lookup.
        Assert.Equal("Quote Ltd", loUdo.GetNameByCode("OCRD", "CardCode", "CardName", "C'1"))
        ' An unknown table with an empty code gives "" rather than an error.
        Assert.Equal("", loUdo.GetNameByCode("NoSuchTable", "CardCode", "CardName", ""))
    End Sub

    <Fact>
    Public Sub ExecuteObjectAction_SavesANewRecordOfTheOtherObject()
        Dim loUdo As New UDOExt(New BusinessObject("ACT"))
        ' The action goes to a new record of [@LOG], not to [@ACT], with the anonymous object
        ' stored as JSON.
        Assert.True(loUdo.ExecuteObjectAction("LOG", "Created", New With {.By = "ACT"}))
        Assert.Equal({"Created|{""By"":""ACT""}"}, SavedActions("@LOG"))
        ' The [@LOG] CHECK refuses this action, so the call throws instead of returning False.
        Assert.Throws(Of UDOException)(Function() loUdo.ExecuteObjectAction("LOG", "Refuse"))
    End Sub

End Class
