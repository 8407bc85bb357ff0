' The add-on that calls the library, run against the stand-ins of stubs/: it makes a small company
' database, reads it through a form, runs an action on the form's business object and loads a
' tree into a grid.
Imports boUIExt
Imports boUILib
Imports EXGRIDLib
Imports Exontrol.Control
Imports SAPbouiCOM

Module Program

    Public Class Card
        Public Property CardCode As String
        Public Property CardName As String
    End Class

    Sub Main()
        Console.WriteLine("Company database: " & CompanyDatabase.ConnectionString)
        ' The default company database is a file in the temp folder that outlives a run, so both
        ' tables are dropped first; otherwise a second run fails on create table.
        CompanyDatabase.Execute("drop table if exists OCRD")
        CompanyDatabase.Execute("drop table if exists [@ORDR]")
        CompanyDatabase.Execute("create table OCRD (CardCode TEXT PRIMARY KEY, CardName TEXT)")
        ' The four values bind in order to @p0 to @p3, as two rows of code and name; the
        ' apostrophe in the second name goes in as a value, never as SQL text.
        CompanyDatabase.Execute("insert into OCRD values (@p0, @p1), (@p2, @p3)", "C001", "Acme Ltd", "C002", "O'Brien & Sons")
        ' SQLite would read a bare @ORDR as a parameter, so the name is bracketed. DocEntry takes
        ' the rowid, so the row inserted next gets 1 and its U_ columns stay NULL.
        CompanyDatabase.Execute("create table [@ORDR] (DocEntry INTEGER PRIMARY KEY, CardCode TEXT, U_Action TEXT, U_ActionParams TEXT)")
        CompanyDatabase.Execute("insert into [@ORDR] (CardCode) values (@p0)", "C002")

        Dim loForm As New Form("ORDR", "@ORDR")
        Dim loFormExt As New FormExt(loForm)
        Console.WriteLine("Name of C002: " & loFormExt.GetNameByCode("OCRD", "CardCode", "CardName", "C002"))
        For Each loCard In loFormExt.ExecuteQuery(Of Card)("select CardCode, CardName from OCRD order by CardCode")
            Console.WriteLine($"Card {loCard.CardCode}: {loCard.CardName}")
        Next

        ' Add reads only the table's columns; Query then loads its rows, with Offset 0.
        loForm.DataSources.DBDataSources.Add("@ORDR").Query()
        Dim lbDone As Boolean = loForm.BusinessObject.ExecuteAction("Approve", New With {.By = "example"}, "Approving order 1")
        ' In SQLite, || joins text and gives NULL while either column is NULL.
        Console.WriteLine($"Action run: {lbDone}; saved: " & loFormExt.ExecuteScalar(Of String)("select U_Action || ' ' || U_ActionParams from [@ORDR]"))

        Dim loTree As New ExGridTree(New Grid())
        loTree.CacheItemData("A", "", 0, "1000", "Assets")
        loTree.CacheItemData("A1", "A", 1, "1010", "Cash")
        loTree.CacheItemData("A2", "A", 2, "1020", "Bank")
        loTree.CacheItemData("L", "", 3, "2000", "Liabilities")
        loTree.LoadTreeLeaf("", Sub(lsNodeKey As String, liItem As Integer)
                                    Dim liLevel As Integer = loTree.GetItemLevel(0, liItem)
                                    ' Two spaces per level, so level 1 prints two.
                                    Console.WriteLine($"{New String(" "c, 2 * liLevel)}{loTree.GetValue(liItem, "Name")} (level {liLevel})")
                                End Sub)
    End Sub

End Module
