' Stand-in for the sync server's Online.asmx (an outside server the code base does not hold).
' It answers the operations 001_DorvaVex and 005_NordaVia call (GetCDS, UpdateDS, ReceiveProductSales,
' ReceiveSummarySales, UpdateDXData) from the files it keeps: BradeZaStats.mdb (store customers, sales
' lines, sales summaries, stock analysis) and the parts file (bradezaparts.mdb) in the folder the caller names.
Imports System.Web.Services

<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class Online
    Inherits WebService

    Private Shared ReadOnly Engine As New DAO.DBEngine

    ' Tables the server keeps for the sales it is sent; created the first time a file is opened.
    Private Shared ReadOnly StatsTables As String() = {
        "CREATE TABLE Customer (UID COUNTER PRIMARY KEY, StoreCode TEXT(20), StoreName TEXT(50), DatabaseLcn TEXT(255), PbsVersion TEXT(50), FirstActualSyncDate DATETIME, LastActualSyncDate DATETIME, LastDuration DOUBLE, LastDataSyncDate DATETIME, PeachPro YESNO)",
        "CREATE TABLE SummaryTrans (UID COUNTER PRIMARY KEY, StoreCode TEXT(20), StoreName TEXT(50), [Date] DATETIME, PaymentType TEXT(10), Sales DOUBLE, COGS DOUBLE, TransCount LONG, Items DOUBLE, ID TEXT(20), BatchNo DOUBLE)",
        "CREATE TABLE DetailTrans (UID COUNTER PRIMARY KEY, StoreCode TEXT(20), [Date] DATETIME, InvNo TEXT(20), CustomerGroup TEXT(5), Lne TEXT(10), Part TEXT(30), PartType TEXT(30), Qty DOUBLE, PreTaxPrice DOUBLE, FOB DOUBLE, Cost DOUBLE, Promo TEXT(5), SupplierNo TEXT(30), BatchNo DOUBLE)",
        "CREATE TABLE StockAnalysis (UID COUNTER PRIMARY KEY, StoreCode TEXT(20), StkMonth LONG, StkYear LONG, StockValue DOUBLE, DeadStock DOUBLE, LSyncDate TEXT(30), CoreCompliance DOUBLE)"}

    Private Shared ReadOnly SummaryFields As String() = {"StoreCode", "StoreName", "Date", "PaymentType", "Sales", "COGS", "TransCount", "Items", "ID", "BatchNo"}
    Private Shared ReadOnly DetailFields As String() = {"StoreCode", "Date", "InvNo", "CustomerGroup", "Lne", "Part", "PartType", "Qty", "PreTaxPrice", "FOB", "Cost", "Promo", "SupplierNo", "BatchNo"}

    Private Shared Function OpenDb(path As String) As DAO.Database
        Dim isStats As Boolean = IO.Path.GetFileName(path.Replace("\", "/")).ToLower() = "bradezastats.mdb"
        Dim db As DAO.Database
        Dim file As String = path.Replace("\", "/")
        Dim dir As String = IO.Path.GetDirectoryName(file)
        ' the file is found without regard to case, as the engine finds it
        Dim exists As Boolean = IO.Directory.Exists(dir) AndAlso IO.Directory.GetFiles(dir).Any(Function(x) String.Equals(IO.Path.GetFileName(x), IO.Path.GetFileName(file), StringComparison.OrdinalIgnoreCase))
        If isStats AndAlso Not exists Then
            db = Engine.CreateDatabase(path, DAO.LanguageConstants.dbLangGeneral)
            For Each ddl As String In StatsTables
                db.Execute(ddl)
            Next
        Else
            db = Engine.OpenDatabase(path)
        End If
        Return db
    End Function

    Private Shared Function DbPath(dbLocation As String, db As String) As String
        Return dbLocation.TrimEnd("\"c, "/"c) & "/" & db
    End Function

    ' Runs SrchSQL on the file and hands back its rows as one table named SrchTbl.
    ' On failure the DataSet has no table and carries the error text in its name, as the callers read it.
    <WebMethod()>
    Public Function GetCDS(SrchSQL As String, SrchTbl As String, DBLocation As String, db As String) As DataSet
        Dim ds As New DataSet
        Try
            Dim pdb As DAO.Database = OpenDb(DbPath(DBLocation, db))
            Dim rs As DAO.Recordset = pdb.OpenRecordset(SrchSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            Dim tbl As New DataTable(SrchTbl)
            For Each f As DAO.Field In rs.Fields
                tbl.Columns.Add(f.Name, ClrType(f.Type))
            Next
            While Not rs.EOF
                Dim dr As DataRow = tbl.NewRow
                For i As Integer = 0 To rs.Fields.Count - 1
                    dr(i) = If(rs.Fields(i).Value Is Nothing, DBNull.Value, rs.Fields(i).Value)
                Next
                tbl.Rows.Add(dr)
                rs.MoveNext()
            End While
            rs.Close()
            pdb.Close()
            ds.Tables.Add(tbl)
        Catch ex As Exception
            ds.DataSetName = "GetCDS Error: " & ex.Message
        End Try
        Return ds
    End Function

    Private Shared Function ClrType(t As Short) As Type
        Select Case t
            Case DAO.DataTypeEnum.dbBoolean : Return GetType(Boolean)
            Case DAO.DataTypeEnum.dbByte, DAO.DataTypeEnum.dbInteger, DAO.DataTypeEnum.dbLong : Return GetType(Integer)
            Case DAO.DataTypeEnum.dbCurrency, DAO.DataTypeEnum.dbSingle, DAO.DataTypeEnum.dbDouble, DAO.DataTypeEnum.dbDecimal, DAO.DataTypeEnum.dbBigInt : Return GetType(Double)
            Case DAO.DataTypeEnum.dbDate : Return GetType(Date)
            Case Else : Return GetType(String)
        End Select
    End Function

    ' Writes each row of each table into the file (db is its full path): UID 0 adds a row, any other UID updates that row.
    <WebMethod()>
    Public Function UpdateDS(ds As DataSet, db As String) As String
        Try
            Dim pdb As DAO.Database = OpenDb(db)
            For Each tbl As DataTable In ds.Tables
                For Each dr As DataRow In tbl.Rows
                    Dim names As New List(Of String), values As New List(Of Object)
                    For Each c As DataColumn In tbl.Columns
                        If c.ColumnName.ToUpper <> "UID" AndAlso Not IsDBNull(dr(c)) Then names.Add(c.ColumnName) : values.Add(dr(c))
                    Next
                    WriteRow(pdb, tbl.TableName, Val(dr("UID") & ""), names, values)
                Next
            Next
            pdb.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' dx: first line the field names, then one line per row ("~_" between fields, "~|" between lines); UID 0 adds, else updates.
    <WebMethod()>
    Public Function UpdateDXData(dx As String, dxTable As String, dbLocation As String, db As String) As String
        Try
            Dim lines As String() = Split(dx, "~|")
            Dim head As String() = Split(lines(0), "~_")
            Dim pdb As DAO.Database = OpenDb(DbPath(dbLocation, db))
            For l As Integer = 1 To lines.Length - 1
                Dim cells As String() = Split(lines(l), "~_")
                Dim names As New List(Of String), values As New List(Of Object)
                Dim uid As Double = 0
                For i As Integer = 0 To head.Length - 1
                    If head(i).ToUpper = "UID" Then uid = Val(cells(i)) Else names.Add(head(i)) : values.Add(cells(i))
                Next
                WriteRow(pdb, dxTable, uid, names, values)
            Next
            pdb.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' Product sales lines from a store: fields as DetailFields, lines "~|", fields "~_".
    <WebMethod()>
    Public Function ReceiveProductSales(dbLocation As String, dx As String) As String
        Return Receive(dbLocation, dx, "DetailTrans", DetailFields)
    End Function

    ' Summary sales lines from a store: fields as SummaryFields.
    <WebMethod()>
    Public Function ReceiveSummarySales(dbLocation As String, dx As String) As String
        Return Receive(dbLocation, dx, "SummaryTrans", SummaryFields)
    End Function

    Private Shared Function Receive(dbLocation As String, dx As String, table As String, fields As String()) As String
        Try
            Dim pdb As DAO.Database = OpenDb(DbPath(dbLocation, "BradeZaStats.mdb"))
            For Each line As String In Split(dx, "~|")
                If line = "" Then Continue For
                Dim cells As String() = Split(line, "~_")
                Dim values As New List(Of Object)
                For i As Integer = 0 To fields.Length - 1
                    values.Add(If(i < cells.Length, cells(i), ""))
                Next
                WriteRow(pdb, table, 0, New List(Of String)(fields), values)
            Next
            pdb.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' The stores write their dates day first, as the Australian client formats them.
    Private Shared ReadOnly StoreCulture As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("en-AU")

    Private Shared Function StoreDate(s As String) As Date
        Dim d As Date
        If Date.TryParse(s, StoreCulture, Globalization.DateTimeStyles.None, d) Then Return d
        Return CDate(s)
    End Function

    Private Shared Sub WriteRow(pdb As DAO.Database, table As String, uid As Double, names As List(Of String), values As List(Of Object))
        Dim rs As DAO.Recordset
        If uid = 0 Then
            rs = pdb.OpenRecordset("SELECT * FROM [" & table & "]", DAO.RecordsetTypeEnum.dbOpenDynaset)
            rs.AddNew()
        Else
            rs = pdb.OpenRecordset("SELECT * FROM [" & table & "] WHERE UID = " & uid, DAO.RecordsetTypeEnum.dbOpenDynaset)
            If rs.EOF Then rs.AddNew() Else rs.Edit()
        End If
        For i As Integer = 0 To names.Count - 1
            Dim f As DAO.Field = rs.Fields(names(i))
            Dim v As Object = values(i)
            If TypeOf v Is String AndAlso f.Type <> DAO.DataTypeEnum.dbText AndAlso f.Type <> DAO.DataTypeEnum.dbMemo Then
                If v = "" Then v = DBNull.Value Else If f.Type = DAO.DataTypeEnum.dbDate Then v = StoreDate(v) Else If f.Type = DAO.DataTypeEnum.dbBoolean Then v = CBool(v) Else v = Val(v)
            End If
            f.Value = v
        Next
        rs.Update()
        rs.Close()
    End Sub

End Class
