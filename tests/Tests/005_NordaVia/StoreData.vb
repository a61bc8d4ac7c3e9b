' Builds throwaway Access stores for the sales tests through DAO. NewStore makes a temp folder
' with a pbs.mdb holding the tables and seed rows the sales code reads, and an empty pbo.mdb
' beside it. AddSale appends one sale to that pbs.mdb, and Rows reads any query back as arrays of
' field values. NewStore must run first, since AddSale and Rows open files by the folder path it
' returns. Each call opens and closes its own database, so no connection is held between calls.
Imports DAO = Microsoft.Office.Interop.Access.Dao

' Made-up store data for the sync and sales tests: a store folder with pbs.mdb and pbo.mdb.
Public Module StoreData
    Public Function NewStore() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "store" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim eng As New DAO.DBEngine
        Dim db As DAO.Database = eng.CreateDatabase(dir & "/pbs.mdb", ";LANGID=0x0409")
        ' Statements run in array order, so each CREATE INDEX follows its table and the seed
        ' INSERTs come last; Group is bracketed because it is a reserved word in Access SQL.
        For Each ddl As String In {
            "CREATE TABLE Info (PbsDate DATETIME, CashCust TEXT(10))", "CREATE TABLE PbsInfo (IndustryStyle TEXT(10))",
            "CREATE TABLE BusInfo (activated999 YESNO)", "CREATE TABLE Product (Part TEXT(30), Barcode TEXT(30), OEM TEXT(30))",
            "CREATE INDEX Part ON Product (Part)", "CREATE TABLE Customer (CustCode TEXT(10), CustomerType TEXT(2))",
            "CREATE INDEX CustCode ON Customer (CustCode)", "CREATE TABLE [Group] (Code TEXT(10))", "CREATE INDEX Code ON [Group] (Code)",
            "CREATE TABLE Pbstrans (UID COUNTER, ID TEXT(20), CustCode TEXT(10), Name TEXT(50), DueDate DATETIME, Parts DOUBLE, Profit DOUBLE, Items DOUBLE, InvNo TEXT(20), BatchNo DOUBLE, EnteredFrom TEXT(5), PmtMethod TEXT(5), PartSales DOUBLE, PartCOGS DOUBLE)",
            "CREATE INDEX ID ON Pbstrans (ID)",
            "CREATE TABLE Stktrans (UID COUNTER, ID TEXT(20), Part TEXT(30), DueDate DATETIME, InvNo TEXT(20), Reference TEXT(10), Lne TEXT(5), Supp DOUBLE, PreTaxPrice DOUBLE, FOB DOUBLE, Cost DOUBLE, BatchNo DOUBLE, EnteredFrom TEXT(5), PromoLine YESNO)",
            "INSERT INTO Info (PbsDate, CashCust) VALUES (#15/Mar/2024#, 'CASH')", "INSERT INTO BusInfo (activated999) VALUES (False)",
            "INSERT INTO Product (Part, Barcode, OEM) VALUES ('P1', 'B1', 'O1')", "INSERT INTO Customer (CustCode, CustomerType) VALUES ('T1', 'T')"}
            db.Execute(ddl)
        Next
        db.Close()
        ' pbo.mdb is created with no tables and closed straight away.
        eng.CreateDatabase(dir & "/pbo.mdb", ";LANGID=0x0409").Close()
        Return dir
    End Function

    ' One sale: a pbstrans header and one stock line per part, on the given day and batch.
    Public Sub AddSale(dir As String, id As String, day As String, batch As Integer, cust As String, parts As Double, profit As Double, qty As Double, price As Double)
        ' Values are spliced into the SQL text, so day must be a form Jet reads between # signs,
        ' such as 10/Mar/2024, and the text arguments must hold no single quote.
        Dim db As DAO.Database = New DAO.DBEngine().OpenDatabase(dir & "/pbs.mdb")
        ' The header reuses id as its InvNo and always takes EnteredFrom 'POS' and PmtMethod '1'.
        db.Execute("INSERT INTO Pbstrans (ID, CustCode, Name, DueDate, Parts, Profit, Items, InvNo, BatchNo, EnteredFrom, PmtMethod) VALUES ('" & id & "', '" & cust & "', 'N', #" & day & "#, " & parts & ", " & profit & ", " & qty & ", '" & id & "', " & batch & ", 'POS', '1')")
        ' The one stock line is always part P1 with FOB 0 and Cost 5; cust goes into Reference and
        ' qty into Supp, so a sale of qty 2 at price 50 gives Supp 2 and PreTaxPrice 50.
        db.Execute("INSERT INTO Stktrans (ID, Part, DueDate, InvNo, Reference, Lne, Supp, PreTaxPrice, FOB, Cost, BatchNo, EnteredFrom, PromoLine) VALUES ('" & id & "', 'P1', #" & day & "#, '" & id & "', '" & cust & "', '1', " & qty & ", " & price & ", 0, 5, " & batch & ", 'POS', False)")
        db.Close()
    End Sub

    ''' <summary>
    ''' Each row becomes an object array in field order, so callers index columns by their place in
    ''' the SELECT list.
    ''' </summary>
    Public Function Rows(file As String, sql As String) As List(Of Object())
        Dim db As DAO.Database = New DAO.DBEngine().OpenDatabase(file)
        Dim rs As DAO.Recordset = db.OpenRecordset(sql)
        Dim list As New List(Of Object())
        ' An empty result has EOF true at once and returns an empty list.
        While Not rs.EOF
            Dim r(rs.Fields.Count - 1) As Object
            For i As Integer = 0 To r.Length - 1 : r(i) = rs.Fields(i).Value : Next
            list.Add(r)
            rs.MoveNext()
        End While
        db.Close()
        Return list
    End Function
End Module
