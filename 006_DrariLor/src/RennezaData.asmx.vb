' Records an online customer order in the Access order database in a single DAO transaction and
' returns the new packing-slip number as text, a "!"-prefixed error message, or Nothing when the
' access code is rejected. The method reads the data folder from renneza.ini, then opens PBS.Mdb
' for settings, customers, products and consignment stock, and PBO.Mdb for transaction headers and
' lines. Each ordered product in the first table of ProdDS is priced, written as a StkTrans line
' and a COInv row, and added to the product's committed quantities. The totals from the loop fill
' one PbsTrans "CO" header. After the commit, the order is written to a post log, a text log and
' an optional XML copy, and a failure in any of these is swallowed.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Xml
Imports System.Web.Services.Protocols
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Friend Class RennezaData12

   Friend Function GeneratePeachOnlineOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String, StoreArea As String, retryPost As Boolean) As String

      ' Batch number shared by the header and every line; a freshly incremented RecBatchNo unless
      ' an existing packing slip is reused.
      Dim BatchNo As Long

      'log in to Renneza
      Dim passwordOK As Boolean = ValidatePwd(AccessCode)
      ' A rejected access code returns Nothing, not a "!" message, before any file or database is
      ' touched.
      If passwordOK = False Then
         Return Nothing
      End If

      Dim HoldArea As String
      Dim CSArea As String
      Dim ReturnStr As String
      Dim PBSInfoRS As DAO.Recordset
      Dim BusinfoRS As DAO.Recordset
      Dim CustomerRS As DAO.Recordset
      Dim CustGrphRS As DAO.Recordset
      Dim ProductRS As DAO.Recordset
      Dim PBSTransRS As DAO.Recordset
      Dim StkTransRS As DAO.Recordset
      Dim ProdCsgnRS As DAO.Recordset
      Dim InfoRS As DAO.Recordset
      Dim COInvRS As DAO.Recordset
      Dim StkTrans2RS As DAO.Recordset
      Dim CustPriceRS As DAO.Recordset
      Dim PackSlipNo As Long
      Dim ProdGrphRS As DAO.Recordset
      Dim TaxRate As Single
      Dim GSTIncPrice As Short
      Dim InvRef As String
      Dim custNo As String
      Dim ordno As String
      Dim reference As String
      Dim Reference1 As String
      Dim StkTransDte As Date
      Dim PbsTransdte As Date
      Dim PBSDB As DAO.Database
      Dim PBODB As DAO.Database
      Dim IniReader As StreamReader
      Dim ProdDT As DataTable
      Dim SKU As String
      Dim AddTable As DataTable
      Dim RefFileStr As String
      Dim OrdQty As Single
      Dim price As Double
      Dim part As String
      Dim loopCtr As Integer
      Dim ItemCount As Integer
      Dim NetTxTtl As Double
      Dim VAT As Single
      Dim GrandTotal As Double
      Dim TaxCode As String
      Dim LSortStr As String
      Dim CustQryStr As String
      Dim grpcode As String
      Dim newrec As DataRow
      Dim newLine As DataRow
      Dim PostUIDStr As String
      Dim PostIDStr As String
      Dim HeaderDX As String
      Dim LinesDX As String
      Dim PeachPStr As String
      Dim transStr As String
      Dim retryStr As String
      Dim sw As StreamWriter
      Dim LogXMLIni As String
      Dim xmlName As String
      Dim xmlDir As String
      Dim xmlFile As String

      ' One engine owns the transaction, so BeginTrans/CommitTrans/Rollback cover the writes to
      ' both PBS.Mdb and PBO.Mdb.
      Dim DBEngine As New DAO.DBEngine
      ' Set to -1 right after BeginTrans so the Catch rolls back only when a transaction is really
      ' open; a failure while opening files or recordsets skips the rollback.
      Dim errstr As Integer = 0
      ' Receives the BusInfo posting counter after it is incremented, and is used to number the
      ' post-log entry.
      Dim LastPostingUID1 As Double = 0.0

      Try
         ' The first line of renneza.ini gives the folder holding PBS.Mdb and PBO.Mdb. Without
         ' the file, \pbsvb is used.
         If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
            IniReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
            dbLcn = IniReader.ReadLine()
            IniReader.Close()
         Else
            dbLcn = "\pbsvb"
         End If

         ' Opened shared (exclusive False) and writable (read-only False), with the password
         ' passed in the connect string.
         PBSDB = DBEngine.OpenDatabase(dbLcn & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)

         PBODB = DBEngine.OpenDatabase(dbLcn & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

         PBSInfoRS = PBSDB.OpenRecordset("PBSInfo")

         InfoRS = PBSDB.OpenRecordset("Info")
         BusinfoRS = PBSDB.OpenRecordset("BusInfo")
         CustomerRS = PBSDB.OpenRecordset("customer")
         ProductRS = PBSDB.OpenRecordset("Product")
         PBSTransRS = PBODB.OpenRecordset("PbsTrans")
         StkTransRS = PBODB.OpenRecordset("StkTrans")
         CustGrphRS = PBSDB.OpenRecordset("CustGrph")
         ProdGrphRS = PBSDB.OpenRecordset("ProdGrph")
         ProdCsgnRS = PBSDB.OpenRecordset("ProdCsgn")
         COInvRS = PBSDB.OpenRecordset("COInv")
         StkTrans2RS = PBODB.OpenRecordset("StkTrans")

         ' Seek works only on table-type recordsets with an Index set; each index chosen here
         ' matches the key values later passed to Seek, such as part plus area for ProdCsgn.
         ProdCsgnRS.Index = "Part"
         CustomerRS.Index = "CustCode"
         ProductRS.Index = "UID"
         PBSTransRS.Index = "ID"
         StkTransRS.Index = "UID"
         StkTrans2RS.Index = "UID"
         CustGrphRS.Index = "CustCode"
         ProdGrphRS.Index = "Part"

         ' In-memory copies of the header and lines, built alongside the database writes and later
         ' serialised for the post log.
         Dim DupliDS As DataTable = CreatePbstransDT_CO()
         Dim StkTransDS As DataTable = CreateStktransDT()

         ' Every change from here to CommitTrans, counters included, is undone together if any
         ' step throws or a lookup fails.
         DBEngine.BeginTrans()

         errstr = -1
         PBSInfoRS.MoveFirst()
         ' Appending "" turns a Null field into an empty string, which Val reads as 0; the same
         ' pattern is used for every numeric read below.
         TaxRate = Val(PBSInfoRS.Fields("TaxRateG").Value & "")
         GSTIncPrice = PBSInfoRS.Fields("GSTIncPrice").Value
         custNo = CustomerID
         ordno = CustPO
         reference = ""
         Reference1 = "OWS"
         Dim presentTime As DateTime = Now
         ' Due and ship dates use today's calendar date, while the header Date below takes the
         ' business date stored in Info.Pbsdate.
         StkTransDte = presentTime.Date
         InfoRS.MoveFirst()
         PbsTransdte = InfoRS.Fields("Pbsdate").Value
         HoldArea = ""
         CSArea = ""
         ' A store area passed by the caller takes priority; otherwise, when consignment is on in
         ' Info, its warehouse becomes both the holding and the consignment area, and when neither
         ' holds, both stay empty and no consignment stock is touched.
         If StoreArea > "" Then
            HoldArea = StoreArea
            CSArea = StoreArea
         ElseIf InfoRS.Fields("CsgnYN").Value = True Then
            CSArea = Trim(InfoRS.Fields("CsgnWH").Value & "")
            HoldArea = CSArea
         End If
         ' Because reference is set to "" above, Val gives 0 and new numbers are allocated: for
         ' example, PackSlipNo 1040 becomes 1041 and is written back, so two orders never reuse a
         ' slip while the transaction serialises the increment.
         If Val(reference) = 0 Then
            If EditRec(InfoRS) = False Then
               Throw New Exception("Error-Edit " & InfoRS.Name & "-" & errorMessage)
            End If
            PackSlipNo = Val(InfoRS.Fields("PackSlipNo").Value & "") + 1
            InfoRS.Fields("PackSlipNo").Value = Trim(Str(PackSlipNo))
            BatchNo = Val(InfoRS.Fields("RecBatchNo").Value & "") + 1
            InfoRS.Fields("RecBatchNo").Value = Trim(Str(BatchNo))

            If UpdateRec(InfoRS) = False Then
               Throw New Exception("Error-Update" & InfoRS.Name & "-" & errorMessage)
            End If
         Else
            ' Reuses the given number as the packing slip instead of allocating one; the matching
            ' header is then looked up and edited.
            PackSlipNo = Val(reference)
         End If

         ' An unknown customer code rolls back the counter increments and returns a "!" message;
         ' the Finally block still closes everything.
         CustomerRS.Seek("=", custNo)
         If CustomerRS.NoMatch = True Then
            DBEngine.Rollback()
            ReturnStr = "!Error - No Matching Customer - " & custNo
            GeneratePeachOnlineOrder = ReturnStr
            Exit Function
         End If

         InvRef = ""
         If Val(reference) > 0 Then

            InvRef = "CO" & Trim(reference)
            ' The header ID is "CO" plus the slip number, the same key format written at 231 and
            ' on every line.
            PBSTransRS.Seek("=", InvRef)
            If PBSTransRS.NoMatch = True Then
               DBEngine.Rollback()
               ReturnStr = "!Error - No Matching Packing Slip - " & Trim(reference)
               GeneratePeachOnlineOrder = ReturnStr
               Exit Function
            Else
               BatchNo = Val(PBSTransRS.Fields("BatchNo").Value & "")
               If EditRec(PBSTransRS) = False Then
                  Throw New Exception("Error-Edit " & PBSTransRS.Name & "-" & errorMessage)
               End If
            End If
         Else

            ' Starts a new header row; its fields are filled below and it is saved only after all
            ' lines are written, so the header holds final totals.
            If AddNewRec(PBSTransRS) = False Then
               Throw New Exception("Error-AddNew " & PBSTransRS.Name & "-" & errorMessage)
            End If
         End If

         PBSTransRS.Fields("CustCode").Value = custNo
         ' Customer fields are copied only when non-blank, so empty customer data never overwrites
         ' a value already on an edited header.
         If Trim(CustomerRS.Fields("Name").Value & "") > "" Then PBSTransRS.Fields("Name").Value = Trim(CustomerRS.Fields("Name").Value & "")
         If Trim(CustomerRS.Fields("Address1").Value & "") > "" Then PBSTransRS.Fields("Address1").Value = Trim(CustomerRS.Fields("Address1").Value & "")
         If Trim(CustomerRS.Fields("Address2").Value & "") > "" Then PBSTransRS.Fields("Address2").Value = Trim(CustomerRS.Fields("Address2").Value & "")
         ' Address3 gets the postcode appended after a space, for example "Springfield" and "4000"
         ' give "Springfield 4000".
         If Trim(CustomerRS.Fields("Address3").Value & "") > "" Then PBSTransRS.Fields("Address3").Value = Trim(CustomerRS.Fields("Address3").Value & "") & " " & Trim(CustomerRS.Fields("PCode").Value & "")

         ' With a bill-to code, the header name and address are replaced by the bill-to customer's
         ' where those are non-blank. The Seek moves CustomerRS off the ordering customer, which
         ' is why 219 seeks it again.
         If Trim(CustomerRS.Fields("BillTo").Value & "") > "" Then
            PBSTransRS.Fields("Billto").Value = Trim(CustomerRS.Fields("BillTo").Value)
            CustomerRS.Seek("=", Trim(CustomerRS.Fields("BillTo").Value))
            If CustomerRS.NoMatch = False Then
               If Trim(CustomerRS.Fields("Name").Value & "") > "" Then PBSTransRS.Fields("Name").Value = Trim(CustomerRS.Fields("Name").Value & "")
               If Trim(CustomerRS.Fields("Address1").Value & "") > "" Then PBSTransRS.Fields("Address1").Value = Trim(CustomerRS.Fields("Address1").Value & "")
               If Trim(CustomerRS.Fields("Address2").Value & "") > "" Then PBSTransRS.Fields("Address2").Value = Trim(CustomerRS.Fields("Address2").Value & "")
               If Trim(CustomerRS.Fields("Address3").Value & "") > "" Then PBSTransRS.Fields("Address3").Value = Trim(CustomerRS.Fields("Address3").Value & "") & " " & Trim(CustomerRS.Fields("PCode").Value & "")
            Else
               PBSTransRS.Fields("Billto").Value = Trim(CustomerRS.Fields("CustCode").Value)
            End If
         Else
            PBSTransRS.Fields("Billto").Value = Trim(CustomerRS.Fields("CustCode").Value)
         End If

         ' Repositions on the ordering customer so the delivery name, ABN and all pricing below
         ' read the ordering customer's record, not the bill-to one.
         CustomerRS.Seek("=", custNo)
         If Trim(CustomerRS.Fields("Name").Value & " ") > "" Then PBSTransRS.Fields("DelNme").Value = Trim(CustomerRS.Fields("Name").Value & "")
         ' The delivery address is used only when its first line is non-blank, and then elements 1
         ' and 2 are also read, so the array needs at least three entries; Left cuts each part to
         ' the column width.
         If Trim(DeliveryAddress(0) & "") > "" Then
            PBSTransRS.Fields("DelAd1").Value = Trim(Left(DeliveryAddress(0), PBSTransRS.Fields("DelAd1").Size))
            PBSTransRS.Fields("DelAd2").Value = Trim(Left(DeliveryAddress(1), PBSTransRS.Fields("DelAd2").Size))
            PBSTransRS.Fields("DelAd3").Value = Trim(Left(DeliveryAddress(2), PBSTransRS.Fields("DelAd3").Size))
         End If
         If Trim(CustPO) > "" Then PBSTransRS.Fields("OrderNo").Value = Left(CustPO, PBSTransRS.Fields("OrderNo").Size)
         'Issues 228 fix Copy customer abn number into transaction screen 25/04/2016
         If Trim(CustomerRS.Fields("ABN").Value & "") > "" Then PBSTransRS.Fields("ABN").Value = Left(Trim(CustomerRS.Fields("ABN").Value), CustomerRS.Fields("ABN").Size)
         '----end Issues 228
         PBSTransRS.Fields("PackSlip").Value = Trim(Str(PackSlipNo))
         PBSTransRS.Fields("ID").Value = ("CO" & Trim(Str(PackSlipNo)))
         PBSTransRS.Fields("TrnType").Value = "CO"
         PBSTransRS.Fields("DueDate").Value = StkTransDte
         PBSTransRS.Fields("Date").Value = PbsTransdte
         PBSTransRS.Fields("ShipDate").Value = StkTransDte
         PBSTransRS.Fields("Source").Value = "ONLINE"
         PBSTransRS.Fields("BatchNo").Value = Trim(Str(BatchNo))
         PBSTransRS.Fields("PbsTime").Value = Now
         If Trim(HoldArea) > "" Then PBSTransRS.Fields("Area").Value = Left(HoldArea, PBSTransRS.Fields("Area").Size)
         If Trim(Note) > "" Then PBSTransRS.Fields("Message").Value = Left(Note, PBSTransRS.Fields("Message").Size)
         ' Running totals for the header; Freight stays 0 in this method, so the freight tax terms
         ' in the loop add nothing.
         Dim Freight, PartsTot, SubTot As Double

         Freight = 0
         Dim newtaxA As Double = 0.0
         Dim newtaxB As Double = 0.0
         Dim newtaxC As Double = 0.0
         Dim newtaxD As Double = 0.0
         Dim newtaxE As Double = 0.0
         Dim newtaxF As Double = 0.0
         Dim newtaxG As Double = 0.0
         Dim newtaxH As Double = 0.0

         SubTot = 0
         PartsTot = 0
         Dim gst As Double = 0.0
         GrandTotal = 0
         Dim profit As Double = 0.0
         ItemCount = 0

         ' Each row of the first table must have an SKU column, read as a product UID, and an
         ' ordQty column.
         ProdDT = ProdDS.Tables(0)
         SKU = ""
         AddTable = New DataTable
         ' The loop index, not a count of written lines, becomes the line number, so skipped rows
         ' leave gaps in the numbering.
         For loopCtr = 0 To ProdDT.Rows.Count - 1
            SKU = CStr(ProdDT.Rows(loopCtr)("SKU"))
            ' An SKU containing "*" is resolved through a reference file; a reply starting with
            ' "!" is an error and leaves the SKU unchanged, otherwise the first row's PartUID
            ' becomes the SKU, for example "12*" could become "345".
            If InStr(SKU, "*") > 0 Then
               RefFileStr = AddProductsFromRefFile(SKU, dbLcn)
               If Mid(RefFileStr, 1, 1) <> "!" Then
                  AddTable = CreateDataTableFromDX(RefFileStr)
                  If AddTable.Rows.Count > 0 Then
                     SKU = CStr(Val(AddTable.Rows(0)("PartUID") & ""))
                  End If
               End If
            End If
            ' Unknown SKUs and zero quantities are skipped without error; they produce no line and
            ' do not count in Items.
            ProductRS.Seek("=", SKU)
            If ProductRS.NoMatch = False Then
               part = Trim(ProductRS.Fields("Part").Value & "")
               OrdQty = Val(ProdDT.Rows(loopCtr)("ordQty") & "")
               If OrdQty <> 0 Then
                  ItemCount = ItemCount + 1
                  If AddNewRec(StkTransRS) = False Then
                     Throw New Exception("Error-AddNew " & StkTransRS.Name & "-" & errorMessage)
                  End If
                  If Trim(CustPO) > "" Then StkTransRS.Fields("OrderNo").Value = Left(CustPO, StkTransRS.Fields("Orderno").Size)
                  price = 0
                  ' On this branch the price comes from CalcCustomerPrice_MethB alone and no
                  ' CustPrce query is opened, so the close at 335 belongs only to the other
                  ' branch.
                  If UseV12PricingMethod() Then
                     price = CalcCustomerPrice_MethB(dbLcn, Trim(CustomerRS.Fields("PriceLvl").Value & ""), CStr(price), InfoRS, ProductRS, CustomerRS, PBSInfoRS)
                  Else
                     ' Chooses the group key for the customer-price match: the product's price
                     ' level, its preferred supplier, or its group code, by the first setting that
                     ' is on.
                     If InfoRS.Fields("PriceLvl").Value = True Then
                        grpcode = Trim(ProductRS.Fields("PriceLvl").Value & "")
                     ElseIf PBSInfoRS.Fields("PriceBySupplier").Value = True Then
                        grpcode = Trim(ProductRS.Fields("PrefSupp").Value & "")
                     Else
                        grpcode = Trim(ProductRS.Fields("GrpCode").Value & "")
                     End If
                     ' When the customer prices "as" another code, both codes' CustPrce rows are
                     ' fetched, and the sort puts the PriceAs rows first: with own code "B100" and
                     ' PriceAs "C200", DESC lists C200 before B100; with PriceAs "A050", ASC puts
                     ' A050 first.
                     LSortStr = "ASC"
                     If Trim(CustomerRS.Fields("PriceAs").Value & "") > "" Then
                        If Trim(CustomerRS.Fields("PriceAs").Value & "") > Trim(CustomerRS.Fields("Custcode").Value & "") Then
                           LSortStr = "DESC"
                        Else
                           LSortStr = "ASC"
                        End If
                        ' Single quotes in codes are doubled before being placed inside the SQL
                        ' literals, so a code such as O'NEIL stays one string value.
                        CustQryStr = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(CustomerRS.Fields("Custcode").Value & ""), "'", "''") & "'"
                        CustQryStr = CustQryStr & " or CustCode = '" & Replace(CustomerRS.Fields("PriceAs").Value & "", "'", "''") & "')"
                     Else
                        CustQryStr = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustomerRS.Fields("Custcode").Value & ""), "'", "''") & "'"
                     End If
                     CustQryStr = CustQryStr & " and ([Group]='" & Replace(grpcode, "'", "''") & "' or Part = '" & Replace(ProductRS.Fields("Part").Value & "", "'", "''") & "')"
                     CustQryStr = CustQryStr & " ORDER BY CustCode " & LSortStr & " , [Group] ASC, [SubGroup] ASC, QtyPrice ASC"
                     CustPriceRS = PBSDB.OpenRecordset(CustQryStr)
                     ' The price passes through three stages: base Price1, then CalcPrice, then
                     ' SpecPrice with the quantity, each receiving the previous price as text
                     ' along with the CustPrce rows.
                     price = Val(ProductRS.Fields("Price1").Value & "")
                     ' These class-level flags are reset per line so a value left from the
                     ' previous product cannot affect the Price6 test below.
                     CustomerDisc = ""
                     promoLine = False
                     specialPrice = False
                     price = CalcPrice(CustomerRS.Fields("PriceLvl").Value & "", CStr(price), InfoRS, ProductRS, CustomerRS, PBSInfoRS, CustPriceRS)
                     price = SpecPrice(CustomerRS.Fields("PriceLvl").Value & "", CStr(price), InfoRS, ProductRS, CustomerRS, PBSInfoRS, CustPriceRS, CInt(OrdQty))
                     ' Reference price shown on the line; defaults to Price1 and switches to
                     ' Price6 under the retail rules below.
                     CRefPrice = Val(ProductRS.Fields("Price1").Value & "")
                     ' Price6 applies only when the customer has PrimarySupplierPriceF, the
                     ' product has a positive Price6 and PriceFRetail. It then replaces the price
                     ' either for an unpromoted, unspecial line at level blank or "A", or when the
                     ' customer enforces the price and the line is not a promotion or Price6 is
                     ' below the computed price.
                     If CustomerRS.Fields("PrimarySupplierPriceF").Value = True And (Val(ProductRS.Fields("Price6").Value & "") > 0) And ProductRS.Fields("PriceFRetail").Value = True Then
                        If InfoRS.Fields("PrntRetail").Value = True Then
                           CRefPrice = Val(ProductRS.Fields("Price6").Value & "")
                        End If
                        If (Not promoLine And Not specialPrice And (Trim(CustomerRS.Fields("PriceLvl").Value & "") = "" Or Trim(CustomerRS.Fields("PriceLvl").Value & "") = "A")) Or (CustomerRS.Fields("EnforcePriceF").Value = True And (Not promoLine Or Val(ProductRS.Fields("Price6").Value & "") < price)) Then
                           CRefPrice = Val(ProductRS.Fields("Price6").Value & "")
                           price = Val(ProductRS.Fields("Price6").Value & "")
                           CustomerDisc = ""
                        End If
                     End If
                     ' Rebate.txt in the data folder only acts as a switch; its presence applies
                     ' the customer rebate to products not at price level "N", for example 50.00
                     ' at 10 percent gives 45.00 after rounding to cents.
                     If File.Exists(dbLcn & "\Rebate.txt") AndAlso (Val(CustomerRS.Fields("Rebate").Value & "") <> 0 And Trim(ProductRS.Fields("PriceLvl").Value & "") <> "N") Then
                        price = price * (100 - Val(CustomerRS.Fields("Rebate").Value & "")) / 100
                        price = Rounding(price, 0.01)
                     End If
                     ' Markup.txt likewise switches on the product markup for levels "N" and "Y",
                     ' applied after any rebate: 45.00 with 20 percent gives 54.00.
                     If File.Exists(dbLcn & "\Markup.txt") AndAlso (Val(ProductRS.Fields("Markup").Value & "") <> 0 And (Trim(ProductRS.Fields("PriceLvl").Value & "") = "N" Or Trim(ProductRS.Fields("PriceLvl").Value & "") = "Y")) Then
                        price = price * (100 + Val(ProductRS.Fields("Markup").Value & "")) / 100
                        price = Rounding(price, 0.01)
                     End If
                     CustPriceRS.Close()
                  End If
                  StkTransRS.Fields("Reference").Value = custNo
                  StkTransRS.Fields("Source").Value = "ONLINE"
                  StkTransRS.Fields("Status").Value = "F"
                  StkTransRS.Fields("lne").Value = loopCtr + 1
                  StkTransRS.Fields("Part").Value = part
                  ' Ordered and supplied are both the full quantity; no back order is created
                  ' (BOrd is 0 in the copy at 478).
                  StkTransRS.Fields("Ord").Value = OrdQty
                  StkTransRS.Fields("Supp").Value = OrdQty
                  If Trim(ProductRS.Fields("Descr").Value & "") > "" Then StkTransRS.Fields("Desc").Value = Left(Trim(ProductRS.Fields("Descr").Value & ""), StkTransRS.Fields("Desc").Size)
                  StkTransRS.Fields("Price").Value = price
                  StkTransRS.Fields("RefPrice").Value = CRefPrice
                  StkTransRS.Fields("Nett").Value = OrdQty * price
                  ' Products with tax code "F" use TaxRateF; every other code uses the general
                  ' rate TaxRateG.
                  VAT = TaxRate
                  If Trim(ProductRS.Fields("TaxCode").Value & "") = "F" Then VAT = Val(PBSInfoRS.Fields("TaxRateF").Value & "")
                  ' Prices exclude tax: price 10, quantity 3 and rate 10 give Nett 30, TaxPrice
                  ' 11, 30 added to SubTot and 3 added to gst.
                  If PBSInfoRS.Fields("GSTIncPrice").Value = False Then
                     StkTransRS.Fields("TaxPrice").Value = price * ((100 + TaxRate) / 100)
                     StkTransRS.Fields("PreTaxPrice").Value = price
                     NetTxTtl = StkTransRS.Fields("Nett").Value
                     SubTot += Val(StkTransRS.Fields("Nett").Value & "")
                     gst = gst + StkTransRS.Fields("Nett").Value * VAT / 100
                  Else
                     StkTransRS.Fields("TaxPrice").Value = price
                     StkTransRS.Fields("PreTaxPrice").Value = price / ((100 + TaxRate) / 100)
                     NetTxTtl = StkTransRS.Fields("Nett").Value / ((100 + TaxRate) / 100)
                     SubTot = SubTot + StkTransRS.Fields("Nett").Value / ((100 + TaxRate) / 100)
                     gst = gst + StkTransRS.Fields("Nett").Value / ((100 + VAT) / 100) * VAT / 100
                  End If
                  StkTransRS.Fields("DueDate").Value = StkTransDte
                  StkTransRS.Fields("ShipDate").Value = StkTransDte
                  StkTransRS.Fields("BatchNo").Value = Trim(Str(BatchNo))
                  StkTransRS.Fields("TaxCode").Value = "G"
                  If Trim(ProductRS.Fields("TaxCode").Value & "") > "" Then StkTransRS.Fields("TaxCode").Value = Trim(ProductRS.Fields("TaxCode").Value & "")
                  StkTransRS.Fields("Cost").Value = Val(ProductRS.Fields("AveCost").Value & "")
                  If Trim(ProductRS.Fields("Location").Value & "") > "" Then StkTransRS.Fields("Location").Value = Left(Trim(ProductRS.Fields("Location").Value & ""), StkTransRS.Fields("Location").Size)
                  ' With consignment active, the area's own bin location overrides the product's,
                  ' unless it is blank or "TBA" in the consignment area, in which case the product
                  ' location is kept.
                  If CSArea > "" Then
                     If Trim(HoldArea) = "" Then HoldArea = CSArea
                     ProdCsgnRS.Seek("=", part, HoldArea)
                     If ProdCsgnRS.NoMatch = False Then
                        If Trim(ProdCsgnRS.Fields("Location").Value & "") > "" Then StkTransRS.Fields("Location").Value = Left(Trim(ProdCsgnRS.Fields("Location").Value & ""), StkTransRS.Fields("Location").Size)
                        If HoldArea = CSArea And (Trim(ProdCsgnRS.Fields("Location").Value & "") = "" Or Trim(ProdCsgnRS.Fields("Location").Value & "") = "TBA") AndAlso Trim(ProductRS.Fields("Location").Value & "") > "" Then
                           StkTransRS.Fields("Location").Value = Left(Trim(ProductRS.Fields("Location").Value & ""), StkTransRS.Fields("Location").Size)
                        End If
                     End If
                  End If
                  If Trim(ProductRS.Fields("GrpCode").Value & "") > "" Then StkTransRS.Fields("GrpCode").Value = Left(ProductRS.Fields("GrpCode").Value & "", StkTransRS.Fields("GrpCode").Size)
                  If Trim(ProductRS.Fields("SubGroup").Value & "") > "" Then StkTransRS.Fields("SubGroup").Value = Left(ProductRS.Fields("SubGroup").Value & "", StkTransRS.Fields("SubGroup").Size)
                  ' When prices include tax, the line profit has the tax part of Nett removed:
                  ' Nett 22 at 10 percent gives SalesTax 2, so profit is 2 times (11 minus cost)
                  ' minus 2.
                  If GSTIncPrice = 0 Then
                     StkTransRS.Fields("SalesTax").Value = StkTransRS.Fields("Nett").Value * VAT / 100
                     StkTransRS.Fields("Profit").Value = StkTransRS.Fields("Supp").Value * (StkTransRS.Fields("Price").Value - StkTransRS.Fields("Cost").Value)
                  Else
                     StkTransRS.Fields("SalesTax").Value = StkTransRS.Fields("Nett").Value / ((100 + VAT) / 100) * VAT / 100
                     StkTransRS.Fields("Profit").Value = StkTransRS.Fields("Supp").Value * (StkTransRS.Fields("Price").Value - StkTransRS.Fields("Cost").Value) - StkTransRS.Fields("SalesTax").Value
                  End If
                  ' Adds the supplied quantity and its value to the product's customer-order
                  ' commitments; InStkQty on the line records the product's LocalQty as read in
                  ' this edit.
                  If EditRec(ProductRS) = False Then
                     Throw New Exception("Error-Edi " & ProductRS.Name & "-" & errorMessage)
                  End If
                  ProductRS.Fields("CustOrdQty").Value = Val(ProductRS.Fields("CustOrdQty").Value & "") + Val(StkTransRS.Fields("supp").Value & "")
                  ProductRS.Fields("CustOrdVal").Value = Val(ProductRS.Fields("CustOrdVal").Value & "") + Val(StkTransRS.Fields("Supp").Value & "") * Val(StkTransRS.Fields("Price").Value & "")
                  StkTransRS.Fields("InStkQty").Value = Val(ProductRS.Fields("LocalQty").Value & "")
                  If UpdateRec(ProductRS) = False Then
                     Throw New Exception("Error-Update " & ProductRS.Name & "-" & errorMessage)
                  End If
                  ' The consignment stock row for this part and area is edited, or created when
                  ' missing. Its order commitments grow the same way, and its LocalQty is
                  ' recalculated as InStkQty minus CustOrdQty and then valued at AveCost.
                  If CSArea > "" Then
                     If Trim(HoldArea) = "" Then HoldArea = CSArea
                     ProdCsgnRS.Seek("=", part, HoldArea)
                     If ProdCsgnRS.NoMatch = False Then
                        If EditRec(ProdCsgnRS) = False Then
                           Throw New Exception("Error-Edit " & ProdCsgnRS.Name & "-" & errorMessage)
                        End If
                     Else
                        If AddNewRec(ProdCsgnRS) = False Then
                           Throw New Exception("Error-AddNew " & ProdCsgnRS.Name & "-" & errorMessage)
                        End If
                        ProdCsgnRS.Fields("Part").Value = part
                        ProdCsgnRS.Fields("Area").Value = HoldArea
                     End If
                     ' A new or zero-cost consignment row takes the product's average and last
                     ' cost, so LocalVal is not valued at zero.
                     If Val(ProdCsgnRS.Fields("AveCost").Value & "") = 0 And Val(ProductRS.Fields("AveCost").Value & "") > 0 Then ProdCsgnRS.Fields("AveCost").Value = Val(ProductRS.Fields("AveCost").Value & "")
                     If Val(ProdCsgnRS.Fields("LastCost").Value & "") = 0 And Val(ProductRS.Fields("LastCost").Value & "") > 0 Then ProdCsgnRS.Fields("LastCost").Value = Val(ProductRS.Fields("LastCost").Value & "")
                     ProdCsgnRS.Fields("CustOrdQty").Value = Val(ProdCsgnRS.Fields("CustOrdQty").Value & "") + Val(StkTransRS.Fields("supp").Value & "")
                     ProdCsgnRS.Fields("CustOrdVal").Value = Val(ProdCsgnRS.Fields("CustOrdVal").Value & "") + Val(StkTransRS.Fields("Supp").Value & "") * Val(StkTransRS.Fields("Price").Value & "")
                     ProdCsgnRS.Fields("LocalQty").Value = Val(ProdCsgnRS.Fields("InStkQty").Value & "") - Val(ProdCsgnRS.Fields("CustOrdQty").Value & "")
                     ProdCsgnRS.Fields("LocalVal").Value = Val(ProdCsgnRS.Fields("LocalQty").Value & "") * Val(ProdCsgnRS.Fields("AveCost").Value & "")
                     If UpdateRec(ProdCsgnRS) = False Then
                        Throw New Exception("Error-Update" & ProdCsgnRS.Name & "-" & errorMessage)
                     End If
                  End If
                  ' Codes sorting outside "A" to "H" fall into G, for example "Z" or an empty
                  ' code. The pre-tax line value goes into its bucket and into PartsTot.
                  TaxCode = Trim(StkTransRS.Fields("TaxCode").Value)
                  If TaxCode < "A" Or TaxCode > "H" Then TaxCode = "G"
                  If TaxCode = "A" Then newtaxA += NetTxTtl
                  If TaxCode = "B" Then newtaxB += NetTxTtl
                  If TaxCode = "C" Then newtaxC += NetTxTtl
                  If TaxCode = "D" Then newtaxD += NetTxTtl
                  If TaxCode = "E" Then newtaxE += NetTxTtl
                  If TaxCode = "F" Then newtaxF += NetTxTtl
                  If TaxCode = "G" Then newtaxG += NetTxTtl
                  If TaxCode = "H" Then newtaxH += NetTxTtl
                  PartsTot += NetTxTtl
                  StkTransRS.Fields("PartsLabour").Value = "P"
                  profit += Val(StkTransRS.Fields("Profit").Value & "")
                  If PBSInfoRS.Fields("GSTIncPrice").Value = False Then
                     ' Both branches use VAT, the last line's rate, and add nothing while Freight
                     ' is 0.
                     gst += Freight * VAT / 100
                  Else
                     gst += Freight / ((100 + VAT) / 100) * VAT / 100
                  End If
                  ' Recomputed on each line, so after the loop it holds the order total: pre-tax
                  ' subtotal plus tax plus freight.
                  GrandTotal = SubTot + gst + Freight
                  ' Lines carry the same "CO" ID and packing slip as the header, which is what
                  ' joins them to it.
                  StkTransRS.Fields("ID").Value = "CO" & Trim(Str(PackSlipNo))
                  StkTransRS.Fields("PackSlip").Value = Trim(Str(PackSlipNo))
                  StkTransRS.Fields("TrnType").Value = "CO"
                  StkTransRS.Fields("Hour").Value = Hour(Now)
                  StkTransRS.Fields("EnteredFrom").Value = "CO"
                  StkTransRS.Fields("UserID").Value = "OWS"
                  If HoldArea > "" Then StkTransRS.Fields("FromArea").Value = Left(HoldArea, StkTransRS.Fields("FromArea").Size)
                  StkTransRS.Fields("StoredPart").Value = "SKU:" & ProductRS.Fields("UID").Value & ""
                  If UpdateRec(StkTransRS) = False Then
                     Throw New Exception("Error-Update " & StkTransRS.Name & "-" & errorMessage)
                  End If
                  ' A COInv row is written per line, tagged with "OWS:" and the caller's UniqueId;
                  ' its Lne is the zero-based row index, while StkTrans uses index plus one.
                  If AddNewRec(COInvRS) = False Then
                     Throw New Exception("Error-Addnew " & COInvRS.Name & "-" & errorMessage)
                  End If
                  If Trim(custNo) > "" Then COInvRS.Fields("CustCode").Value = Trim(custNo)
                  COInvRS.Fields("PackSlip").Value = Trim(Str(PackSlipNo))
                  If Trim(CustPO) > "" Then COInvRS.Fields("OrderNumber").Value = Left(Trim(CustPO), COInvRS.Fields("OrderNumber").Size)
                  If part > "" Then COInvRS.Fields("Part").Value = part
                  If Trim(ProductRS.Fields("Descr").Value & "") > "" Then COInvRS.Fields("Description").Value = Left(Trim(ProductRS.Fields("Descr").Value & "") & "*", COInvRS.Fields("Description").Size)
                  COInvRS.Fields("DateOrdered").Value = StkTransDte
                  COInvRS.Fields("QtyOrdered").Value = OrdQty
                  COInvRS.Fields("PriceOrdered").Value = price
                  COInvRS.Fields("Lne").Value = loopCtr
                  COInvRS.Fields("CustomerPart").Value = "OWS:" & UniqueId
                  COInvRS.Fields("Status").Value = "OWS"
                  If UpdateRec(COInvRS) = False Then
                     Throw New Exception("Error-Update " & COInvRS.Name & "-" & errorMessage)
                  End If
                  ' Mirrors the written line into the in-memory lines table, with Nett stored
                  ' pre-tax, for the post-log string.
                  newLine = StkTransDS.NewRow()
                  newLine("UID") = 0
                  newLine("ApplyUID") = 0
                  newLine("Lne") = loopCtr + 1
                  newLine("Part") = part
                  newLine("Desc") = Trim(ProductRS.Fields("Descr").Value & "")
                  newLine("Taxcode") = Trim(ProductRS.Fields("TaxCode").Value & "")
                  newLine("Ord") = OrdQty
                  newLine("Supp") = OrdQty
                  newLine("BOrd") = 0
                  newLine("RefPrice") = CRefPrice
                  newLine("Disc") = ""
                  newLine("Price") = price
                  newLine("Nett") = NetTxTtl
                  newLine("UnitCost") = Val(ProductRS.Fields("AveCost").Value & "")
                  newLine("SerialNo") = ""
                  newLine("CustomerPart") = "SKU: " & Trim(SKU)
                  newLine("IDLine") = ""
                  StkTransDS.Rows.Add(newLine)
               End If
            End If
         Next

         ' Header totals come from the loop: Parts is the pre-tax sum, Items counts written lines,
         ' and COGS is the pre-tax subtotal minus profit.
         PBSTransRS.Fields("Period").Value = Val(InfoRS.Fields("PeriodNo").Value & "")
         PBSTransRS.Fields("Year").Value = Val(InfoRS.Fields("YearNo").Value & "")
         PBSTransRS.Fields("EnteredFrom").Value = "CO"
         PBSTransRS.Fields("TaxA").Value = newtaxA
         PBSTransRS.Fields("TaxB").Value = newtaxB
         PBSTransRS.Fields("TaxC").Value = newtaxC
         PBSTransRS.Fields("TaxD").Value = newtaxD
         PBSTransRS.Fields("TaxE").Value = newtaxE
         PBSTransRS.Fields("TaxF").Value = newtaxF
         PBSTransRS.Fields("TaxG").Value = newtaxG
         PBSTransRS.Fields("TaxH").Value = newtaxH
         PBSTransRS.Fields("Parts").Value = PartsTot
         PBSTransRS.Fields("Items").Value = ItemCount
         PBSTransRS.Fields("Profit").Value = profit
         PBSTransRS.Fields("SubTotal").Value = SubTot
         PBSTransRS.Fields("COGS").Value = SubTot - profit
         PBSTransRS.Fields("Freight").Value = Freight
         PBSTransRS.Fields("GST").Value = gst
         PBSTransRS.Fields("SalesTax").Value = gst
         PBSTransRS.Fields("Total").Value = GrandTotal
         PBSTransRS.Fields("Paid").Value = 0
         PBSTransRS.Fields("Tendered").Value = 0
         PBSTransRS.Fields("Change").Value = 0
         ' The order is recorded wholly unpaid: Unpaid equals Total, with Paid, Tendered and
         ' Change set to 0.
         PBSTransRS.Fields("Unpaid").Value = PBSTransRS.Fields("Total").Value
         PBSTransRS.Fields("Status").Value = "F"
         PBSTransRS.Fields("UserID").Value = "OWS"

         ' Fills the first existing row of the header table, so CreatePbstransDT_CO must return a
         ' table that already holds a row.
         newrec = DupliDS.Rows(0)
         newrec("UID") = 0
         newrec("TransactionType") = "CO"
         newrec("ID") = ""
         newrec("CustCode") = Trim(PBSTransRS.Fields("CustCode").Value & "")
         newrec("Billto") = Trim(PBSTransRS.Fields("BillTo").Value & "")
         newrec("Name") = Trim(PBSTransRS.Fields("Name").Value & "")
         newrec("Address1") = Trim(PBSTransRS.Fields("Address1").Value & "")
         newrec("Address2") = Trim(PBSTransRS.Fields("Address2").Value & "")
         newrec("Address3") = Trim(PBSTransRS.Fields("Address3").Value & "")
         newrec("DelNme") = Trim(PBSTransRS.Fields("DelNme").Value & "")
         newrec("DelAd1") = Trim(PBSTransRS.Fields("DelAd1").Value & "")
         newrec("DelAd2") = Trim(PBSTransRS.Fields("DelAd2").Value & "")
         newrec("DelAd3") = Trim(PBSTransRS.Fields("DelAd3").Value & "")
         newrec("Orderno") = Trim(PBSTransRS.Fields("OrderNo").Value & "")
         newrec("RefNote") = ""
         newrec("OrderStatus") = ""
         newrec("Salesman") = "OWS"
         newrec("DueDate") = PBSTransRS.Fields("DueDate").Value
         newrec("Courier") = Trim(PBSTransRS.Fields("Courier").Value & "")
         newrec("ConNote") = ""
         newrec("Cartons") = ""
         newrec("PackedBy") = ""
         newrec("Weight") = ""
         newrec("Labels") = ""
         newrec("SubTotal") = Val(PBSTransRS.Fields("SubTotal").Value & "")
         newrec("Freight") = Val(PBSTransRS.Fields("Freight").Value & "")
         newrec("Labour") = 0
         newrec("SalesTax") = Val(PBSTransRS.Fields("SalesTax").Value & "")
         newrec("Total") = Val(PBSTransRS.Fields("Total").Value & "")
         newrec("Note") = Trim(PBSTransRS.Fields("Message").Value & "")
         newrec("Recall") = ""
         newrec("PackSlipNo") = ""
         newrec("Account") = "0"
         newrec("Backorders") = "0"
         newrec("UserID") = "OWS"
         newrec("CsgnFrom") = ""
         newrec("CsgnList") = HoldArea
         newrec("RetrievedFromQuote") = "0"
         newrec("StockOrder") = "0"
         newrec("DeletedRows") = ""
         newrec("QOType") = "O"
         newrec("BatchID") = 0
         newrec("PbsDate") = PBSTransRS.Fields("DueDate").Value
         newrec("Reference") = Trim(PBSTransRS.Fields("Reference").Value & "")
         newrec("Note2") = ""
         newrec("Note3") = ""

         ' The header is saved only after all lines, so any failure in the loop leaves nothing
         ' partly saved once the rollback runs.
         If UpdateRec(PBSTransRS) = False Then
            Throw New Exception("Error-Update " & PBSTransRS.Name & "-" & errorMessage)
         End If

         ' The business posting counter is incremented inside the same transaction, so a failed
         ' order does not use up a posting number.
         If EditRec(BusinfoRS) = False Then
            Throw New Exception("Error - Edit" & BusinfoRS.Name & "-" & errorMessage)
         End If
         BusinfoRS.Fields("LastPostingUID").Value = Val(BusinfoRS.Fields("LastPostingUID").Value & "") + 1
         LastPostingUID1 = BusinfoRS.Fields("LastPostingUID").Value
         If UpdateRec(BusinfoRS) = False Then
            Throw New Exception("Error - Update" & BusinfoRS.Name & "-" & errorMessage)
         End If

         ' From here the order is permanent; the steps that follow cannot undo it, and they
         ' swallow their own errors.
         DBEngine.CommitTrans()

         PBSInfoRS.Close()
         InfoRS.Close()
         BusinfoRS.Close()
         CustomerRS.Close()
         ProductRS.Close()
         PBSTransRS.Close()
         StkTransRS.Close()
         CustGrphRS.Close()
         ProdGrphRS.Close()
         ProdCsgnRS.Close()
         COInvRS.Close()
         StkTrans2RS.Close()
         PBSDB.Close()
         PBODB.Close()

         ' Fixed-width fields for the log entry: posting number 42 becomes 8 spaces then "42", and
         ' "CO1041" is padded on the right to 11 characters.
         PostUIDStr = RSet(CStr(LastPostingUID1), 10)
         PostIDStr = LSet("CO" & CStr(PackSlipNo), 11)
         HeaderDX = CreateDXFromDataTable(DupliDS, 0)
         LinesDX = CreateDXFromDataTable(StkTransDS, 0)
         ' Header and lines are serialised separately and joined by "~~" to form the post-log
         ' record.
         PeachPStr = HeaderDX & "~~" & LinesDX

         Try
            If PeachPStr > "" Then
               retryStr = " "
               ' An asterisk in place of the space after the timestamp marks an entry made on a
               ' retry.
               If retryPost Then retryStr = "*"
               ' Carriage returns and line feeds are removed so the whole order stays on one log
               ' line.
               transStr = Now.ToString("dd/MM/yyyy HH:mm") & retryStr & "OWS " & PostUIDStr & " " & PostIDStr & PeachPStr.Replace(vbCr, "").Replace(vbLf, "")
               updatePBSPostLog(dbLcn, transStr)
            End If
         Catch ex As Exception
         End Try

         Try
            ' Opened for append with ReadWrite sharing so other processes can hold the log open at
            ' the same time; a failure here is ignored.
            Using fs As New FileStream(dbLcn & "/DrariLor.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
               sw = New StreamWriter(fs)
               sw.WriteLine(Now.ToString("dd/MM/yyyy HH:mm") & " OWS_GeneratePeachOnlineOrder: " & CustomerID & " - " & CustomerName)
               sw.Flush()
               sw.Close()
            End Using
         Catch ex As Exception
         End Try

         ' An XML copy of the submitted products is written only when LogXML.ini exists, into
         ' Logs/Renneza/Orders, named after the packing slip.
         Try
            LogXMLIni = AppDomain.CurrentDomain.BaseDirectory & "Logs/Renneza/LogXML.ini"
            xmlName = CStr(PackSlipNo) & ".xml"
            xmlDir = Path.GetDirectoryName(LogXMLIni) & "/Orders"
            If File.Exists(LogXMLIni) Then
               If Not Directory.Exists(xmlDir) Then Directory.CreateDirectory(xmlDir)
               xmlFile = xmlDir & "/" & xmlName
               ' An existing file with the same name gets the current tick count appended, for
               ' example 1041.xml becomes 1041_638... .xml, so earlier copies are kept.
               If File.Exists(xmlFile) Then xmlFile = xmlFile.Replace(".xml", "_" & CStr(Now.Ticks) & ".xml")
               ProdDS.WriteXml(xmlFile)
            End If
         Catch ex As Exception
         End Try

         ' On success the caller gets the slip number alone; errors from this method begin with
         ' "!", which lets callers tell the two apart.
         ReturnStr = Trim(Str(PackSlipNo))
      Catch ex As Exception
         LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
         ' Undoes the counters, header, lines, product and consignment changes together; the error
         ' text goes back to the caller behind a "!".
         If errstr = -1 Then DBEngine.Rollback()
         ReturnStr = "!" & ex.Message
      Finally
         ' Runs on every exit, including the early returns for an unknown customer or packing slip
         ' and after exceptions, and covers recordsets already closed on the success path.
         RennezaData.CloseQuietly(CustPriceRS, PBSInfoRS, InfoRS, BusinfoRS, CustomerRS, ProductRS, PBSTransRS, StkTransRS, CustGrphRS, ProdGrphRS, ProdCsgnRS, COInvRS, StkTrans2RS, PBSDB, PBODB)
      End Try

      Return ReturnStr
   End Function

End Class
