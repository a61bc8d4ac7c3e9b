' Builds a list of parts to move between two stock areas and returns it as delimited text. It
' first checks the read lock and works out the database folder. It then opens the Access database
' through DAO and runs a grouped sales query filtered by options read from orderO through getO.
' For each part sold, it seeks the product and its per-area stock rows and turns the sales total
' into an order quantity. Fields are joined with "~_" and rows with "~|", with the column header
' as row 0. Errors come back as text starting with "!", the same test applied to getLockStatus.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Web
Imports System.Security
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' orderO is read only through getO with row 1 and a field name, so every option below is a
    ''' named value on that first row.
    ''' </summary>
    Private Function GenerateBTReplaceSales(orderO() As String, fromArea As String, toArea As String, DBLocation As String) As String
        Dim D3 As String = ""
        Dim DB As Access.Dao.Database = Nothing
        Try
            Dim LockStatus As String = getLockStatus(DBLocation, "READ", "")
            ' A status starting with "!" is returned unchanged, so nothing is opened while the
            ' lock check fails.
            If Mid(LockStatus, 1, 1) = "!" Then Return LockStatus
            Dim picsDirectory As String = AppDomain.CurrentDomain.BaseDirectory() & "pics\"

            ' Examples of how the folder is resolved: "." becomes the application base folder;
            ' "./data/x" becomes base folder & "data\x"; a bare "abc.def" becomes "abc\def" and
            ' "abc" becomes "\abc"; an empty value falls back to the fixed default folder. A
            ' trailing backslash is then ensured.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory()
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' Opened shared and read-only with the password in dbPwd; because the folder already
            ' ends in "\", the full path holds a doubled backslash before the file name.
            DB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            Dim InfoRS As Access.Dao.Recordset = DB.OpenRecordset("Info")
            Dim PBSInfoRS As Access.Dao.Recordset = DB.OpenRecordset("PBSInfo")
            Dim BusInfoRS As Access.Dao.Recordset = DB.OpenRecordset("BusInfo")

            Dim ProdRS As Access.Dao.Recordset = DB.OpenRecordset("Product")
            ' Seek on these table recordsets needs Index set first; ProdCsgn is later sought with
            ' two values, part and area, through its "Part" index.
            ProdRS.Index = "Part"
            Dim ProdCsgnRS As Access.Dao.Recordset = DB.OpenRecordset("ProdCsgn")
            ProdCsgnRS.Index = "Part"
            Dim ProdAltRS As Access.Dao.Recordset = DB.OpenRecordset("ProdAlt")
            ProdAltRS.Index = "ProdSupp"

            ' Slot 0 holds the header and slots 1 to 1000 hold data rows, which matches the limit
            ' of 1000 rows enforced in the loop.
            Dim recArray(1000) As Object
            ' recHeader is reused: first for the column names, then overwritten for every data row
            ' before joining. Only slots 0 to 5 are filled, so each joined row ends with an empty
            ' seventh field.
            Dim recHeader(6) As Object
            recHeader(0) = "recordcount"
            recHeader(1) = "part"
            recHeader(2) = "description"
            recHeader(3) = "fromareaqty"
            recHeader(4) = "toareaqty"
            recHeader(5) = "orderqty"

            recArray(0) = String.Join("~_", recHeader)
            ' The BusInfo flag chooses whether stktrans is read with the pbo or the pbs prefix;
            ' the finished text goes through setDBOpenString with the folder.
            Dim ActivitiesB As Boolean = BusInfoRS.Fields("Activated999").Value
            Dim Suppliercode As String = ""
            Suppliercode = getO(orderO, 1, "SuppCode")
            Dim sql As String = ""
            If ActivitiesB Then
                sql = "Select stktrans.part, sum(stktrans.supp) as unitSales " &
                    "from pbo.stktrans inner join product on product.part = stktrans.part "
            Else
                sql = "Select stktrans.part, sum(stktrans.supp) as unitSales " &
                    "from pbs.stktrans inner join product on product.part = stktrans.part "
            End If

            ' Dates become yyyy-MM-dd inside # marks as Access literals; "where 1 = 1" lets every
            ' later filter start with " and" whether or not a start date was given.
            If IsDate(getO(orderO, 1, "FromDate")) Then sql = sql & " where  stktrans.duedate >= #" & Format(CDate(getO(orderO, 1, "FromDate")), "yyyy-MM-dd") & "#" Else sql = sql & " where 1 = 1"
            If IsDate(getO(orderO, 1, "ToDate")) Then sql = sql & " and stktrans.duedate <= #" & Format(CDate(getO(orderO, 1, "ToDate")), "yyyy-MM-dd") & "#"
            ' Each text filter applies only when it is non-blank after trimming, with single
            ' quotes doubled inside the literal; its Exclude flag turns = into <>.
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                    sql = sql & " and Product.GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    sql = sql & " and Product.GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                    sql = sql & " and Product.SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    sql = sql & " and  Product.SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If
            If Trim(getO(orderO, 1, "PrefSupp")) > "" Then sql = sql & " and Product.PrefSupp = '" & Replace(Trim(getO(orderO, 1, "PrefSupp")), "'", "''") & "'"
            If Trim(getO(orderO, 1, "Brand")) > "" Then sql = sql & " and Product.Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                    sql = sql & " and  Product.Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    sql = sql & " and  Product.Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If
            ' Only transactions whose FromArea equals the toArea argument are summed.
            sql = sql & " and  Stktrans.FromArea = '" & Replace(toArea, "'", "''") & "'"
            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then sql = sql & " and  Product.Active = true  "
            ' Yields one row per part, with unitSales as the sum of supp.
            sql = sql & " GROUP BY Stktrans.Part"
            sql = setDBOpenString(sql, DBLocation)
            Dim SalesRS As Access.Dao.Recordset = DB.OpenRecordset(sql)
            Dim SW As New Stopwatch
            SW.Start()
            Dim unitSales As Double = 0
            Dim recordCount As Integer = 0
            Dim fromAreaBOSuppStk As Double = 0
            Dim toAreaSuppStk As Integer = 0
            Dim fromAreaAvailableQty As Double = 0

            Dim fromAreaSuppStk As Double = 0
            Dim fromAreaCustBO As Double = 0
            Dim toAreaCustBO As Double = 0
            Dim fromAreaSupplierBO As Double = 0

            ' MoveLast then MoveFirst moves through the whole result before the loop starts again
            ' from the first row.
            If SalesRS.RecordCount > 0 Then
                SalesRS.MoveLast()
                SalesRS.MoveFirst()

                Do While Not SalesRS.EOF
                    ' Appending "" turns a Null field into an empty string before it reaches Seek
                    ' or Val.
                    ProdRS.Seek("=", SalesRS.Fields("Part").Value & "")
                    If Not ProdRS.NoMatch Then
                        unitSales = Val(SalesRS.Fields("unitSales").Value & "")

                        ProdCsgnRS.Seek("=", ProdRS.Fields("Part").Value & "", fromArea)
                        If Not ProdCsgnRS.NoMatch Then
                            ' The quantity available in fromArea is in-stock less JCOrdQty; it is
                            ' 0 when that area has no row for the part.
                            fromAreaAvailableQty = Val(ProdCsgnRS.Fields("InStkQty").Value & "") - Val(ProdCsgnRS.Fields("JCOrdQty").Value & "")
                        Else
                            fromAreaAvailableQty = 0
                        End If
                        ' The second seek reads the toArea row; its InStkQty is what the toareaqty
                        ' column reports.
                        ProdCsgnRS.Seek("=", ProdRS.Fields("Part").Value & "", toArea)
                        If Not ProdCsgnRS.NoMatch Then
                            fromAreaSuppStk = Val(ProdCsgnRS.Fields("InStkQty").Value & "")

                            fromAreaSupplierBO = Val(ProdCsgnRS.Fields("BkOrdQty").Value & "")
                            fromAreaCustBO = Val(ProdCsgnRS.Fields("CustOrdQty").Value & "")
                            toAreaCustBO = Val(ProdCsgnRS.Fields("SuppOrdQty").Value & "")

                        Else
                            fromAreaSuppStk = 0
                            fromAreaSupplierBO = 0
                            fromAreaCustBO = 0
                            toAreaCustBO = 0
                        End If

                        ' Each back-order figure counts only when its Adjust flag is true and the
                        ' figure is not negative.
                        If fromAreaSupplierBO < 0 Or Not fnTrue(getO(orderO, 1, "AdjustBO")) Then fromAreaSupplierBO = 0
                        If fromAreaCustBO < 0 Or Not fnTrue(getO(orderO, 1, "AdjustCO")) Then fromAreaCustBO = 0
                        If toAreaCustBO < 0 Or Not fnTrue(getO(orderO, 1, "AdjustSO")) Then toAreaCustBO = 0

                        ' AdjustStock subtracts the toArea stock from the raw sales total.
                        If fnTrue(getO(orderO, 1, "AdjustStock")) Then
                            unitSales = Val(SalesRS.Fields("unitSales").Value & "") - fromAreaSuppStk

                        End If
                        ' Example: sales 20 with AdjustStock and a toArea stock of 5 gives 15;
                        ' adding 3 and 2 for the back orders and subtracting 4 for SuppOrdQty
                        ' gives 16; with StockedOnly and 10 available, the result is capped to 10.
                        unitSales = unitSales + fromAreaSupplierBO + fromAreaCustBO - toAreaCustBO
                        If fnTrue(getO(orderO, 1, "StockedOnly")) Then
                            If fromAreaAvailableQty < unitSales Then unitSales = fromAreaAvailableQty

                        End If

                        ' A negative result is clamped to 0, and parts with 0 are left out of the
                        ' output.
                        If unitSales < 0 Then unitSales = 0
                        If unitSales > 0 Then
                            ' Once 1000 rows are stored, control jumps to the finish label and the
                            ' remaining parts are skipped.
                            If recordCount > 999 Then GoTo finishedRS
                            recordCount = recordCount + 1

                            recHeader(0) = recordCount
                            recHeader(1) = Trim(ProdRS.Fields("Part").Value & "")
                            recHeader(2) = Trim(ProdRS.Fields("Descr").Value & "")
                            ' "#####0" writes whole numbers, so fractional quantities are rounded
                            ' in the output.
                            recHeader(3) = Format(fromAreaAvailableQty, "#####0")
                            recHeader(4) = Format(fromAreaSuppStk, "#####0")
                            recHeader(5) = Format(unitSales, "#####0")

                            recArray(recordCount) = String.Join("~_", recHeader)
                        End If
                    End If
                    SalesRS.MoveNext()
                Loop
            End If
' Reached by GoTo finishedRS because label names in VB are not case-sensitive.
Finishedrs:
            SW.Stop()
            ' Trims the array to the header plus the filled rows so the join adds no empty rows;
            ' for example, 3 rows leave recArray(0) to recArray(3).
            ReDim Preserve recArray(recordCount)
            D3 = String.Join("~|", recArray)

            ' Every recordset and the database are closed before the table string is returned.
            InfoRS.Close()
            PBSInfoRS.Close()
            BusInfoRS.Close()
            ProdRS.Close()
            ProdCsgnRS.Close()
            ProdAltRS.Close()
            SalesRS.Close()
            DB.Close()

            Return D3
        Catch ex As Exception
            ' Logs the class and method name with the message, closes the database through closeDB
            ' and returns the message prefixed with "!" for the caller to test.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(DB)
            Return "!" & ex.Message
        End Try
    End Function


End Class
