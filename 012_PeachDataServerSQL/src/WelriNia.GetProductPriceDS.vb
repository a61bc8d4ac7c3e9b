' Opens the PBS Access database read-only through DAO and turns product queries into
' customer-priced results. GetProductPriceDS runs a caller-supplied SQL statement, copies each row
' into a typed DataTable and adds a CustomerPrice column. That price is built from CalcPrice, then
' SpecPriceArray over matching CustPrce rows, then a dated promotion price and finally the
' customer's rebate. GetCustomerPricingDX takes a DX text table, prices it through
' GetCustomerPricingDT and returns the result as DX text. Errors are reported with a leading "!",
' either in the returned string or in the DataSet name.
Imports System.Windows
Imports System.Net.Mail
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions
Imports System.Reflection

Imports GemBox.Spreadsheet

Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Runtime.InteropServices

Imports Microsoft.Office.Interop.Access
Imports Microsoft.Reporting.WebForms
Imports PDM


Partial Public Class WelriNia

   ''' <summary>
   ''' Gets a filtered set of product pricing
   ''' </summary>
   Friend Function GetProductPriceDS(strSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
      ' DS is replaced by a named DataSet once the customer is found, so an unknown customer gets
      ' this empty one with no tables.
      Dim DS As New DataSet
      Dim Product As Dao.Recordset
      Dim Cust, PbsInfo, Products, BusInfo, Info As Dao.Recordset
      Dim Database As Dao.Database
      Dim DBWork As String
      Dim DT As DataTable
      Dim DC As DataColumn
      Dim FieldName As String
      Dim I, J As Integer
      Dim DR As DataRow
      Dim QtyPrice As Double
      Dim FldType As Integer
      Dim Rows As Integer
      Dim QtyRows As Integer
      Dim RstSQL As String
      Dim qtyPriceTable As Dao.Recordset
      Dim F As Dao.Field
      Dim CurrDir As String
      Dim PricedParts As Integer
      Dim dataArray As Object
      Dim Fields As Integer

      Dim tbl As New DataTable("ServerMessage")
      Dim col1 As New DataColumn("Success", GetType(Boolean))
      Dim col2 As New DataColumn("Note", GetType(String))
      Dim col3 As New DataColumn("SQL", GetType(String))
      Dim col4 As New DataColumn("Records", GetType(Integer))
      Try
         ' A path starting with "./" is resolved against the application base directory, with
         ' forward slashes turned into backslashes; for example "./data/pbs" becomes BaseDirectory
         ' & "data\pbs".
         If Mid(DBLocation, 1, 2) = "./" Then
            DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
         End If
         ' A value with no backslash is read as dotted, and each dot becomes a backslash, so
         ' "srv.pbs" becomes "srv\pbs". A bare name with no dots gets a leading backslash, so
         ' "pbs" becomes "\pbs".
         If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
               DBLocation = "\" & DBLocation
            End If
            For I = 1 To Len(DBLocation)
               If Mid(DBLocation, I, 1) = "." Then Mid(DBLocation, I, 1) = "\"
            Next I
         End If
         ' An empty location falls back to the default folder. The database file is always PBS.Mdb
         ' inside the resolved folder.
         If DBLocation = "" Then DBLocation = "c:\pbsvb"

         CurrDir = CurDir()

         ' The database is opened non-exclusive and read-only, with the password taken from the
         ' class-level dbPwd.
         Database = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
         Info = Database.OpenRecordset("Info")
         PbsInfo = Database.OpenRecordset("PbsInfo")
         BusInfo = Database.OpenRecordset("BusInfo")
         Cust = Database.OpenRecordset("Customer")
         ' Cust and Products are table-type recordsets with an index set, so Seek can find a
         ' customer by code and a product by part.
         Cust.Index = "CustCode"
         Products = Database.OpenRecordset("Product")
         Products.Index = "Part"

         Product = Database.OpenRecordset(strSQL)
         ' DAO only counts the rows it has visited, so MoveLast fills RecordCount before GetRows
         ' uses it. MoveFirst then puts the cursor back so that GetRows reads from the first row.
         If Product.RecordCount > 0 Then
            Product.MoveLast(0)
            Product.MoveFirst()
         End If

         ' For an unknown customer every recordset is closed and the empty DataSet is returned.
         ' The caller sees no tables rather than a "!" marker.
         Cust.Seek("=", CustCode)
         If Cust.NoMatch Then
            Product.Close()

            Info.Close()
            PbsInfo.Close()
            BusInfo.Close()
            Cust.Close()

            Products.Close()
            Database.Close()

            LogError("Function:getProductPriceDS CustCode=" & CustCode, "!Customer Not Found")
            Return DS
         End If

         '**** Setup Table in DataSet
         DBWork = "dsPBS" & Product.RecordCount.ToString()
         DS = New DataSet(DBWork)

         'Lets get the column names
         DT = New DataTable((SrchTbl))
         J = 0
         Dim partID As Integer = -1
         ' One column is built per query field, in field order, so column J matches GetRows field
         ' index J below. partID records the position of a field named part in any letter case, or
         ' stays -1 if there is none.
         For Each F In Product.Fields
            FldType = F.Type
            FieldName = F.Name
            If LCase(FieldName) = "part" Then partID = J
            dc = New DataColumn(FieldName)
            dc.DataType = System.Type.GetType("System.String")
            ' DAO type codes 8 (date), 4 to 7 (long, currency, single, double) and 1 (boolean) get
            ' typed columns; any other field, text included, stays String.
            If Product.Fields(FieldName).Type = 8 Then 'Date Column
               dc.DataType = System.Type.GetType("System.DateTime")
            ElseIf Product.Fields(FieldName).Type = 4 Or Product.Fields(FieldName).Type = 5 Or Product.Fields(FieldName).Type = 6 Or Product.Fields(FieldName).Type = 7 Then 'Number Column
               dc.DataType = System.Type.GetType("System.Double")
            ElseIf Product.Fields(FieldName).Type = 1 Then
               dc.DataType = System.Type.GetType("System.Boolean")
            End If
            dc.ColumnName = FieldName
            DT.Columns.Add(dc)
            J = J + 1
         Next F
         ' This extra column comes after the query fields. Rows without a matching product leave
         ' it DBNull.
         DT.Columns.Add("CustomerPrice", System.Type.GetType("System.Double"))

         ''Populate Table
         DS.Tables.Add(DT)
         dataArray = New Object()

         'This code is the new way to create datatable, reduces calls to database by buffering locally
         Rows = Product.RecordCount
         Fields = Product.Fields.Count
         PricedParts = 0
         If Rows > 0 Then
            ' GetRows returns a two-dimensional array indexed (field, row), so dataArray(J, I) is
            ' field J of record I. All rows are read in this one call.
            dataArray = Product.GetRows(Rows)
            For I = 0 To Rows - 1
               ' A SearchRecords of zero or less keeps every row. A positive value stops after
               ' that many rows, so 5 keeps rows 0 to 4.
               If SearchRecords > 0 And I >= SearchRecords Then Exit For
               DR = DT.NewRow
               For J = 0 To Fields - 1
                  DR(J) = dataArray(J, I)
               Next

               If partID > -1 Then
                  ' The row's part value is used to seek the Product table; a part with no product
                  ' record gets no CustomerPrice.
                  Products.Seek("=", dataArray(partID, I))
                  If Not Products.NoMatch Then
                     Dim ok As Boolean = True
                     ' CustomerDisc and QtyPriceLevels are class-level values, cleared here so
                     ' each part starts without values left over from the previous one.
                     CustomerDisc = ""
                     QtyPriceLevels = ""
                     ' CalcPrice works from the customer's price level and the positioned Product
                     ' and Customer records, with 0 as the quantity. Its result is the starting
                     ' price before the special, promotion and rebate adjustments.
                     QtyPrice = CalcPrice(Cust("PriceLvl").Value & "", QtyPrice, Info, Products, Cust, PbsInfo, BusInfo, 0, "", False)

                     Dim vGrpCode As String
                     ' The CustPrce group to match is chosen in this order: the product's PriceLvl
                     ' when Info.PriceLvl is set, else its preferred supplier when
                     ' PbsInfo.PriceBySupplier is set, else its GrpCode.
                     If Info.Fields("PriceLvl").Value = True Then
                        vGrpCode = Trim(Products.Fields("PriceLvl").Value & "")
                     Else
                        If PbsInfo.Fields("PriceBySupplier").Value = True Then
                           vGrpCode = Trim(Products.Fields("PrefSupp").Value & "")
                        Else
                           vGrpCode = Trim(Products.Fields("GrpCode").Value & "")
                        End If
                     End If
                     ' The query selects special-price rows for this customer, its PriceAs and
                     ' PriceAs2 accounts, or its promotion code. Each row must name this part, the
                     ' chosen group, or the wildcard group * with the product's subgroup. A
                     ' subgroup containing | is not matched, and quotes inside values are doubled.
                     RstSQL = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
                     RstSQL = RstSQL & "WHERE ((CustCode = '" & Trim(Cust.Fields("Custcode").Value & "").Replace("'", "''") & "'"
                     If Trim(Cust.Fields("PriceAs").Value & "") > "" Then RstSQL = RstSQL & " or CustCode = '" & (Cust.Fields("PriceAs").Value & "").Replace("'", "''") & "'"
                     If Trim(Cust.Fields("PriceAs2").Value & "") > "" Then RstSQL = RstSQL & " or CustCode = '" & (Cust.Fields("PriceAs2").Value & "").Replace("'", "''") & "'"
                     If Trim(Cust.Fields("PromoAS").Value & "") > "" Then RstSQL = RstSQL & " or PromoCode = '" & (Cust.Fields("PromoAS").Value & "").Replace("'", "''") & "'"
                     RstSQL = RstSQL & ")"
                     RstSQL = RstSQL & " and (Part = '" & Trim(Products.Fields("Part").Value & "").Replace("'", "''") & "'"
                     If vGrpCode > "" Then RstSQL = RstSQL & " or Group = '" & vGrpCode.Replace("'", "''") & "'"
                     If Trim(Products.Fields("SubGroup").Value & "") > "" And InStr(Trim(Products.Fields("SubGroup").Value & ""), "|") = 0 Then
                        RstSQL = RstSQL & " or (Group = '*' and subgroup='" & Trim(Products.Fields("SubGroup").Value & "").Replace("'", "''") & "')"
                     End If
                     RstSQL = RstSQL & "))"
                     ' Rows are sorted by part, group, subgroup and then numeric quantity break,
                     ' with val(QtyPrice & '') turning a null QtyPrice into 0. This way
                     ' SpecPriceArray sees the breaks in ascending order.
                     RstSQL = RstSQL & " ORDER BY  Part, [Group] ASC, SubGroup, val(QtyPrice & '') ASC"

                     qtyPriceTable = Database.OpenRecordset(RstSQL)
                     If qtyPriceTable.RecordCount > 0 Then
                        qtyPriceTable.MoveLast(0)
                        qtyPriceTable.MoveFirst()
                        QtyRows = qtyPriceTable.RecordCount
                        Dim qtyArray As Object = New Object()
                        If QtyRows > 0 Then
                           qtyArray = qtyPriceTable.GetRows(QtyRows)
                           ' SpecPriceArray receives the buffered CustPrce rows with a quantity of
                           ' 1. A non-zero result replaces the price, while zero leaves the
                           ' CalcPrice value in place.
                           Dim SpecPrice As Double = SpecPriceArray(Cust.Fields("PriceLvl").Value & "", CStr(QtyPrice), Info, Products, Cust, PbsInfo, BusInfo, qtyArray, 1, QtyRows, "", False)

                           If Not SpecPrice = 0 Then QtyPrice = SpecPrice
                        End If
                     End If
                     qtyPriceTable.Close()

                     ' The promotion column is chosen by the first letter of the customer's price
                     ' level. A to F pick Promo1 to Promo6, G to K map to A, and any other letter
                     ' also falls to Promo1.
                     Dim PromoLetter As String = UCase(Mid(Trim(Cust("PriceLvl").Value & ""), 1, 1))
                     Dim CustPrice As Double = 0
                     If Cust("NoPromo").Value = False _
                     And IsDate(Products.Fields("ProstDate").Value & "") _
                     And IsDate(Products.Fields("ProFinDate").Value & "") Then
                        Dim StartDate As Date = Products.Fields("ProstDate").Value
                        Dim EndDate As Date = Products.Fields("ProFinDate").Value
                        Dim PbsDate As Date = Info.Fields("PbsDate").Value & ""
                        ' A promotion only applies when the system date in Info.PbsDate lies
                        ' within the product's start and finish dates, both ends included.
                        If PbsDate >= StartDate _
                        And PbsDate <= EndDate Then
                           If PromoLetter > "F" And PromoLetter < "L" Then PromoLetter = "A"
                           CustPrice = Val(Products.Fields("Promo1").Value & "")
                           If PromoLetter = "A" Then CustPrice = Val(Products.Fields("Promo1").Value & "")
                           If PromoLetter = "B" Then CustPrice = Val(Products.Fields("Promo2").Value & "")
                           If PromoLetter = "C" Then CustPrice = Val(Products.Fields("Promo3").Value & "")
                           If PromoLetter = "D" Then CustPrice = Val(Products.Fields("Promo4").Value & "")
                           If PromoLetter = "E" Then CustPrice = Val(Products.Fields("Promo5").Value & "")
                           If PromoLetter = "F" Then CustPrice = Val(Products.Fields("Promo6").Value & "")
                        End If
                        ' A promotion only wins when it is positive and below the current price,
                        ' and it then clears the discount text. For example, level C with Promo3
                        ' of 8.50 against a price of 10.00 gives 8.50.
                        If CustPrice > 0 And CustPrice < QtyPrice Then
                           QtyPrice = CustPrice
                           CustomerDisc = ""
                        End If
                     End If

                     'Check for Rebate
                     If ok And Val(Cust.Fields("Rebate").Value & "") <> 0 And Trim(Products.Fields("PriceLvl").Value & "") <> "N" Then
                        QtyPrice = QtyPrice * (100 - Val(Cust.Fields("Rebate").Value & "")) / 100
                        QtyPrice = Rounding(QtyPrice, 0.01)
                     End If

                     DR("CustomerPrice") = QtyPrice
                  Else
                     QtyPrice = 0
                  End If
               Else
                  QtyPrice = 0
               End If
               DT.Rows.Add(DR)
            Next
         End If
         ' The normal exit closes every recordset and the database before returning the filled
         ' DataSet.
         Product.Close()

         Info.Close()
         PbsInfo.Close()
         BusInfo.Close()
         Cust.Close()

         Products.Close()
         Database.Close()
         Return DS
      Catch ex As Exception
         ' Every recordset and the database are passed to closeRS and closeDB here, because the
         ' error can arise at any step.
         Dim msg As String = ex.Message
         closeRS(qtyPriceTable)
         closeRS(Product)
         closeRS(Info)
         closeRS(PbsInfo)
         closeRS(BusInfo)
         closeRS(Cust)
         closeRS(Products)
         closeDB(Database)
         LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message & " " & strSQL)
         ' Failure is reported through the DataSet name: "!" followed by the first 200 characters
         ' of the message.
         DS.DataSetName = "!" & Mid(msg, 1, 200)
         Return DS
      End Try
   End Function


   ''' <summary>
   ''' Parses the DX text into a table, prices it through GetCustomerPricingDT with the given
   ''' rebate, promotion, date and quantity options, and converts the priced table back to DX text.
   ''' </summary>
   Friend Function GetCustomerPricingDX(dxProduct As String, _
                                        DBLocation As String, CustCode As String,
                                        RebateYN As Boolean, _
                                        PromoYN As Boolean, _
                                        Optional F8Only As Boolean = False,
                                        Optional showqtypriceYN As Boolean = False,
                                        Optional PricingDate As String = "",
                                        Optional FuturePricing As Boolean = False) As String
      Try
         ' A lock status starting with "!" is returned unchanged, and nothing is parsed or priced.
         Dim lockStatus As String = getLockStatus(DBLocation, "READ", "")
         If Mid(lockStatus, 1, 1) = "!" Then Return lockStatus

         ' The characters ^ and ` in the incoming text are turned back into & and < before
         ' parsing.
         dxProduct = dxProduct.Replace("^", "&").Replace("`", "<")
         Dim DT As DataTable = CreateDataTableFromDX(dxProduct)
         Dim resultsdatatable As DataTable = GetCustomerPricingDT(DT, DBLocation, CustCode, RebateYN, PromoYN, F8Only, "", showqtypriceYN, PricingDate, FuturePricing)
         Dim result As String = CreateDXFromDataTable(resultsdatatable, 0)
         Return result
      Catch ex As Exception
         ' Errors are logged and returned as "!" plus the message, the same marker the lock check
         ' uses.
         LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
         Return "!" & ex.Message
      End Try
   End Function


End Class
