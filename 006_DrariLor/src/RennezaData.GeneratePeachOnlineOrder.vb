' Records an online order as a customer-order transaction in two Access databases through DAO and
' returns its packing slip number. The method reads the database folder from renneza.ini and opens
' both databases. Inside one transaction it takes the next packing slip and batch numbers and
' starts a PbsTrans header. For each input row with a matching product and a non-zero quantity it
' prices the line, writes a StkTrans line, raises the product's and consignment area's on-order
' totals and adds a COInv row, then totals the header and bumps the posting counter. After the
' commit it writes a post log line, an activity log entry and, optionally, an XML copy of the
' input, ignoring failures in those steps.
Imports System.Data.OleDb
Imports System.Xml
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Web.Mail.SmtpMail
Imports System.Web.Mail.MailMessage
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Partial Friend Class RennezaData
    ''' <summary>
    ''' Returns the new packing slip number as text on success, a message starting with "!" on any
    ''' handled failure, and Nothing when the access code fails validation. DeliveryAddress must
    ''' hold at least three elements whenever its first one is non-empty. ProdDS's first table
    ''' supplies SKU and ordQty per row. UniqueId is stamped on every COInv row, CustomerName only
    ''' reaches the activity log, and retryPost only changes a marker in the post log line.
    ''' </summary>
    Friend Function GeneratePeachOnlineOrder(ByVal AccessCode As String, ByVal UniqueId As Integer, ByVal CustomerID As String, ByVal CustPO As String, ByVal CustomerName As String,
                ByVal DeliveryAddress() As String, ByVal ProdDS As DataSet, ByVal Note As String, ByVal ComputerID As String, ByVal StoreArea As String, ByVal retryPost As Boolean) As String
        ' Validation happens before any file or database is touched, so a rejected call leaves no
        ' trace and returns Nothing rather than an "!" message.
        If ValidatePwd(AccessCode) = False Then
            Return Nothing
        End If
        Dim newBatchNo As Double
        Dim Area As String
        Dim RecBatchno As Long
        Dim BusInfoRs As DAO.Recordset
        Dim CustGrphRs As DAO.Recordset
        Dim CoInvRs As DAO.Recordset
        Dim StkTRs2 As DAO.Recordset
        Dim StkTransRs2 As DAO.Recordset
        Dim CSS, TraderID As String
        Dim CustPriceRs As DAO.Recordset
        Dim CustomerRs As DAO.Recordset
        Dim UniqueRecordKey As Integer
        Dim PackerDatePayDate As Date
        Dim Freight As Double
        Dim retValue As String
        Dim GrossGst As Double
        Dim GSTIncPrice As Short
        Dim InfoRs As DAO.Recordset
        Dim Items As Integer
        Dim TaxAmount As Double
        Dim CustOrderNo, PackSlipNo As String
        Dim PbsNo As Long
        Dim HelpRect As String
        Dim PBSTotalParts As Double
        Dim PbsDbs As DAO.Database
        Dim PackerdateTime As Date
        Dim Pbsdatingdb As DAO.Database
        Dim PBSInfoRs As DAO.Recordset
        Dim PBStransRs As DAO.Recordset
        Dim ProdDatabase As DAO.Recordset
        Dim GSTPercent As Single
        Dim ProductRs As DAO.Recordset
        Dim Profit As Double
        Dim iRow As Integer
        Dim UserID As String
        Dim StkTransRs As DAO.Recordset
        Dim GrossInvTot, PBSTax_A, PBSTax_B, PBSTax_C, PBSTax_D, PBSTax_E, PBSTax_F, PBSTax_G, PBSTax_H As Double
        Dim TaxRate As Single
        Dim GrandTotal As Double
        Dim PeachON As DataTable
        Dim PBSID As String
        Dim HStr As String
        Dim PbsTransDtbl As DataTable
        Dim PBSTotalTrans As String
        Dim PeachONTbl As DataTable
        Dim OnlineId As String
        Dim StkTransDtbl As DataTable
        Dim RennezaIniFileReader As StreamReader
        Dim temp As String
        Dim NetSlTax As String
        ' The engine owns the default workspace that both databases are opened in, so its
        ' BeginTrans, CommitTrans and Rollback cover writes to PBS.Mdb and PBO.Mdb together.
        Dim appv12 As New DAO.DBEngine
        UniqueRecordKey = 0
        newBatchNo = 0
        Try
            ' The first line of renneza.ini holds the database folder; without the file, \pbsvb is
            ' used.
            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
                RennezaIniFileReader = System.IO.File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
                dbLcn = RennezaIniFileReader.ReadLine
                RennezaIniFileReader.Close()
            Else
                dbLcn = "\pbsvb"
            End If
            ' Both databases open shared and writable with the same password. PbsTrans and both
            ' StkTrans recordsets come from PBO.Mdb, and every other recordset below comes from
            ' PBS.Mdb.
            Pbsdatingdb = appv12.OpenDatabase(dbLcn & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            PbsDbs = appv12.OpenDatabase(dbLcn & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            PBSInfoRs = Pbsdatingdb.OpenRecordset("PBSInfo")
            InfoRs = Pbsdatingdb.OpenRecordset("Info")
            BusInfoRs = Pbsdatingdb.OpenRecordset("BusInfo")
            CustomerRs = Pbsdatingdb.OpenRecordset("customer")
            ProductRs = Pbsdatingdb.OpenRecordset("Product")
            PBStransRs = PbsDbs.OpenRecordset("PbsTrans")
            StkTransRs = PbsDbs.OpenRecordset("StkTrans")
            CustGrphRs = Pbsdatingdb.OpenRecordset("CustGrph")
            ProdDatabase = Pbsdatingdb.OpenRecordset("ProdGrph")
            StkTransRs2 = Pbsdatingdb.OpenRecordset("ProdCsgn")
            CoInvRs = Pbsdatingdb.OpenRecordset("COInv")
            StkTRs2 = PbsDbs.OpenRecordset("StkTrans")

            ' Seek works only with an Index set on a table-type recordset, so each index chosen
            ' here fixes the keys the later Seek calls must pass. The ProdCsgn seek passes both
            ' part and area, so its "Part" index must span both fields.
            StkTransRs2.Index = "Part"
            CustomerRs.Index = "CustCode"
            ProductRs.Index = "UID"
            PBStransRs.Index = "ID"
            StkTransRs.Index = "UID"
            StkTRs2.Index = "UID"
            CustGrphRs.Index = "CustCode"
            ProdDatabase.Index = "Part"
            ' The customer-order table must come back already holding one row, because the header
            ' details are later written into Rows(0) rather than added. The stock table receives
            ' one row per written line.
            PbsTransDtbl = CreatePbstransDT_CO()
            StkTransDtbl = CreateStktransDT()

            appv12.BeginTrans()
            ' -1 marks that BeginTrans has run. The catch block rolls back only then, so a failure
            ' while reading renneza.ini or opening the databases does not call Rollback without a
            ' transaction.
            UniqueRecordKey = -1

            ' TaxRateG is the default line rate; appending an empty string before Val turns a Null
            ' field into 0 instead of failing. GSTIncPrice is held in a Short, so a True flag
            ' reads as -1, and the profit step further down tests for 0 to mean tax-exclusive
            ' prices.
            PBSInfoRs.MoveFirst()
            GSTPercent = Val(PBSInfoRs.Fields("TaxRateG").Value & "")
            GSTIncPrice = PBSInfoRs.Fields("GSTIncPrice").Value
            TraderID = CustomerID
            CustOrderNo = CustPO
            PackSlipNo = ""
            UserID = "OWS"
            ' DueDate and ShipDate take today's date with no time, while the header Date takes the
            ' business date stored in Info, which can differ from the calendar day.
            PackerDatePayDate = Now().Date
            InfoRs.MoveFirst()
            PackerdateTime = InfoRs.Fields("Pbsdate").Value

            Area = ""
            CSS = ""
            ' A caller-supplied store area wins; otherwise the consignment warehouse from Info is
            ' used when its CsgnYN flag is True. Area and CSS leave this block equal, and a
            ' non-empty CSS is what turns on the per-area location lookup and the ProdCsgn updates
            ' for each line.
            If StoreArea > "" Then
                Area = StoreArea
                CSS = StoreArea
            Else
                If InfoRs.Fields("CsgnYN").Value = True Then
                    CSS = Trim(InfoRs.Fields("CsgnWH").Value & "")
                    Area = CSS
                End If
            End If

            If Val(PackSlipNo) = 0 Then
                ' The counters are read, incremented and written inside the transaction, so any
                ' later rollback also returns them. A stored PackSlipNo of "1041" gives 1042,
                ' saved as "1042"; Str$ pads positive numbers with a leading space, which Trim
                ' strips. RecBatchNo advances the same way and tags the header and every line.
                If EditRec(InfoRs) = False Then
                    Throw New Exception("Error-Edit " & InfoRs.Name & "-" & errorMessage)
                End If
                PbsNo = Val(InfoRs.Fields("PackSlipNo").Value & "") + 1
                InfoRs.Fields("PackSlipNo").Value = Trim(Str$(PbsNo))
                RecBatchno = Val(InfoRs.Fields("RecBatchNo").Value & "") + 1
                InfoRs.Fields("RecBatchNo").Value = Trim(Str(RecBatchno))
                If UpdateRec(InfoRs) = False Then
                    Throw New Exception("Error-Update" & InfoRs.Name & "-" & errorMessage)
                End If
            Else
                PbsNo = Val(PackSlipNo)
            End If

            ' An unknown customer does not throw. The transaction is rolled back here and Exit Try
            ' leaves with an "!" message, so the catch block never runs and cannot roll back a
            ' second time.
            CustomerRs.Seek("=", TraderID)
            If CustomerRs.NoMatch = True Then
                appv12.Rollback()
                retValue = "!Error - No Matching Customer - " & TraderID
                Exit Try
            End If

            HStr = ""
            If Val(PackSlipNo) > 0 Then
                HStr = "CO" & Trim(PackSlipNo)
                PBStransRs.Seek("=", HStr)
                If PBStransRs.NoMatch = True Then
                    appv12.Rollback()
                    retValue = "!Error - No Matching Packing Slip - " & Trim(PackSlipNo)
                    Exit Try
                End If
                RecBatchno = Val(PBStransRs.Fields("BatchNo").Value & "")
                If EditRec(PBStransRs) = False Then
                    Throw New Exception("Error-Edit " & PBStransRs.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(PBStransRs) = False Then
                    Throw New Exception("Error-AddNew " & PBStransRs.Name & "-" & errorMessage)
                End If
            End If

            ' Header name and address start from the ordering customer, each field copied only
            ' when non-empty, with the postcode joined onto Address3. When the customer names a
            ' BillTo account that exists, that account's non-empty name and address fields
            ' overwrite these, so the header is addressed to the bill-to account.
            PBStransRs.Fields("CustCode").Value = TraderID
            If Trim(CustomerRs.Fields("Name").Value & "") > "" Then
                PBStransRs.Fields("Name").Value = Trim(CustomerRs.Fields("Name").Value & "")
            End If

            If Trim(CustomerRs.Fields("Address1").Value & "") > "" Then
                PBStransRs.Fields("Address1").Value = Trim(CustomerRs.Fields("Address1").Value & "")
            End If
            If Trim(CustomerRs.Fields("Address2").Value & "") > "" Then
                PBStransRs.Fields("Address2").Value = Trim(CustomerRs.Fields("Address2").Value & "")
            End If
            If Trim(CustomerRs.Fields("Address3").Value & "") > "" Then
                PBStransRs.Fields("Address3").Value = Trim(CustomerRs.Fields("Address3").Value & "") & " " & Trim(CustomerRs.Fields("PCode").Value & "")
            End If
            If Trim(CustomerRs.Fields("BillTo").Value & "") > "" Then
                PBStransRs.Fields("Billto").Value = Trim(CustomerRs.Fields("BillTo").Value)
                CustomerRs.Seek("=", Trim(CustomerRs.Fields("BillTo").Value))
                If CustomerRs.NoMatch = False Then
                    If Trim(CustomerRs.Fields("Name").Value & "") > "" Then
                        PBStransRs.Fields("Name").Value = Trim(CustomerRs.Fields("Name").Value & "")
                    End If
                    If Trim(CustomerRs.Fields("Address1").Value & "") > "" Then
                        PBStransRs.Fields("Address1").Value = Trim(CustomerRs.Fields("Address1").Value & "")
                    End If
                    If Trim(CustomerRs.Fields("Address2").Value & "") > "" Then
                        PBStransRs.Fields("Address2").Value = Trim(CustomerRs.Fields("Address2").Value & "")
                    End If
                    If Trim(CustomerRs.Fields("Address3").Value & "") > "" Then
                        PBStransRs.Fields("Address3").Value = Trim(CustomerRs.Fields("Address3").Value & "") & " " & Trim(CustomerRs.Fields("PCode").Value & "")
                    End If
                Else
                    PBStransRs.Fields("Billto").Value = Trim(CustomerRs.Fields("CustCode").Value)
                End If
            Else
                PBStransRs.Fields("Billto").Value = Trim(CustomerRs.Fields("CustCode").Value)
            End If

            ' The bill-to Seek moved CustomerRs off the ordering customer. This Seek returns to
            ' it, which the delivery name, price level, rebate and price flags read below depend
            ' on.
            CustomerRs.Seek("=", TraderID)
            If Trim(CustomerRs.Fields("Name").Value & " ") > "" Then
                PBStransRs.Fields("DelNme").Value = Trim(CustomerRs.Fields("Name").Value & "")
            End If

            ' Delivery lines come only from the caller, each trimmed and cut to its column width
            ' with Left$. When the first line is blank, none of the three is set.
            If Trim(DeliveryAddress(0) & "") > "" Then
                PBStransRs.Fields("DelAd1").Value = Trim(Left$(DeliveryAddress(0), PBStransRs.Fields("DelAd1").Size))
                PBStransRs.Fields("DelAd2").Value = Trim(Left$(DeliveryAddress(1), PBStransRs.Fields("DelAd2").Size))
                PBStransRs.Fields("DelAd3").Value = Trim(Left$(DeliveryAddress(2), PBStransRs.Fields("DelAd3").Size))
            End If

            If Trim(CustPO) > "" Then PBStransRs.Fields("OrderNo").Value = Left$(CustPO, PBStransRs.Fields("OrderNo").Size)

            If Trim(CustomerRs.Fields("ABN").Value & "") > "" Then PBStransRs.Fields("ABN").Value = Left$(Trim(CustomerRs.Fields("ABN").Value), CustomerRs.Fields("ABN").Size)

            ' The header ID is "CO" plus the packing slip number, for example "CO1042". Every
            ' StkTrans line receives the same ID and PackSlip, which is what ties the lines to
            ' this header.
            PBStransRs.Fields("PackSlip").Value = Trim(Str(PbsNo))
            PBStransRs.Fields("ID").Value = "CO" & Trim(Str(PbsNo))
            PBStransRs.Fields("TrnType").Value = "CO"

            PBStransRs.Fields("DueDate").Value = PackerDatePayDate
            PBStransRs.Fields("Date").Value = PackerdateTime
            PBStransRs.Fields("ShipDate").Value = PackerDatePayDate
            PBStransRs.Fields("Source").Value = "ONLINE"
            PBStransRs.Fields("BatchNo").Value = Trim(Str$(RecBatchno))
            PBStransRs.Fields("PbsTime").Value = Now
            If Trim(Area) > "" Then
                PBStransRs.Fields("Area").Value = Left$(Area, PBStransRs.Fields("Area").Size)
            End If
            If Trim(Note) > "" Then
                PBStransRs.Fields("Message").Value = Left$(Note, PBStransRs.Fields("Message").Size)
            End If

            ' All running totals restart at zero before the line loop. Freight stays 0 throughout
            ' this method, so the freight terms added to GST and to the total contribute nothing.
            Freight = 0
            PBSTax_A = 0
            PBSTax_B = 0
            PBSTax_C = 0
            PBSTax_D = 0
            PBSTax_E = 0
            PBSTax_F = 0
            PBSTax_G = 0
            PBSTax_H = 0
            GrossInvTot = 0
            PBSTotalParts = 0
            GrossGst = 0
            GrandTotal = 0
            Profit = 0
            Items = 0

            ' Only the first table of ProdDS is read, and each of its rows must provide SKU and
            ' ordQty columns.
            PeachONTbl = ProdDS.Tables(0)
            OnlineId = ""
            PeachON = New DataTable
            For iRow = 0 To PeachONTbl.Rows.Count - 1 'Cycle Through Online Rows
                OnlineId = PeachONTbl.Rows(iRow)("SKU")

                ' An SKU containing "*" is resolved through AddProductsFromRefFile. A result
                ' starting with "!" leaves the SKU unchanged; otherwise the first row's PartUID,
                ' passed through Val, becomes the product key. PeachON is replaced by each such
                ' lookup.
                If InStr(OnlineId, "*") > 0 Then
                    temp = AddProductsFromRefFile(OnlineId, dbLcn)
                    If Mid(temp, 1, 1) <> "!" Then
                        PeachON = CreateDataTableFromDX(temp)
                        If PeachON.Rows.Count > 0 Then
                            OnlineId = Val(PeachON.Rows(0)("PartUID") & "")
                        End If
                    End If
                End If


                ' A row whose key finds no product is skipped without error, as is a row with a
                ' zero quantity; neither writes anything or counts in Items. Line numbers still
                ' follow the input row index, so skipped rows leave gaps.
                ProductRs.Seek("=", OnlineId)

                If ProductRs.NoMatch = True Then
                Else

                    HelpRect = Trim(ProductRs.Fields("Part").Value & "")

                    ' Val of a blank or Null quantity gives 0, so a missing quantity is skipped
                    ' the same way as zero.
                    Dim pQty As Single = Val(PeachONTbl.Rows(iRow)("ordQty") & "")

                    If pQty = 0 Then
                    Else

                        Items = Items + 1

                        ' The StkTrans line is started here and filled by the price, tax, product
                        ' and consignment steps. It is saved only by the UpdateRec after the
                        ' tax-bucket step, so a throw in between leaves it unsaved and the catch
                        ' rolls back.
                        If AddNewRec(StkTransRs) = False Then
                            Throw New Exception("Error-AddNew " & StkTransRs.Name & "-" & errorMessage)
                        End If

                        If Trim(CustPO) > "" Then StkTransRs.Fields("OrderNo").Value = Left$(CustPO, StkTransRs.Fields("Orderno").Size)

                        Dim oPrice As Double = 0
                        ' UseV12PricingMethod chooses between two pricing paths. One is
                        ' CalcCustomerPrice_MethB, called with a starting price of 0. The other is
                        ' the CustPrce query path below, which starts from Price1 and applies
                        ' CalcPrice, SpecPrice, the Price6 rule and the rebate and markup
                        ' switches.
                        If UseV12PricingMethod() Then
                            oPrice = CalcCustomerPrice_MethB(dbLcn, Trim$(CustomerRs.Fields("PriceLvl").Value & ""), oPrice, InfoRs, ProductRs, CustomerRs, PBSInfoRs)
                        Else
                            Dim pref As String
                            ' The group key used to match CustPrce rows is the product's PriceLvl
                            ' when Info enables price levels. Otherwise it is the preferred
                            ' supplier when pricing is by supplier, and the group code in all
                            ' other cases.
                            If InfoRs.Fields("PriceLvl").Value = True Then
                                pref = Trim(ProductRs.Fields("PriceLvl").Value & "")
                            Else
                                If PBSInfoRs.Fields("PriceBySupplier").Value = True Then
                                    pref = Trim(ProductRs.Fields("PrefSupp").Value & "")
                                Else
                                    pref = Trim(ProductRs.Fields("GrpCode").Value & "")
                                End If
                            End If

                            Dim srt As String = "ASC"
                            Dim strSQL As String
                            ' With a PriceAs code, rows for both the customer and the PriceAs code
                            ' are fetched, and the sort direction puts the PriceAs code's rows
                            ' first. Customer "B100" pricing as "C200" sorts DESC so C200 leads,
                            ' while pricing as "A050" sorts ASC so A050 leads. Doubled single
                            ' quotes keep codes containing apostrophes inside their SQL literals.
                            If Trim(CustomerRs.Fields("PriceAs").Value & "") > "" Then
                                If Trim(CustomerRs.Fields("PriceAs").Value & "") > Trim(CustomerRs.Fields("Custcode").Value & "") Then
                                    srt = "DESC"
                                Else
                                    srt = "ASC"
                                End If
                                strSQL = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(CustomerRs.Fields("Custcode").Value & ""), "'", "''") & "'"
                                strSQL = strSQL & " or CustCode = '" & Replace(CustomerRs.Fields("PriceAs").Value & "", "'", "''") & "')"
                            Else
                                strSQL = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustomerRs.Fields("Custcode").Value & ""), "'", "''") & "'"
                            End If
                            ' A row qualifies on either a group match or an exact part match.
                            ' Within each customer code, rows run by group, then subgroup, then
                            ' quantity price.
                            strSQL = strSQL & " and ([Group]='" & Replace(pref, "'", "''") & "' or Part = '" & Replace(ProductRs.Fields("Part").Value & "", "'", "''") & "')"
                            strSQL = strSQL & " ORDER BY CustCode " & srt & " , [Group] ASC, [SubGroup] ASC, QtyPrice ASC"
                            CustPriceRs = Pbsdatingdb.OpenRecordset(strSQL)

                            oPrice = Val(ProductRs.Fields("Price1").Value & "")
                            ' CustomerDisc, promoLine and specialPrice are shared with the class.
                            ' They are cleared before CalcPrice and SpecPrice run, so the Price6
                            ' check below reads only values left by this line's pricing.
                            CustomerDisc = ""
                            promoLine = False
                            specialPrice = False

                            ' SpecPrice takes CalcPrice's result plus the quantity, so the order
                            ' of the two calls decides which adjustment builds on which.
                            ' CRefPrice, also shared with the class, defaults to Price1.
                            oPrice = CalcPrice(CustomerRs.Fields("PriceLvl").Value & "", oPrice, InfoRs, ProductRs, CustomerRs, PBSInfoRs, CustPriceRs)
                            oPrice = SpecPrice(CustomerRs.Fields("PriceLvl").Value & "", oPrice, InfoRs, ProductRs, CustomerRs, PBSInfoRs, CustPriceRs, pQty)
                            CRefPrice = Val(ProductRs.Fields("Price1").Value & "")

                            ' Price6 applies only when the customer has PrimarySupplierPriceF, the
                            ' product has a positive Price6, and PriceFRetail is set. It then
                            ' becomes the reference price if Info's PrntRetail is on. It replaces
                            ' the selling price, clearing any discount text, when there is no
                            ' promotion or special price and the customer's level is blank or "A".
                            ' It also does so when the customer has EnforcePriceF and either the
                            ' line is not a promotion or Price6 undercuts the computed price.
                            If CustomerRs.Fields("PrimarySupplierPriceF").Value = True And Val(ProductRs.Fields("Price6").Value & "") > 0 And ProductRs.Fields("PriceFRetail").Value = True Then
                                If InfoRs.Fields("PrntRetail").Value = True Then CRefPrice = Val(ProductRs.Fields("Price6").Value & "")
                                If (promoLine = False And specialPrice = False) And (Trim(CustomerRs.Fields("PriceLvl").Value & "") = "" Or Trim(CustomerRs.Fields("PriceLvl").Value & "") = "A") Or (CustomerRs.Fields("EnforcePriceF").Value = True And (promoLine = False Or Val(ProductRs.Fields("Price6").Value & "") < oPrice)) Then
                                    CRefPrice = Val(ProductRs.Fields("Price6").Value & "")
                                    oPrice = Val(ProductRs.Fields("Price6").Value & "")
                                    CustomerDisc = ""
                                End If
                            End If

                            ' The presence of Rebate.txt in the database folder switches rebates
                            ' on. A customer rebate percent then lowers the price unless the
                            ' product's level is "N": 20.00 with a rebate of 5 becomes 19.00
                            ' before rounding.
                            If File.Exists(dbLcn & "\Rebate.txt") = True Then
                                If Val(CustomerRs.Fields("Rebate").Value & "") <> 0 And Trim(ProductRs.Fields("PriceLvl").Value & "") <> "N" Then
                                    oPrice = oPrice * (100 - Val(CustomerRs.Fields("Rebate").Value & "")) / 100
                                    oPrice = Rounding(oPrice, 0.01)
                                End If
                            End If

                            ' Markup.txt likewise switches on product markup, for products at
                            ' level "N" or "Y": 19.00 with a markup of 10 becomes 20.90. Markup
                            ' runs after rebate, so a "Y" product can receive both.
                            If File.Exists(dbLcn & "\Markup.txt") = True Then
                                If Val(ProductRs.Fields("Markup").Value & "") <> 0 And (Trim(ProductRs.Fields("PriceLvl").Value & "") = "N" Or Trim(ProductRs.Fields("PriceLvl").Value & "") = "Y") Then
                                    oPrice = oPrice * (100 + Val(ProductRs.Fields("Markup").Value & "")) / 100
                                    oPrice = Rounding(oPrice, 0.01)
                                End If
                            End If

                            ' CustPriceRs is closed for each line; if pricing throws before this
                            ' point, the Finally block's CloseQuietly receives it instead.
                            CustPriceRs.Close()
                        End If


                        StkTransRs.Fields("Reference").Value = TraderID
                        StkTransRs.Fields("Source").Value = "ONLINE"
                        StkTransRs.Fields("Status").Value = "F"

                        ' lne is the input row index plus one, so the StkTrans line and the
                        ' returned row share this numbering, while COInv stores the bare row
                        ' index.
                        StkTransRs.Fields("lne").Value = iRow + 1
                        StkTransRs.Fields("Part").Value = HelpRect

                        StkTransRs.Fields("Ord").Value = pQty
                        ' Supp is read back below for Profit, for the product and area on-order
                        ' quantities and for their values. Without this assignment those figures
                        ' would not reflect the ordered quantity.
                        StkTransRs.Fields("Supp").Value = pQty ' dont remove this line its needed
                        If Trim(ProductRs.Fields("Descr").Value & "") > "" Then
                            StkTransRs.Fields("Desc").Value = Left$(Trim(ProductRs.Fields("Descr").Value & ""), StkTransRs.Fields("Desc").Size)
                        End If

                        StkTransRs.Fields("Price").Value = oPrice
                        StkTransRs.Fields("RefPrice").Value = CRefPrice

                        ' Nett is quantity times unit price as entered, including or excluding tax
                        ' according to the GSTIncPrice setting: 3 at 11.00 gives 33.00.
                        StkTransRs.Fields("Nett").Value = pQty * oPrice

                        TaxRate = GSTPercent
                        ' Products with tax code F use TaxRateF; every other product uses the
                        ' TaxRateG value read at the start.
                        If Trim(ProductRs.Fields("TaxCode").Value & "") = "F" Then TaxRate = Val(PBSInfoRs.Fields("TaxRateF").Value & "")

                        ' TaxAmount is always the tax-exclusive line value; it feeds the tax
                        ' buckets and Parts. With GST 10: an exclusive price of 10.00 gives
                        ' TaxPrice 11.00; an inclusive price of 11.00 gives PreTaxPrice 10.00, and
                        ' a Nett of 33.00 adds 3.00 GST. TaxRate here is already the F rate for a
                        ' product with tax code F.
                        If PBSInfoRs.Fields("GSTIncPrice").Value = False Then
                            StkTransRs.Fields("TaxPrice").Value = (oPrice * ((100 + GSTPercent) / 100))
                            StkTransRs.Fields("PreTaxPrice").Value = oPrice
                            TaxAmount = StkTransRs.Fields("Nett").Value
                            GrossInvTot = GrossInvTot + Val(StkTransRs.Fields("Nett").Value & "")
                            GrossGst = GrossGst + StkTransRs.Fields("Nett").Value * TaxRate / 100
                        Else
                            StkTransRs.Fields("TaxPrice").Value = oPrice
                            StkTransRs.Fields("PreTaxPrice").Value = oPrice / ((100 + GSTPercent) / 100)
                            TaxAmount = StkTransRs.Fields("Nett").Value / ((100 + GSTPercent) / 100)
                            GrossInvTot = GrossInvTot + StkTransRs.Fields("Nett").Value / ((100 + GSTPercent) / 100)
                            GrossGst = GrossGst + StkTransRs.Fields("Nett").Value / ((100 + TaxRate) / 100) * TaxRate / 100
                        End If

                        StkTransRs.Fields("DueDate").Value = PackerDatePayDate
                        StkTransRs.Fields("ShipDate").Value = PackerDatePayDate
                        StkTransRs.Fields("BatchNo").Value = Trim(Str$(RecBatchno))
                        StkTransRs.Fields("TaxCode").Value = "G"
                        ' The tax code defaults to G and is replaced by the product's own code.
                        If Trim(ProductRs.Fields("TaxCode").Value & "") > "" Then StkTransRs.Fields("TaxCode").Value = Trim(ProductRs.Fields("TaxCode").Value & "")

                        ' Cost is the product's average cost and forms the cost side of the line's
                        ' Profit.
                        StkTransRs.Fields("Cost").Value = Val(ProductRs.Fields("AveCost").Value & "")
                        ' The product's own location is the default. With a consignment area, the
                        ' ProdCsgn record for this part and area overrides it when that record has
                        ' a location. If that location is blank or "TBA" and the area is the
                        ' consignment warehouse, the product's location is used again.
                        If Trim(ProductRs.Fields("Location").Value & "") > "" Then
                            StkTransRs.Fields("Location").Value = Left(Trim(ProductRs.Fields("Location").Value & ""), StkTransRs.Fields("Location").Size)
                        End If
                        If CSS > "" Then
                            If Trim(Area) = "" Then
                                Area = CSS
                            End If
                            StkTransRs2.Seek("=", HelpRect, Area)
                            If StkTransRs2.NoMatch = False Then
                                If Trim(StkTransRs2.Fields("Location").Value & "") > "" Then
                                    StkTransRs.Fields("Location").Value = Left(Trim(StkTransRs2.Fields("Location").Value & ""), StkTransRs.Fields("Location").Size)
                                End If
                                If Area = CSS And (Trim(StkTransRs2.Fields("Location").Value & "") = "" Or Trim(StkTransRs2.Fields("Location").Value & "") = "TBA") Then
                                    If Trim(ProductRs.Fields("Location").Value & "") > "" Then
                                        StkTransRs.Fields("Location").Value = Left(Trim(ProductRs.Fields("Location").Value & ""), StkTransRs.Fields("Location").Size)
                                    End If
                                End If
                            End If
                        End If

                        If Trim(ProductRs.Fields("GrpCode").Value & "") > "" Then StkTransRs.Fields("GrpCode").Value = Left(ProductRs.Fields("GrpCode").Value & "", StkTransRs.Fields("GrpCode").Size)
                        If Trim(ProductRs.Fields("SubGroup").Value & "") > "" Then StkTransRs.Fields("SubGroup").Value = Left(ProductRs.Fields("SubGroup").Value & "", StkTransRs.Fields("SubGroup").Size)

                        ' With exclusive prices, SalesTax is Nett times the rate and Profit is
                        ' Supp times price less cost. With inclusive prices, the tax is taken out
                        ' of Nett and also deducted from profit. At a rate of 10, a Nett of 33.00
                        ' gives SalesTax 3.00, and 3 units at 11.00 costing 7.00 give 12.00 less
                        ' 3.00, a Profit of 9.00.
                        If GSTIncPrice = 0 Then
                            StkTransRs.Fields("SalesTax").Value = StkTransRs.Fields("Nett").Value * TaxRate / 100
                            StkTransRs.Fields("Profit").Value = StkTransRs.Fields("Supp").Value * (StkTransRs.Fields("Price").Value - StkTransRs.Fields("Cost").Value)
                        Else
                            StkTransRs.Fields("SalesTax").Value = StkTransRs.Fields("Nett").Value / ((100 + TaxRate) / 100) * TaxRate / 100
                            StkTransRs.Fields("Profit").Value = StkTransRs.Fields("Supp").Value * (StkTransRs.Fields("Price").Value - StkTransRs.Fields("Cost").Value) - StkTransRs.Fields("SalesTax").Value
                        End If

                        ' The product's customer-order quantity and value rise by this line's Supp
                        ' and by Supp times Price. InStkQty records the product's LocalQty as it
                        ' stands when the line is written.
                        If EditRec(ProductRs) = False Then
                            Throw New Exception("Error-Edi " & ProductRs.Name & "-" & errorMessage)
                        End If
                        ProductRs.Fields("CustOrdQty").Value = Val(ProductRs.Fields("CustOrdQty").Value & "") + Val(StkTransRs.Fields("supp").Value & "")
                        ProductRs.Fields("CustOrdVal").Value = Val(ProductRs.Fields("CustOrdVal").Value & "") + (Val(StkTransRs.Fields("Supp").Value & "") * Val(StkTransRs.Fields("Price").Value & ""))

                        StkTransRs.Fields("InStkQty").Value = Val(ProductRs.Fields("LocalQty").Value & "")
                        If UpdateRec(ProductRs) = False Then
                            Throw New Exception("Error-Update " & ProductRs.Name & "-" & errorMessage)
                        End If

                        ' For a consignment area, the ProdCsgn row for the part and area is edited
                        ' or created, its zero costs are seeded from the product, and its on-order
                        ' figures rise like the product's. LocalQty is recomputed as InStkQty less
                        ' CustOrdQty and valued at AveCost. InStkQty 10 with 2 already on order
                        ' and 3 more gives CustOrdQty 5 and LocalQty 5; at an AveCost of 4.00,
                        ' LocalVal is 20.00.
                        If CSS > "" Then
                            If Trim(Area) = "" Then
                                Area = CSS
                            End If
                            StkTransRs2.Seek("=", HelpRect, Area)
                            If StkTransRs2.NoMatch = False Then
                                If EditRec(StkTransRs2) = False Then
                                    Throw New Exception("Error-Edit " & StkTransRs2.Name & "-" & errorMessage)
                                End If
                            Else
                                If AddNewRec(StkTransRs2) = False Then
                                    Throw New Exception("Error-AddNew " & StkTransRs2.Name & "-" & errorMessage)
                                End If
                                StkTransRs2.Fields("Part").Value = HelpRect
                                StkTransRs2.Fields("Area").Value = Area
                            End If
                            If Val(StkTransRs2.Fields("AveCost").Value & "") = 0 And Val(ProductRs.Fields("AveCost").Value & "") > 0 Then
                                StkTransRs2.Fields("AveCost").Value = Val(ProductRs.Fields("AveCost").Value & "")
                            End If
                            If Val(StkTransRs2.Fields("LastCost").Value & "") = 0 And Val(ProductRs.Fields("LastCost").Value & "") > 0 Then
                                StkTransRs2.Fields("LastCost").Value = Val(ProductRs.Fields("LastCost").Value & "")
                            End If
                            StkTransRs2.Fields("CustOrdQty").Value = Val(StkTransRs2.Fields("CustOrdQty").Value & "") + Val(StkTransRs.Fields("supp").Value & "")
                            StkTransRs2.Fields("CustOrdVal").Value = Val(StkTransRs2.Fields("CustOrdVal").Value & "") + (Val(StkTransRs.Fields("Supp").Value & "") * Val(StkTransRs.Fields("Price").Value & ""))
                            StkTransRs2.Fields("LocalQty").Value = Val(StkTransRs2.Fields("InStkQty").Value & "") - Val(StkTransRs2.Fields("CustOrdQty").Value & "")
                            StkTransRs2.Fields("LocalVal").Value = Val(StkTransRs2.Fields("LocalQty").Value & "") * Val(StkTransRs2.Fields("AveCost").Value & "")
                            If UpdateRec(StkTransRs2) = False Then
                                Throw New Exception("Error-Update" & StkTransRs2.Name & "-" & errorMessage)
                            End If
                        End If

                        ' The line's tax-exclusive value lands in one bucket, A to H, chosen by
                        ' its tax code. A code sorting below "A" or above "H", including a blank
                        ' one, counts as G. Parts receives every line regardless of bucket.
                        NetSlTax = Trim(StkTransRs.Fields("TaxCode").Value)

                        If NetSlTax < "A" Or NetSlTax > "H" Then NetSlTax = "G"
                        If NetSlTax = "A" Then PBSTax_A = PBSTax_A + TaxAmount
                        If NetSlTax = "B" Then PBSTax_B = PBSTax_B + TaxAmount
                        If NetSlTax = "C" Then PBSTax_C = PBSTax_C + TaxAmount
                        If NetSlTax = "D" Then PBSTax_D = PBSTax_D + TaxAmount
                        If NetSlTax = "E" Then PBSTax_E = PBSTax_E + TaxAmount
                        If NetSlTax = "F" Then PBSTax_F = PBSTax_F + TaxAmount
                        If NetSlTax = "G" Then PBSTax_G = PBSTax_G + TaxAmount
                        If NetSlTax = "H" Then PBSTax_H = PBSTax_H + TaxAmount
                        PBSTotalParts = PBSTotalParts + TaxAmount
                        StkTransRs.Fields("PartsLabour").Value = "P"
                        ' Profit accumulates each saved line's profit, and the header's COGS is
                        ' later derived from it.
                        Profit = Profit + Val(StkTransRs.Fields("Profit").Value & "")

                        If PBSInfoRs.Fields("GSTIncPrice").Value = False Then
                            GrossGst = GrossGst + Freight * TaxRate / 100
                        Else
                            GrossGst = GrossGst + Freight / ((100 + TaxRate) / 100) * TaxRate / 100
                        End If

                        ' GrandTotal is recomputed after each written line, so its final value
                        ' reflects the last one; with no written lines it stays at 0.
                        GrandTotal = GrossInvTot + GrossGst + Freight

                        ' These fields tie the line to the header through the same ID, packing
                        ' slip and CO type, and stamp the current hour and OWS as the user.
                        StkTransRs.Fields("ID").Value = "CO" & Trim(Str(PbsNo))
                        StkTransRs.Fields("PackSlip").Value = Trim(Str(PbsNo))
                        StkTransRs.Fields("TrnType").Value = "CO"
                        StkTransRs.Fields("Hour").Value = Hour(Now)
                        StkTransRs.Fields("EnteredFrom").Value = "CO"
                        StkTransRs.Fields("UserID").Value = "OWS"
                        If Area > "" Then
                            StkTransRs.Fields("FromArea").Value = Left(Area, StkTransRs.Fields("FromArea").Size)
                        End If

                        ' StoredPart records the UID of the product actually matched, which
                        ' differs from the input SKU when that SKU was resolved through the
                        ' reference file.
                        StkTransRs.Fields("StoredPart").Value = "SKU:" & ProductRs.Fields("UID").Value & ""
                        If UpdateRec(StkTransRs) = False Then
                            Throw New Exception("Error-Update " & StkTransRs.Name & "-" & errorMessage)
                        End If

                        ' Each written line also gets a COInv customer-order row carrying the
                        ' customer, packing slip, PO, part, quantity and price. Its description
                        ' gets a "*" appended before being cut to the column width. CustomerPart
                        ' holds "OWS:" with UniqueId, so these rows can be traced to the caller's
                        ' order.
                        If AddNewRec(CoInvRs) = False Then
                            Throw New Exception("Error-Addnew " & CoInvRs.Name & "-" & errorMessage)
                        End If
                        If Trim(TraderID) > "" Then
                            CoInvRs.Fields("CustCode").Value = Trim(TraderID)
                        End If

                        CoInvRs.Fields("PackSlip").Value = Trim(Str(PbsNo))
                        If Trim(CustPO) > "" Then CoInvRs.Fields("OrderNumber").Value = Left(Trim(CustPO), CoInvRs.Fields("OrderNumber").Size)

                        If HelpRect > "" Then
                            CoInvRs.Fields("Part").Value = HelpRect
                        End If

                        If Trim(ProductRs.Fields("Descr").Value & "") > "" Then
                            CoInvRs.Fields("Description").Value = Left(Trim(ProductRs.Fields("Descr").Value & "") & "*", CoInvRs.Fields("Description").Size)
                        End If

                        CoInvRs.Fields("DateOrdered").Value = PackerDatePayDate
                        CoInvRs.Fields("QtyOrdered").Value = pQty
                        CoInvRs.Fields("PriceOrdered").Value = oPrice
                        CoInvRs.Fields("Lne").Value = iRow
                        CoInvRs.Fields("CustomerPart").Value = "OWS:" & UniqueId
                        CoInvRs.Fields("Status").Value = "OWS"

                        If UpdateRec(CoInvRs) = False Then
                            Throw New Exception("Error-Update " & CoInvRs.Name & "-" & errorMessage)
                        End If

                        ' The returned stock row mirrors the line, but its Nett is the
                        ' tax-exclusive TaxAmount rather than the quantity-times-price value
                        ' stored in StkTrans. Its CustomerPart shows the resolved key after "SKU:
                        ' ".
                        Dim nr As DataRow = StkTransDtbl.NewRow
                        nr.Item("UID") = 0
                        nr.Item("ApplyUID") = 0
                        nr.Item("Lne") = iRow + 1
                        nr.Item("Part") = HelpRect
                        nr.Item("Desc") = Trim(ProductRs.Fields("Descr").Value & "")
                        nr.Item("Taxcode") = Trim(ProductRs.Fields("TaxCode").Value & "")
                        nr.Item("Ord") = pQty
                        nr.Item("Supp") = pQty
                        nr.Item("BOrd") = 0
                        nr.Item("RefPrice") = CRefPrice
                        nr.Item("Disc") = ""
                        nr.Item("Price") = oPrice
                        nr.Item("Nett") = TaxAmount
                        nr.Item("UnitCost") = Val(ProductRs.Fields("AveCost").Value & "")
                        nr.Item("SerialNo") = ""
                        nr.Item("CustomerPart") = "SKU: " & Trim(OnlineId)
                        nr.Item("IDLine") = ""
                        StkTransDtbl.Rows.Add(nr)
                    End If
                End If
            Next iRow

            ' SubTotal is the tax-exclusive sum, and COGS is SubTotal less Profit, so 30.00 less
            ' 9.00 gives 21.00. GST and SalesTax both take the accumulated tax, and Unpaid equals
            ' Total since nothing is paid.
            PBStransRs.Fields("Period").Value = Val(InfoRs.Fields("PeriodNo").Value & "")
            PBStransRs.Fields("Year").Value = Val(InfoRs.Fields("YearNo").Value & "")
            PBStransRs.Fields("EnteredFrom").Value = "CO"
            PBStransRs.Fields("TaxA").Value = PBSTax_A
            PBStransRs.Fields("TaxB").Value = PBSTax_B
            PBStransRs.Fields("TaxC").Value = PBSTax_C
            PBStransRs.Fields("TaxD").Value = PBSTax_D
            PBStransRs.Fields("TaxE").Value = PBSTax_E
            PBStransRs.Fields("TaxF").Value = PBSTax_F
            PBStransRs.Fields("TaxG").Value = PBSTax_G
            PBStransRs.Fields("TaxH").Value = PBSTax_H
            PBStransRs.Fields("Parts").Value = PBSTotalParts
            PBStransRs.Fields("Items").Value = Items
            PBStransRs.Fields("Profit").Value = Profit
            PBStransRs.Fields("SubTotal").Value = GrossInvTot
            PBStransRs.Fields("COGS").Value = GrossInvTot - Profit
            PBStransRs.Fields("Freight").Value = Freight
            PBStransRs.Fields("GST").Value = GrossGst
            PBStransRs.Fields("SalesTax").Value = GrossGst
            PBStransRs.Fields("Total").Value = GrandTotal
            PBStransRs.Fields("Paid").Value = 0
            PBStransRs.Fields("Tendered").Value = 0
            PBStransRs.Fields("Change").Value = 0
            PBStransRs.Fields("Unpaid").Value = PBStransRs.Fields("Total").Value
            PBStransRs.Fields("Status").Value = "F"
            PBStransRs.Fields("UserID").Value = "OWS"

            ' The returned header row is filled from the PbsTrans edit buffer before that record
            ' is saved, so it carries the trimmed customer, bill-to and delivery details exactly
            ' as written; its ID and PackSlipNo stay blank.
            Dim nTrans As DataRow = PbsTransDtbl.Rows(0)
            nTrans.Item("UID") = 0
            nTrans.Item("TransactionType") = "CO"
            nTrans.Item("ID") = ""
            nTrans.Item("CustCode") = Trim(PBStransRs.Fields("CustCode").Value & "")
            nTrans.Item("Billto") = Trim(PBStransRs.Fields("BillTo").Value & "")
            nTrans.Item("Name") = Trim(PBStransRs.Fields("Name").Value & "")
            nTrans.Item("Address1") = Trim(PBStransRs.Fields("Address1").Value & "")
            nTrans.Item("Address2") = Trim(PBStransRs.Fields("Address2").Value & "")
            nTrans.Item("Address3") = Trim(PBStransRs.Fields("Address3").Value & "")
            nTrans.Item("DelNme") = Trim(PBStransRs.Fields("DelNme").Value & "")
            nTrans.Item("DelAd1") = Trim(PBStransRs.Fields("DelAd1").Value & "")
            nTrans.Item("DelAd2") = Trim(PBStransRs.Fields("DelAd2").Value & "")
            nTrans.Item("DelAd3") = Trim(PBStransRs.Fields("DelAd3").Value & "")
            nTrans.Item("Orderno") = Trim(PBStransRs.Fields("OrderNo").Value & "")
            nTrans.Item("RefNote") = ""
            nTrans.Item("OrderStatus") = ""
            nTrans.Item("Salesman") = "OWS"
            nTrans.Item("DueDate") = PBStransRs.Fields("DueDate").Value
            nTrans.Item("Courier") = Trim(PBStransRs.Fields("Courier").Value & "")
            nTrans.Item("ConNote") = ""
            nTrans.Item("Cartons") = ""
            nTrans.Item("PackedBy") = ""
            nTrans.Item("Weight") = ""
            nTrans.Item("Labels") = ""
            nTrans.Item("SubTotal") = Val(PBStransRs.Fields("SubTotal").Value & "")
            nTrans.Item("Freight") = Val(PBStransRs.Fields("Freight").Value & "")
            nTrans.Item("Labour") = 0
            nTrans.Item("SalesTax") = Val(PBStransRs.Fields("SalesTax").Value & "")
            nTrans.Item("Total") = Val(PBStransRs.Fields("Total").Value & "")
            nTrans.Item("Note") = Trim(PBStransRs.Fields("Message").Value & "")
            nTrans.Item("Recall") = ""
            nTrans.Item("PackSlipNo") = ""
            nTrans.Item("Account") = "0"
            nTrans.Item("Backorders") = "0"
            nTrans.Item("UserID") = "OWS"
            nTrans.Item("CsgnFrom") = ""
            nTrans.Item("CsgnList") = Area
            nTrans.Item("RetrievedFromQuote") = "0"
            nTrans.Item("StockOrder") = "0"
            nTrans.Item("DeletedRows") = ""
            nTrans.Item("QOType") = "O"
            nTrans.Item("BatchID") = 0
            nTrans.Item("PbsDate") = PBStransRs.Fields("DueDate").Value
            nTrans.Item("Reference") = Trim(PBStransRs.Fields("Reference").Value & "")
            nTrans.Item("Note2") = ""
            nTrans.Item("Note3") = ""

            ' The header, started before the loop and left pending through it, is saved only now,
            ' after all of its lines.
            If UpdateRec(PBStransRs) = False Then
                Throw New Exception("Error-Update " & PBStransRs.Name & "-" & errorMessage)
            End If

            ' LastPostingUID is incremented inside the same transaction, and the new value becomes
            ' the posting number in the post log line.
            If EditRec(BusInfoRs) = False Then
                Throw New Exception("Error - Edit" & BusInfoRs.Name & "-" & errorMessage)
            End If
            BusInfoRs.Fields("LastPostingUID").Value = Val(BusInfoRs.Fields("LastPostingUID").Value & "") + 1
            newBatchNo = BusInfoRs.Fields("LastPostingUID").Value

            If UpdateRec(BusInfoRs) = False Then
                Throw New Exception("Error - Update" & BusInfoRs.Name & "-" & errorMessage)
            End If
            ' After this commit the order is permanent. The post log, activity log and XML steps
            ' each sit in their own Try, so a failure in any of them still returns the packing
            ' slip number.
            appv12.CommitTrans(0)

            PBSInfoRs.Close()
            InfoRs.Close()
            BusInfoRs.Close()
            CustomerRs.Close()
            ProductRs.Close()
            PBStransRs.Close()
            StkTransRs.Close()
            CustGrphRs.Close()
            ProdDatabase.Close()
            StkTransRs2.Close()
            CoInvRs.Close()
            StkTRs2.Close()
            Pbsdatingdb.Close()
            PbsDbs.Close()
            ' RSet right-aligns the posting number in 10 characters and LSet left-aligns the ID in
            ' 11, giving fixed columns: posting number 57 and slip 1042 yield "        57" and
            ' "CO1042     ".
            PBSTotalTrans = RSet(newBatchNo, 10)
            PBSID = LSet("CO" & PbsNo, 11)
            Dim CustTrans, StkTrans, strRet As String
            ' The header and stock tables are serialised with CreateDXFromDataTable and joined
            ' with "~~".
            CustTrans = CreateDXFromDataTable(PbsTransDtbl, 0)
            StkTrans = CreateDXFromDataTable(StkTransDtbl, 0)
            strRet = CustTrans & "~~" & StkTrans
            Try
                If strRet > "" Then
                    Dim trp As String = " "
                    If retryPost = True Then trp = "*"
                    ' The post line holds a timestamp, "*" for a retry or a space otherwise,
                    ' "OWS", the padded posting number and ID, then both serialised tables.
                    ' Carriage returns and line feeds are removed so the entry stays on one line.
                    Dim PostLine As String = Date.Now.ToString("dd/MM/yyyy HH:mm") & trp & "OWS " & PBSTotalTrans & " " & PBSID & strRet.Replace(vbCr, "").Replace(vbLf, "")
                    updatePBSPostLog(dbLcn, PostLine)
                End If
            Catch ex As Exception
            End Try
            Try
                ' The activity log is opened in append mode and shared for reading and writing, so
                ' another process holding it open does not block this entry.
                Using fs As New FileStream(dbLcn & "/DrariLor.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)

                    Dim sw As StreamWriter

                    sw = New StreamWriter(fs)
                    sw.WriteLine(Date.Now.ToString("dd/MM/yyyy HH:mm") & " OWS_GeneratePeachOnlineOrder: " & CustomerID & " - " & CustomerName)
                    sw.Flush()

                    sw.Close()
                End Using
            Catch ex As Exception
            End Try

            Try
                ' The input DataSet is archived as XML only when LogXML.ini exists under
                ' Logs/Renneza. Files go to an Orders folder beside it, named by packing slip, and
                ' a name clash appends the current tick count, so 1042.xml becomes 1042_ followed
                ' by the ticks and .xml.
                Dim origFpFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "Logs/Renneza/LogXML.ini"
                Dim origXmlFile As String = PbsNo & ".xml"
                Dim fpDir As String = Path.GetDirectoryName(origFpFile) & "/Orders"
                If File.Exists(origFpFile) Then
                    If Not Directory.Exists(fpDir) Then
                        Directory.CreateDirectory(fpDir)
                    End If

                    Dim pdAddr As String = fpDir & "/" & origXmlFile

                    If (File.Exists(pdAddr)) Then
                        pdAddr = pdAddr.Replace(".xml", "_" & Now.Ticks & ".xml")
                    End If

                    ProdDS.WriteXml(pdAddr)
                End If
            Catch ex As Exception

            End Try

            ' Success returns the trimmed packing slip number, for example "1042".
            retValue = Trim(Str(PbsNo))
        Catch ex As Exception
            ' The error is logged, the transaction is rolled back only once BeginTrans has run,
            ' and the message is returned after "!" so callers can tell it apart from a slip
            ' number.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If UniqueRecordKey = -1 Then appv12.Rollback()
            retValue = "!" & ex.Message
        Finally
            ' Finally runs on every exit path, including the Exit Try after a missing customer,
            ' and hands CloseQuietly every recordset and both databases.
            CloseQuietly(CustPriceRs, PBSInfoRs, InfoRs, BusInfoRs, CustomerRs, ProductRs, PBStransRs, StkTransRs, CustGrphRs, ProdDatabase, StkTransRs2, CoInvRs, StkTRs2, Pbsdatingdb, PbsDbs)
        End Try
        Return retValue
    End Function

End Class
