Imports System.IO
Imports SAPbouiCOM
Imports Xunit

' The tests share the stand-in's one company-database setting, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the company database at a new file for each test and makes a small company in it.
''' </summary>
Public MustInherit Class CompanyDatabaseFixture
    Protected Sub New()
        CompanyDatabase.ConnectionString = "Data Source=" & Path.Combine(Path.GetTempPath(), "company-test-" & Guid.NewGuid().ToString("N") & ".db") & ";Pooling=False"
        CompanyDatabase.Execute("create table [@ACT] (Code INTEGER PRIMARY KEY, Name TEXT, U_Action TEXT CHECK (U_Action <> 'Refuse'), U_ActionParams TEXT, U_Active YesNo, U_Qty INTEGER, U_Price REAL, U_Due DATE)")
        CompanyDatabase.Execute("insert into [@ACT] values (1, 'One', NULL, 'old', 'Y', 3, 2.5, '2024-01-31'), (2, 'Two', NULL, NULL, ' ', 7, NULL, NULL)")
        CompanyDatabase.Execute("create table [@LOG] (Code INTEGER PRIMARY KEY, U_Action TEXT CHECK (U_Action <> 'Refuse'), U_ActionParams TEXT)")
        CompanyDatabase.Execute("create table OCRD (CardCode TEXT, CardName TEXT)")
        CompanyDatabase.Execute("insert into OCRD values (@p0, @p1)", "C'1", "Quote Ltd")
    End Sub
End Class

''' <summary>
''' A row of [@ACT] with the U_ prefix dropped.
''' </summary>
Public Class ActRow
    Public Property Code As Integer
    Public Property Name As String
    Public Property Active As Boolean
    Public Property Qty As Integer
End Class
