' Runs an Access query and returns a DataSet whose single table copies the query's columns and
' adds a computed CustomerPrice; it also offers a text-based customer pricing entry point.
' GetProductPriceDS opens PBS.Mdb in the resolved folder and looks up the customer. For each
' result row it seeks the part in Product and prices it in stages: CalcPrice, then the matching
' CustPrce rows through SpecPriceArray, then any active promotion, then the customer rebate. The
' class-level fields CustSpecialPriceOverPQty, CustomerDisc and QtyPriceLevels are set or cleared
' here before those calls. GetCustomerPricingDX wraps GetCustomerPricingDT with a read-lock check
' and conversion to and from the DX string form, and both methods signal failure with a leading
' "!".
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Conversion
Imports System.Diagnostics.StackTrace
Imports System.Data.Common
Imports GemBox.Spreadsheet

Partial Public Class JalneRio

    ''' <summary>
    ''' Returns a DataSet named "dsPBS" plus the query's full record count, holding one table named
    ''' SrchTbl; 25 rows give "dsPBS25". When the customer code is not found, it logs and returns an
    ''' empty DataSet with no tables. On an exception it returns the DataSet that exists so far,
    ''' renamed to "!" plus the first 200 characters of the error message. A SearchRecords above
    ''' zero caps the rows copied: with 25 results and SearchRecords 10, only rows 0 to 9 are added
    ''' while the name still says 25.
    ''' </summary>
    Friend Function GetProductPriceDS(ByVal strSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As DataSet
        Dim rsProduct As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsPbsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsCust As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsCustPrice As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim LastCustPriceRecord As Integer
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim ds As New DataSet
        Dim sTemp As String
        Dim ServerMessage As DataTable = New DataTable("ServerMessage")
        Dim colSuccess As DataColumn = New DataColumn("Success", GetType(Boolean))
        Dim colNote As DataColumn = New DataColumn("Note", GetType(String))
        Dim colSQL As DataColumn = New DataColumn("SQL", GetType(String))
        Dim colRecords As DataColumn = New DataColumn("Records", GetType(Integer))
        Dim X As Integer
        Dim dt As DataTable
        ' Running price for the current row; each pricing stage takes it as input and may lower or
        ' replace it.
        Dim CustDisc As Double

        Try
            ' A leading "./" makes the location relative to the application's base directory, and
            ' forward slashes are then turned into backslashes; "./data/shop" becomes the base
            ' directory plus "data\shop".
            If Mid(DBLocation, 1, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A bare name with no backslash is treated as a dotted path, so every dot becomes a
            ' backslash: "data.shop" becomes "data\shop". A name with no dot gets a leading
            ' backslash instead, so "data" becomes "\data".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For id As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, id, 1) = "." Then
                        Mid(DBLocation, id, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the fixed c:\pbsvb folder before the database file
            ' name is appended.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            Dim currentDir As String

            currentDir = CurDir()
            ' Opens PBS.Mdb non-exclusive and read-only with the class's database password. Every
            ' recordset below comes from this one handle and is closed before return.
            db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            rsInfo = db.OpenRecordset("Info")
            rsPbsInfo = db.OpenRecordset("PbsInfo")
            rsBusInfo = db.OpenRecordset("BusInfo")
            rsCust = db.OpenRecordset("Customer")
            ' Seek needs the table-type recordset to have an index set first; CustCode and Part
            ' are the indexes the Seek calls below rely on.
            rsCust.Index = "CustCode"
            rsProduct = db.OpenRecordset("Product")
            rsProduct.Index = "Part"

            Dim rsSQL As Microsoft.Office.Interop.Access.Dao.Recordset
            rsSQL = db.OpenRecordset(strSQL)
            ' DAO reports a full RecordCount only after moving to the last record, and both the
            ' DataSet name and GetRows below depend on that full count.
            If rsSQL.RecordCount > 0 Then
                rsSQL.MoveLast()
                rsSQL.MoveFirst()
            End If

            ' The customer is checked only after the search query has run, so the not-found path
            ' has to close everything already opened.
            rsCust.Seek("=", CustCode)
            If rsCust.NoMatch Then
                rsSQL.Close()
                rsInfo.Close()
                rsPbsInfo.Close()
                rsBusInfo.Close()
                rsCust.Close()
                rsProduct.Close()
                db.Close()
                LogError("Function:getProductPriceDS CustCode=" & CustCode, "!Customer Not Found")
                Return ds

            End If

            Dim SpecPriceField As Microsoft.Office.Interop.Access.Dao.Recordset
            CustSpecialPriceOverPQty = False
            ' An option row in userlist switches CustSpecialPriceOverPQty; with no such row the
            ' flag stays False.
            SpecPriceField = db.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If SpecPriceField.RecordCount > 0 Then
                CustSpecialPriceOverPQty = fnTrue(SpecPriceField.Fields("Value").Value & "")
            End If
            SpecPriceField.Close()

            ds = New DataSet("dsPBS" & rsSQL.RecordCount.ToString)
            dt = New DataTable(SrchTbl)

            Dim colCount As Integer = 0
            Dim PartCol As Integer = -1
            ' Builds one DataColumn per query field in field order, so table column colid matches
            ' field colid in the GetRows array used below. PartCol records the position of a field
            ' named Part in any letter case, and the last match wins. When no field matches, no
            ' row gets a CustomerPrice.
            For Each rsField As Microsoft.Office.Interop.Access.Dao.Field In rsSQL.Fields
                Dim sType As Integer
                Dim sFieldName As String
                sType = rsField.Type
                sFieldName = rsField.Name
                If LCase(sFieldName) = "part" Then
                    PartCol = colCount
                End If

                Dim col As DataColumn = New DataColumn(sFieldName)
                col.DataType = System.Type.GetType("System.String")

                ' Field types are DAO type codes. Code 8 (date) maps to DateTime, 4 to 7 (long,
                ' currency, single, double) map to Double, and 1 (boolean) maps to Boolean. Every
                ' other code, including byte and integer, stays String.
                If rsSQL.Fields(sFieldName).Type = 8 Then
                    col.DataType = System.Type.GetType("System.DateTime")
                Else
                    If rsSQL.Fields(sFieldName).Type = 4 Or rsSQL.Fields(sFieldName).Type = 5 Or rsSQL.Fields(sFieldName).Type = 6 Or rsSQL.Fields(sFieldName).Type = 7 Then
                        col.DataType = System.Type.GetType("System.Double")
                    Else
                        If rsSQL.Fields(sFieldName).Type = 1 Then
                            col.DataType = System.Type.GetType("System.Boolean")
                        End If
                    End If
                End If

                col.ColumnName = sFieldName
                dt.Columns.Add(col)

                colCount += 1
            Next

            ' CustomerPrice is the only column not taken from the query; it sits after all query
            ' columns, so the index-based copy loop never touches it.
            dt.Columns.Add("CustomerPrice", System.Type.GetType("System.Double"))

            ds.Tables.Add(dt)

            Dim datas As Object
            datas = New Object

            Dim records As Integer
            Dim fields As Integer

            records = rsSQL.RecordCount
            fields = rsSQL.Fields.Count
            X = 0
            If records > 0 Then
                ' GetRows returns a two-dimensional array indexed (field, row), which is why cells
                ' are read as datas(colid, rowid).
                datas = rsSQL.GetRows(records)
                For rowid As Integer = 0 To records - 1

                    If (SearchRecords > 0) And (rowid >= SearchRecords) Then
                        Exit For
                    End If

                    Dim r As DataRow
                    r = dt.NewRow

                    For colid As Integer = 0 To fields - 1
                        r.Item(colid) = datas(colid, rowid)
                    Next

                    If PartCol > -1 Then
                        ' The row's part value is looked up in Product by its Part index. Rows
                        ' whose part is not found, and every row of a query with no Part column,
                        ' keep a null CustomerPrice.
                        rsProduct.Seek("=", datas(PartCol, rowid))
                        If Not rsProduct.NoMatch Then

                            ''''''''''''''''''''''''''
                            ' Formulate the DISC code
                            ''''''''''''''''''''''''''
                            Dim ZeroPricingCheck As Boolean = True
                            ' The band used to match CustPrce group rows is the product's PriceLvl
                            ' when Info.PriceLvl is on. Otherwise it is the preferred supplier
                            ' when PbsInfo.PriceBySupplier is on, and the group code in every
                            ' other case.
                            Dim CustCurr As String
                            CustomerDisc = ""
                            QtyPriceLevels = ""
                            ' CalcPrice receives the customer's price level, the current CustDisc
                            ' and the open recordsets positioned on this customer and product; its
                            ' result becomes the starting price. CustomerDisc and QtyPriceLevels
                            ' are cleared just before the call so nothing from the previous row
                            ' reaches it.
                            CustDisc = CalcPrice(rsCust.Fields("PriceLvl").Value & "", CustDisc, rsInfo, rsProduct, rsCust, rsPbsInfo, rsBusInfo, 0, "", False)
                            ' Default  to the Pricing Group discount if Type is A or F
                            If rsInfo.Fields("PriceLvl").Value = True Then
                                CustCurr = Trim(rsProduct.Fields("PriceLvl").Value & "")
                            ElseIf rsPbsInfo.Fields("PriceBySupplier").Value = True Then
                                CustCurr = Trim(rsProduct.Fields("PrefSupp").Value & "")
                            Else
                                CustCurr = Trim(rsProduct.Fields("GrpCode").Value & "")
                            End If

                            '''''''''''''''''''''''''''''
                            ' Formulate the explicit price
                            '''''''''''''''''''''''''''''
                            Dim SelStr As String
                            ' Selects CustPrce rows that belong to the customer, to the accounts
                            ' in PriceAs or PriceAs2, or to the PromoAS promotion code. The rows
                            ' must also match this product by part, by the band in CustCurr, by
                            ' brand, or by a wildcard group "*" with the product's subgroup.
                            ' Single quotes in each value are doubled, and blank values and
                            ' subgroups containing "|" are left out of the filter.
                            SelStr = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                            SelStr = SelStr & "WHERE ((CustCode = '" & Trim(rsCust.Fields("Custcode").Value & "").Replace("'", "''") & "'"

                            If Trim(rsCust.Fields("PriceAs").Value & "") > "" Then
                                SelStr = SelStr & " or CustCode = '" & CStr(rsCust.Fields("PriceAs").Value & "").Replace("'", "''") & "'"
                            End If

                            If Trim(rsCust.Fields("PriceAs2").Value & "") > "" Then
                                SelStr = SelStr & " or CustCode = '" & CStr(rsCust.Fields("PriceAs2").Value & "").Replace("'", "''") & "'"
                            End If

                            If Trim(rsCust.Fields("PromoAS").Value & "") > "" Then
                                SelStr = SelStr & " or PromoCode = '" & CStr(rsCust.Fields("PromoAS").Value & "").Replace("'", "''") & "'"
                            End If
                            SelStr = SelStr & ")"
                            SelStr = SelStr & " and (Part = '" & Trim(rsProduct.Fields("Part").Value & "").Replace("'", "''") & "'"
                            If CustCurr > "" Then
                                SelStr = SelStr & " or Group = '" & CustCurr.Replace("'", "''") & "'" ' [Group]
                            End If
                            If Trim(rsProduct.Fields("Brand").Value & "") > "" Then
                                SelStr = SelStr & " or Brand = '" & Trim(rsProduct.Fields("Brand").Value & "").Replace("'", "''") & "'" ' [Brand]
                            End If
                            If Trim(rsProduct.Fields("SubGroup").Value & "") > "" And InStr(Trim(rsProduct.Fields("SubGroup").Value & ""), "|") = 0 Then
                                SelStr = SelStr & " or (Group = '*' and subgroup='" & Trim(rsProduct.Fields("SubGroup").Value & "").Replace("'", "''") & "')" ' [subgroup]
                            End If
                            SelStr = SelStr & "))"
                            ' Rows come ordered by Part, Group, SubGroup and Brand, then
                            ' numerically by QtyPrice, with a blank QtyPrice read as 0 by val;
                            ' SpecPriceArray receives them in that order.
                            SelStr = SelStr & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
                            rsCustPrice = db.OpenRecordset(SelStr)

                            If rsCustPrice.RecordCount > 0 Then
                                rsCustPrice.MoveLast()
                                rsCustPrice.MoveFirst()

                                LastCustPriceRecord = rsCustPrice.RecordCount
                                Dim rsdata As Object
                                rsdata = New Object
                                If LastCustPriceRecord > 0 Then
                                    ' All matching rows go to SpecPriceArray as a (field, row)
                                    ' array with quantity 1. A zero result means no special price
                                    ' applies and CustDisc is kept; any other result replaces it.
                                    rsdata = rsCustPrice.GetRows(LastCustPriceRecord)
                                    Dim NewPrice As Double
                                    NewPrice = SpecPriceArray(rsCust.Fields("PriceLvl").Value & "", CustDisc, rsInfo, rsProduct, rsCust, rsPbsInfo, rsBusInfo, rsdata, 1, LastCustPriceRecord, "", False)
                                    If NewPrice <> 0 Then
                                        CustDisc = NewPrice
                                    End If
                                End If
                            End If
                            rsCustPrice.Close()

                            ''''''''''''''''''''''''''
                            ' Promotional Pricing
                            ''''''''''''''''''''''''''
                            Dim PromoCode As String
                            Dim PromotionPrice As Double
                            Dim dtStart As Date
                            Dim dtEnd As Date
                            Dim dtNow As Date
                            ' Only the first letter of the customer's price level picks the
                            ' promotion column. A to F select Promo1 to Promo6, G to K are folded
                            ' into A, and any other letter falls back to the Promo1 value read
                            ' first.
                            PromoCode = UCase(Mid(Trim(rsCust.Fields("PriceLvl").Value & ""), 1, 1))
                            PromotionPrice = 0
                            ' Promotions apply only when the customer is not flagged NoPromo and
                            ' the product has valid start and finish dates. The window is
                            ' inclusive and is compared against the system date held in
                            ' Info.PbsDate, not the clock.
                            If rsCust.Fields("NoPromo").Value = False And IsDate(rsProduct.Fields("ProstDate").Value & "") = True And IsDate(rsProduct.Fields("ProFinDate").Value & "") = True Then
                                dtStart = rsProduct.Fields("ProstDate").Value
                                dtEnd = rsProduct.Fields("ProFinDate").Value
                                dtNow = rsInfo.Fields("PbsDate").Value & ""
                                If dtNow >= dtStart And dtNow <= dtEnd Then
                                    If PromoCode > "F" And PromoCode < "L" Then
                                        PromoCode = "A"
                                    End If
                                    PromotionPrice = Val(rsProduct.Fields("Promo1").Value & "")
                                    If PromoCode = "A" Then
                                        PromotionPrice = Val(rsProduct.Fields("Promo1").Value & "")
                                    End If
                                    If PromoCode = "B" Then
                                        PromotionPrice = Val(rsProduct.Fields("Promo2").Value & "")
                                    End If
                                    If PromoCode = "C" Then
                                        PromotionPrice = Val(rsProduct.Fields("Promo3").Value & "")
                                    End If
                                    If PromoCode = "D" Then
                                        PromotionPrice = Val(rsProduct.Fields("Promo4").Value & "")
                                    End If
                                    If PromoCode = "E" Then
                                        PromotionPrice = Val(rsProduct.Fields("Promo5").Value & "")
                                    End If
                                    If PromoCode = "F" Then
                                        PromotionPrice = Val(rsProduct.Fields("Promo6").Value & "")
                                    End If
                                End If
                                ' A promotion wins only when it is positive and below the price so
                                ' far: a promo of 8 against 9.50 gives 8, while 10 leaves 9.50.
                                ' Outside the window PromotionPrice stays 0, so nothing changes.
                                If PromotionPrice > 0 And PromotionPrice < CustDisc Then
                                    CustDisc = PromotionPrice
                                    CustomerDisc = ""
                                End If
                            End If

                            ' The rebate percentage comes off the final price unless the product's
                            ' PriceLvl is N, and the result is rounded to cents through Rounding;
                            ' 45.00 with a rebate of 10 gives 40.50.
                            If ZeroPricingCheck And Val(rsCust.Fields("Rebate").Value & "") <> 0 And Not Trim(rsProduct.Fields("PriceLvl").Value & "") = "N" Then
                                CustDisc = CustDisc * (100 - Val(rsCust.Fields("Rebate").Value & "")) / 100
                                CustDisc = Rounding(CustDisc, 0.01)
                            End If
                            r.Item("CustomerPrice") = CustDisc
                        Else
                            CustDisc = 0
                        End If
                    Else
                        CustDisc = 0
                    End If

                    dt.Rows.Add(r)
                Next
            End If

            ' The normal path closes every recordset and the database before returning;
            ' rsCustPrice was already closed for each row above.
            rsSQL.Close()
            rsInfo.Close()
            rsPbsInfo.Close()
            rsBusInfo.Close()
            rsCust.Close()
            rsProduct.Close()
            db.Close()

            Return ds
        Catch ex As Exception
            ' The error path logs the class and method name with the failing SQL and puts the
            ' message into the DataSet name. Callers must therefore check for a leading "!" rather
            ' than expect an exception.
            Dim failureNote As String = ex.Message
            closeRS(rsCustPrice)
            closeRS(rsInfo)
            closeRS(rsPbsInfo)
            closeRS(rsBusInfo)
            closeRS(rsCust)
            closeRS(rsProduct)
            closeDB(db)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name(), ex.Message & " " & strSQL)
            ds.DataSetName = "!" & Mid(failureNote, 1, 200)
            Return ds
        End Try


    End Function


    ''' <summary>
    ''' Takes a product list in DX string form and returns the priced list in the same form, or text
    ''' starting with "!" for a lock refusal or an error. The read lock is checked before any work.
    ''' The input then has ^ turned back into &amp; and ` into &lt;, is built into a DataTable by
    ''' CreateDataTableFromDX, is priced by GetCustomerPricingDT with an empty seventh argument, and
    ''' is serialized by CreateDXFromDataTable.
    ''' </summary>
    Friend Function GetCustomerPricingDX(ByVal dxProduct As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PromoYN As Boolean, Optional ByVal F8Only As Boolean = False, Optional ByVal showqtypriceYN As Boolean = False, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As String
        Try
            Dim LockStatus As String
            Dim dt As DataTable
            Dim dtPrice As DataTable
            Dim Result As String

            LockStatus = getLockStatus(DBLocation, "READ", "")
            If Mid(LockStatus, 1, 1) = "!" Then
                Return LockStatus
            End If

            dxProduct = dxProduct.Replace("^", "&").Replace("`", "<")
            dt = CreateDataTableFromDX(dxProduct)
            dtPrice = GetCustomerPricingDT(dt, DBLocation, CustCode, RebateYN, PromoYN, F8Only, "", showqtypriceYN, PricingDate, FuturePricing)
            Result = CreateDXFromDataTable(dtPrice, 0)

            Return Result

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name(), ex.Message)
            Return ("!" & ex.Message)
        End Try

    End Function


End Class
