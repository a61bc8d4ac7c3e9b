' Builds a delimited list of quantities to move from one stock area to another, read from the PBS
' Access database through DAO. The method checks the read lock first, then resolves the database
' folder and opens it. It sums stktrans.supp per part with a query built from the option values in
' orderO, then looks up each part in Product and in ProdCsgn for both areas. From these it derives
' a quantity for each part and returns one header row and up to 1000 data rows. Fields within a
' row are joined by "~_" and rows by "~|"; any failure returns text starting with "!".
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Web.Script.Services
Imports System.Web.Services.Description
Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Linq
Imports System.Object
Imports System.Math
Imports System.Convert
Imports System.Globalization
Imports System.Diagnostics
Imports _SP = PeachDataServerSQL.PBS.SP
Imports _FN = PeachDataServerSQL.PBS.FN
Imports System.Xml.Serialization
Imports System.Web.UI
Imports System.Drawing.Imaging

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region "Business Transfer Stock Adjustments"
    ''' <summary>
    ''' Every option is read with getO(orderO, 1, name), so all filters and adjustment flags come
    ''' from the same entry of orderO; fromArea supplies available stock and toArea supplies the
    ''' sales and on-hand figures.
    ''' </summary>
    Private Function GenerateBTReplaceSales(ByVal orderO() As String, ByVal fromArea As String, ByVal toArea As String, ByVal DBLocation As String) As String
        Dim ProductDb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim bdt As DateTime
            Dim edt As DateTime
            Dim elapsedTime As Double
            Dim procRsCurr As Long
            Dim createIndex As Boolean
            Dim readLocked As String
            Dim elapseString As String
            Dim deleteStmt As String
            Dim updateStmt As String
            Dim indexStmt As String
            Dim replaceStmt As String


            ' A lock result starting with "!" is passed back unchanged, before the database is
            ' touched, so callers see one error convention for both lock and runtime failures.
            readLocked = getLockStatus(DBLocation, "READ", "")
            If Mid(readLocked, 1, 1) = "!" Then
                Return readLocked
            End If

            Dim deleteRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim updateRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim indexRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim srcRs As Microsoft.Office.Interop.Access.Dao.Recordset

            Dim ProdCsgnRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim ProdAltRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim ProdcodeRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim InfoRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim PBSInfoRs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim BusInfoRs As Microsoft.Office.Interop.Access.Dao.Recordset

            Dim sqlStr As String
            Dim result As String
            Dim sortField As String
            Dim sortKey As String
            Dim rangeField As String
            Dim fromDocKey As String = ""
            Dim toDocKey As String = ""
            Dim tableName As String
            Dim indexList As String
            Dim Part As String
            Dim DbLocCur As String
            Dim DbDateStr As String
            Dim numbytes As Long = 0
            Dim dataOut As String
            Dim dataArr() As Object
            Dim itemArr(0 To 6) As Object
            Dim iCount As Integer = 0
            Dim iTmp As Integer
            Dim sortPart As String
            Dim sortDesc As String
            Dim sortFromQty As String
            Dim sortToQty As String
            Dim sortUnitSales As String
            Dim UseToAreaSales As Boolean
            Dim sortOrderQty As String
            Dim UnitSales As Double
            Dim FromAreaQty As Double
            Dim ToAreaQty As Double = 0
            Dim OrdQty As Double = 0
            Dim InTransit As Double ' BackOrder + CustOrder - SuppOrder
            Dim adjqty As Double = 0
            Dim OrderWhere As String
            Dim IncludeThisRecord As Boolean
            Dim BoxQty As Integer
            Dim ClientRef As String
            Dim StartBrand As String
            Dim EndBrand As String
            Dim SourcePBDb As String
            Dim SourcePrint As Integer
            Dim SaveDelimiter As String
            Dim rptText As String = ""

            Dim fbo As Boolean

            Dim PicsLocation As String
            PicsLocation = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"

            ' Folder resolution examples: "." becomes the application base folder, "./data/x"
            ' becomes base folder & "data\x", "shop.main" becomes "shop\main", "shop" becomes
            ' "\shop", and "" becomes c:\pbsvb; every result then gets a trailing backslash.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then

                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' The third argument opens the database read-only, and the password is passed in the
            ' DAO connect string.
            ProductDb = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            InfoRs = ProductDb.OpenRecordset("Info")
            PBSInfoRs = ProductDb.OpenRecordset("PBSInfo")
            BusInfoRs = ProductDb.OpenRecordset("BusInfo")
            ProdcodeRs = ProductDb.OpenRecordset("Product")
            ' Each Index must be set before Seek is called on that recordset. ProdCsgn's "Part"
            ' index is sought with two keys, part then area, below.
            ProdcodeRs.Index = "Part"
            ProdCsgnRs = ProductDb.OpenRecordset("ProdCsgn")
            ProdCsgnRs.Index = "Part"
            ProdAltRs = ProductDb.OpenRecordset("ProdAlt")
            ProdAltRs.Index = "ProdSupp"

            ' Slot 0 holds the header and slots 1 to 1000 hold rows. itemArr has seven slots but
            ' only 0 to 5 are filled, so every joined row, header included, ends with an empty
            ' seventh field.
            ReDim dataArr(0 To 1000)
            itemArr(0) = "recordcount"
            itemArr(1) = "part"
            itemArr(2) = "description"
            itemArr(3) = "fromareaqty"
            itemArr(4) = "toareaqty"
            itemArr(5) = "orderqty"

            dataArr(0) = String.Join("~_", itemArr)


            ' The BusInfo flag Activated999 only picks which stktrans prefix, pbo or pbs, the
            ' sales query uses.
            fbo = BusInfoRs.Fields("Activated999").Value
            fromDocKey = getO(orderO, 1, "SuppCode")

            If fbo = True Then
                sqlStr = "Select stktrans.part, sum(stktrans.supp) as unitSales " & _
                         "from pbo.stktrans inner join product on product.part = stktrans.part "
            Else
                sqlStr = "Select stktrans.part, sum(stktrans.supp) as unitSales " & _
                         "from pbs.stktrans inner join product on product.part = stktrans.part "
            End If

            ' When FromDate is not a valid date the query gets "where 1 = 1", so every later
            ' clause can begin with "and". Dates are written as yyyy-MM-dd inside # delimiters.
            If IsDate(getO(orderO, 1, "FromDate")) Then
                sqlStr = sqlStr & " where  stktrans.duedate >= #" & Format(CDate(getO(orderO, 1, "FromDate")), "yyyy-MM-dd") & "#"
            Else
                sqlStr = sqlStr & " where 1 = 1"
            End If

            If IsDate(getO(orderO, 1, "ToDate")) Then
                sqlStr = sqlStr & " and stktrans.duedate <= #" & Format(CDate(getO(orderO, 1, "ToDate")), "yyyy-MM-dd") & "#"
            End If

            ' Each text filter is trimmed and has single quotes doubled before insertion. The
            ' matching Exclude flag turns = into <>, and a blank value adds no clause.
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then ' ... Group Code
                If fnTrue(getO(orderO, 1, "ExcludeGrpCode")) = False Then
                    sqlStr = sqlStr & " and Product.GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    sqlStr = sqlStr & " and Product.GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If

            If Trim(getO(orderO, 1, "SubGroup")) > "" Then ' ... Subgroup
                If fnTrue(getO(orderO, 1, "ExcludeSubGroup")) = False Then
                    sqlStr = sqlStr & " and Product.SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    sqlStr = sqlStr & " and  Product.SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If

            If Trim(getO(orderO, 1, "PrefSupp")) > "" Then ' ... Preferred Supplier
                sqlStr = sqlStr & " and Product.PrefSupp = '" & Replace(Trim(getO(orderO, 1, "PrefSupp")), "'", "''") & "'"
            End If

            If Trim(getO(orderO, 1, "Brand")) > "" Then ' ... Brand
                sqlStr = sqlStr & " and Product.Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            End If

            If Trim(getO(orderO, 1, "Category")) > "" Then ' ... Category
                If fnTrue(getO(orderO, 1, "ExcludeCategory")) = False Then
                    sqlStr = sqlStr & " and  Product.Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    sqlStr = sqlStr & " and  Product.Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If

            ' The sum only counts stktrans rows whose FromArea equals the toArea argument,
            ' whatever other filters apply.
            sqlStr = sqlStr & " and  Stktrans.FromArea = '" & Replace(toArea, "'", "''") & "'"

            If fnTrue(getO(orderO, 1, "ActiveOnly")) = True Then
                sqlStr = sqlStr & " and  Product.Active = true  "
            End If

            sqlStr = sqlStr & " GROUP BY Stktrans.Part"

            ' The finished query is passed through setDBOpenString with the database location
            ' before it is opened.
            sqlStr = setDBOpenString(sqlStr, DBLocation)

            srcRs = ProductDb.OpenRecordset(sqlStr)

            Dim sw As Stopwatch = New Stopwatch
            sw.Start()

            Dim qtySales As Double = 0

            Dim prodOK As Boolean = False
            Dim suppOK As Boolean = False
            Dim prodSuppOK As Boolean = False
            Dim srAreaList As String
            Dim dr As DataRow
            Dim toAreaOK As Boolean = False
            Dim fromAreaOK As Boolean = False
            Dim areaOK As Boolean
            Dim i As Integer
            Dim areaList() As String
            Dim calcOrdQty As Boolean = True
            Dim costCode As String
            Dim adjUnitSales As Double
            Dim SiteQty() As Double
            Dim arqty As Double
            Dim InStkQty As Double
            Dim SiteMixQty As Long
            Dim BkOrdQty As Double
            Dim CustOrdQty As Double
            Dim SuppOrdQty As Double

            ' MoveLast then MoveFirst makes DAO read every row before the loop starts at the first
            ' record; an empty result skips straight to building a header-only reply.
            If srcRs.RecordCount > 0 Then
                srcRs.MoveLast()
                srcRs.MoveFirst()

                Do While srcRs.EOF = False
                    ' Parts that Seek cannot find in Product are skipped entirely and produce no
                    ' row.
                    ProdcodeRs.Seek("=", srcRs.Fields("Part").Value & "")
                    If ProdcodeRs.NoMatch = False Then
                        UnitSales = Val(srcRs.Fields("unitSales").Value & "")
                        ProdCsgnRs.Seek("=", ProdcodeRs.Fields("Part").Value & "", fromArea)

                        If ProdCsgnRs.NoMatch = False Then
                            ' Available source stock is InStkQty minus JCOrdQty; with no ProdCsgn
                            ' row for fromArea it is 0.
                            FromAreaQty = Val(ProdCsgnRs.Fields("InStkQty").Value & "") - Val(ProdCsgnRs.Fields("JCOrdQty").Value & "")
                        Else
                            FromAreaQty = 0.0
                        End If

                        ' The same ProdCsgn recordset is re-sought for the destination area, so
                        ' FromAreaQty must be captured before this call moves the cursor.
                        ProdCsgnRs.Seek("=", ProdcodeRs.Fields("Part").Value & "", toArea)

                        If ProdCsgnRs.NoMatch = False Then
                            InStkQty = Val(ProdCsgnRs.Fields("InStkQty").Value & "")
                            BkOrdQty = Val(ProdCsgnRs.Fields("BkOrdQty").Value & "")
                            CustOrdQty = Val(ProdCsgnRs.Fields("CustOrdQty").Value & "")
                            SuppOrdQty = Val(ProdCsgnRs.Fields("SuppOrdQty").Value & "")
                        Else
                            InStkQty = 0
                            BkOrdQty = 0
                            CustOrdQty = 0
                            SuppOrdQty = 0
                        End If

                        ' A negative order figure, or one whose Adjust flag is off, counts as 0 in
                        ' the calculation below.
                        If BkOrdQty < 0 Or fnTrue(getO(orderO, 1, "AdjustBO")) = False Then BkOrdQty = 0
                        If CustOrdQty < 0 Or fnTrue(getO(orderO, 1, "AdjustCO")) = False Then CustOrdQty = 0
                        If SuppOrdQty < 0 Or fnTrue(getO(orderO, 1, "AdjustSO")) = False Then SuppOrdQty = 0

                        ' With AdjustStock on, destination stock on hand is subtracted from the
                        ' summed sales before order figures are applied.
                        If fnTrue(getO(orderO, 1, "AdjustStock")) Then
                            UnitSales = Val(srcRs.Fields("unitSales").Value & "") - InStkQty
                        End If

                        ' Example: sales 10, AdjustStock on with InStkQty 4, BkOrd 2, CustOrd 1,
                        ' SuppOrd 3 gives 10 - 4 + 2 + 1 - 3 = 6. With StockedOnly and FromAreaQty
                        ' 5 it becomes 5.
                        UnitSales = UnitSales + BkOrdQty + CustOrdQty - SuppOrdQty

                        If fnTrue(getO(orderO, 1, "StockedOnly")) = True Then
                            If FromAreaQty < UnitSales Then
                                UnitSales = FromAreaQty
                            End If
                        End If

                        ' A negative result is clamped to 0, so parts with no net requirement
                        ' never appear in the output.
                        If UnitSales < 0 Then UnitSales = 0

                        If UnitSales > 0 Then
                            ' The check runs before the increment, so once 1000 rows are stored
                            ' the loop ends even if source records remain.
                            If iCount > 999 Then Exit Do

                            iCount = iCount + 1
                            itemArr(0) = iCount
                            itemArr(1) = Trim(ProdcodeRs.Fields("Part").Value & "")
                            itemArr(2) = Trim(ProdcodeRs.Fields("Descr").Value & "")
                            ' The "#####0" format rounds to a whole number with no separators. The
                            ' toareaqty column holds the destination InStkQty and the orderqty
                            ' column holds the adjusted UnitSales.
                            itemArr(3) = Format(FromAreaQty, "#####0")
                            itemArr(4) = Format(InStkQty, "#####0")
                            itemArr(5) = Format(UnitSales, "#####0")
                            dataArr(iCount) = String.Join("~_", itemArr)
                        End If
                    End If
                    srcRs.MoveNext()
                Loop
            End If
            sw.Stop()
            ' Shrinking the array to iCount drops unused slots so the join emits no empty trailing
            ' rows; with no qualifying parts only the header remains.
            ReDim Preserve dataArr(0 To iCount)
            rptText = String.Join("~|", dataArr)

            ' All recordsets are closed before the database that owns them.
            InfoRs.Close()
            PBSInfoRs.Close()
            BusInfoRs.Close()
            ProdcodeRs.Close()
            ProdCsgnRs.Close()
            ProdAltRs.Close()
            srcRs.Close()
            ProductDb.Close()

            Return rptText

        Catch ex As Exception
            ' The error is logged under the class and method name, and the database is closed
            ' through closeDB. The message comes back prefixed with "!", the same convention used
            ' by the lock check.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(ProductDb)
            Return "!" & ex.Message
        End Try
    End Function

#End Region


End Class
