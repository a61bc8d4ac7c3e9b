' Turns back-ordered stock lines into customer orders (CO) and writes one order header for each
' customer. GenerateCOFromBO decodes the delimited request into one block per customer. It uses
' HasStockLine to skip customers whose listed lines have no matching stock line and product. For
' the rest it rewrites each qualifying Stktrans line in pbo.mdb, moves its quantity from the
' product's back-order totals to its customer-order totals in pbs.mdb, and adds a Pbstrans header
' with the summed subtotal and tax. It then raises the posting counter in BusInfo, may append a
' post-log line, and returns the new CO numbers separated by commas.
Option Strict Off
Imports System.Web.Services
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.Script.Services
Imports Microsoft.office.interop

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService



#Region " Custom Procedures for Pbs/Pbo Iteration"
    ''' <summary>
    ''' dxGenerate holds blocks separated by "~|", and the first block is a header that is skipped.
    ''' Each later block holds a customer code, packing slip, order number and a comma-separated
    ''' list of Stktrans UIDs, separated by "~_". supplierCode and partNumber are only echoed into
    ''' the post-log line. When stockedOnly is True, the supplied quantity is capped at stock on
    ''' hand, taken from the csgnArea area when that is not empty.
    ''' </summary>
    Friend Function GenerateCOFromBO(dxGenerate As String, dbLocation As String, csgnArea As String, supplierCode As String, partNumber As String, stockedOnly As Boolean) As String

        ' This version will Generate a CO if relevant lines are found on the BO.....

        If dxGenerate = "" Then
            ' An empty request falls back to a header plus one block for customer BLATC with a
            ' blank slip and order number. Its parts list is a single space, which Val reads as
            ' UID 0.
            dxGenerate = "CustCode~_PackSlip~_OrderNo~_Parts"
            dxGenerate = dxGenerate + "~|"
            dxGenerate = dxGenerate + "BLATC~_~_~_ "
        End If

        ' The escape pairs are swapped for three single-character separators so the splits below
        ' work on single characters; "~~" gets a separator that this method never splits on.
        Dim sep As String = Chr(149)
        Dim sep2 As String = Chr(151)
        Dim sep3 As String = Chr(155)
        dxGenerate = dxGenerate.Replace("~~", sep)
        dxGenerate = dxGenerate.Replace("~_", sep2)
        dxGenerate = dxGenerate.Replace("~|", sep3)

        Dim suppliers() As String

        ' Index 0 of the result is the header block, which is why the loop below starts at 1.
        suppliers = dxGenerate.Split(sep3)

        ' The lock check runs on dbLocation as passed, before it is normalised below. A reply
        ' starting with "!" goes back to the caller unchanged, and no database is opened.
        Dim lockstatus As String = getLockStatus(dbLocation, "READ", "")
        If Mid(lockstatus, 1, 1) = "!" Then
            Return lockstatus
        End If

        ' "." means the application folder, and "./a/b" becomes the application folder plus "a\b".
        ' A bare name without a backslash has its dots turned into backslashes, and one with no
        ' dot also gets a leading backslash, so "data" becomes "\data\". An empty value becomes
        ' c:\pbsvb, and a trailing backslash is always ensured.
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Not Right(dbLocation, 1) = "\" Then
            dbLocation = dbLocation & "\"
        End If

        Dim DBS, DBO As Microsoft.Office.Interop.Access.Dao.Database     ' Database Variable 
        Dim RSINFO, rsbusinfo, rsStockTaxRates As Microsoft.Office.Interop.Access.Dao.Recordset     ' Recordset Variable 
        Dim response As String
        Dim outString As String = ""


        Try
            Dim Activated999 As Boolean

            ' Stock lines and order headers live in pbo.mdb, while customers, products and
            ' settings live in pbs.mdb; both stay open through the whole loop.
            DBS = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd) ' Open the database
            DBO = DBEngine.OpenDatabase(dbLocation & "pbo.mdb", False, False, ";pwd=" & dbPwd) ' Open the database
            RSINFO = DBS.OpenRecordset("Info")
            rsbusinfo = DBS.OpenRecordset("Select Activated999 from Businfo")
            rsStockTaxRates = DBS.OpenRecordset("Select TaxRateF,TaxRateG from PBSInfo")

            Activated999 = rsbusinfo!Activated999

            Dim CoRsCust, rsProduct As Microsoft.Office.Interop.Access.Dao.Recordset     ' Recordset Variable 
            Dim sRsProduct, RsSCc, rsCos As Microsoft.Office.Interop.Access.Dao.Recordset     ' Recordset Variable 
            Dim Freight, Total, SubTotal, GSTAmount2, TaxRateF2, TaxRateG2, TaxF2, TaxG2, tempTaxRate As Double
            Dim BatchStr, ordstr As String


            ' The F and G tax rates are percentages and are applied below as rate / 100.
            TaxRateF2 = Val(rsStockTaxRates.Fields("TaxRateF").Value & "")
            TaxRateG2 = Val(rsStockTaxRates.Fields("TaxRateG").Value & "")
            Dim transdate As Date

            ' PbsDate becomes both the date and the due date of every header written here.
            transdate = Trim(RSINFO.Fields("PbsDate").Value & "")

            RSINFO.Close()
            rsbusinfo.Close()
            rsStockTaxRates.Close()

            ' These are indexed recordsets so Seek can be used: customers by code, products by
            ' part, area stock by part plus area, and stock lines by UID.
            CoRsCust = DBS.OpenRecordset("Customer")
            CoRsCust.Index = "CustCode"
            rsProduct = DBS.OpenRecordset("Product")
            rsProduct.Index = "Part"
            sRsProduct = DBS.OpenRecordset("ProdCsgn")
            sRsProduct.Index = "Part"
            RsSCc = DBO.OpenRecordset("Stktrans")
            RsSCc.Index = "UID"
            rsCos = DBO.OpenRecordset("Pbstrans")

            Dim suppName, packslip, batchString As String
            Dim NextPoString As String

            batchString = ""


            Dim x, l As Integer
            Dim stockAvailable As Double
            Dim lines() As String
            Dim supp2() As String
            l = 0
            x = 0
            stockAvailable = 0
            Freight = 0
            SubTotal = 0
            GSTAmount2 = 0


            BatchStr = ""

            ' lines(0) is the customer code, lines(1) the slip, lines(2) the order number and
            ' lines(3) the UID list. Slip and order number are overwritten before any header is
            ' written, so the values passed in never reach it.
            For l = 1 To suppliers.GetUpperBound(0)
                lines = suppliers(l).Split(sep2)
                suppName = lines(0)
                packslip = lines(1)
                ordstr = lines(2)
                NextPoString = lines(3)
                ' A block whose customer code is not in Customer is skipped and adds nothing to
                ' the result.
                CoRsCust.Seek("=", suppName)
                If Not CoRsCust.NoMatch Then
                    ' Totals are reset per customer because each customer gets its own header.
                    SubTotal = 0
                    Freight = 0
                    GSTAmount2 = 0
                    Total = 0
                    TaxF2 = 0
                    TaxG2 = 0
                    x = 0

                    supp2 = NextPoString.Split(",")
                    ' A CO number is drawn only when at least one UID points at a stock line whose
                    ' part exists, so no number is used for an order that would have no lines.
                    If HasStockLine(RsSCc, rsProduct, supp2) Then
                        packslip = NextNumberSeriesDAO("CO", csgnArea, dbLocation, True)
                        For x = 0 To supp2.Length - 1
                            ' UIDs missing from Stktrans, or whose part is missing from Product,
                            ' are left untouched and add nothing to the totals.
                            rssCC.Seek("=", Val(supp2(x)))
                            If Not rssCC.NoMatch Then
                                rsProduct.Seek("=", Trim(rssCC.Fields("Part").Value & ""))
                                If Not rsProduct.NoMatch Then
                                    If EditRec(rssCC) = False Then Throw New System.Exception("Error Edit Stktrans " & errorMessage)
                                    ' The whole back-ordered quantity becomes both ordered and
                                    ' supplied, and the back order is cleared; the stock cap below
                                    ' may push part of it back.
                                    rssCC.Fields("Trntype").Value = "CO"

                                    rssCC.Fields("Ord").Value = Val(rssCC.Fields("BkOrd").Value & "")
                                    rssCC.Fields("Supp").Value = Val(rssCC.Fields("BkOrd").Value & "")
                                    rssCC.Fields("BkOrd").Value = 0
                                    rssCC.Fields("TaxCode").Value = Trim(rsProduct.Fields("TaxCode").Value & "")

                                    ' A blank product tax code is stored on the line as G.
                                    If Trim(rssCC.Fields("TaxCode").Value & "") = "" Then
                                        rssCC.Fields("TaxCode").Value = "G"
                                    End If

                                    ' Example of the cap: BkOrd 10 with 4 in stock gives Ord 10,
                                    ' Supp 4 and BkOrd 6. Stock under 0.5, negatives included,
                                    ' counts as none, so all 10 would stay back-ordered.
                                    If stockedOnly = True Then
                                        If csgnArea > "" Then
                                            sRsProduct.Seek("=", rsProduct.Fields("Part").Value & "", csgnArea)
                                            If Not sRsProduct.NoMatch Then
                                                stockAvailable = Val(sRsProduct.Fields("Instkqty").Value & "")
                                            Else
                                                stockAvailable = 0
                                            End If
                                        Else
                                            stockAvailable = Val(rsProduct.Fields("InStkQty").Value & "")
                                        End If


                                        If stockAvailable < 0.5 Then stockAvailable = 0
                                        If Val(rssCC.Fields("Supp").Value & "") > stockAvailable Then
                                            rssCC.Fields("Supp").Value = stockAvailable
                                            rssCC.Fields("BkOrd").Value = Val(rssCC.Fields("Ord").Value & "") - Val(rssCC.Fields("Supp").Value & "")
                                        End If
                                    End If
                                    ' Nett is priced on the ordered quantity, not the supplied
                                    ' one, so it agrees with what is added to SubTotal below.
                                    rssCC.Fields("Nett").Value = Val(rssCC.Fields("Price").Value & "") * Val(rssCC.Fields("Ord").Value & "")
                                    If packslip > "" Then rssCC.Fields("Packslip").Value = packslip
                                    rssCC.Fields("ID").Value = "CO" & Trim(packslip)
                                    ' recBatchNumber is not set in this method; its current value
                                    ' is stamped on both the lines and the header.
                                    rssCC.Fields("BatchNo").Value = recBatchNumber
                                    If csgnArea > "" Then rssCC.Fields("FromArea").Value = csgnArea

                                    ' The product's customer-order totals rise and its back-order
                                    ' totals fall by the full ordered quantity and value. For
                                    ' example, Ord 10 at price 2.5 moves 10 units and 25.00.
                                    If EditRec(rsProduct) = False Then Throw New System.Exception("Error Edit Product " & errorMessage)
                                    rsProduct.Fields("CustOrdQty").Value = Val(rsProduct.Fields("CustOrdQty").Value & "") + Val(rssCC.Fields("Ord").Value & "")
                                    rsProduct.Fields("CustOrdVal").Value = Val(rsProduct.Fields("CustOrdVal").Value & "") + (Val(rssCC.Fields("Ord").Value & "") * Val(rssCC.Fields("Price").Value & ""))
                                    rsProduct.Fields("BkOrdQty").Value = Val(rsProduct.Fields("BkOrdQty").Value & "") - Val(rssCC.Fields("Ord").Value & "")
                                    rsProduct.Fields("BkOrdVal").Value = Val(rsProduct.Fields("BkOrdVal").Value & "") - (Val(rssCC.Fields("Ord").Value & "") * Val(rssCC.Fields("Price").Value & ""))
                                    If UpdateRec(rsProduct) = False Then Throw New System.Exception("Error Update Product " & errorMessage)

                                    If UpdateRec(rssCC) = False Then Throw New System.Exception("Error Update Stktrans " & errorMessage)
                                    SubTotal += (rssCC.Fields("Ord").Value * Val(rssCC.Fields("Price").Value & ""))

                                    ' The tax bucket comes from the product's own code: G goes to
                                    ' TaxG at TaxRateG, and anything else, blank included, goes to
                                    ' TaxF at TaxRateF. For example, nett 100 at a G rate of 15
                                    ' adds 15 to GSTAmount2.
                                    Dim tempType As String = Trim(rsProduct.Fields("TaxCode").Value & "")
                                    If Not tempType = "G" Then
                                        tempType = "F"
                                    End If


                                    tempTaxRate = 0
                                    If tempType = "F" Then
                                        TaxF2 += rssCC.Fields("nett").Value
                                        tempTaxRate = TaxRateF2
                                    End If
                                    If tempType = "G" Then
                                        TaxG2 += rssCC.Fields("nett").Value
                                        tempTaxRate = TaxRateG2
                                    End If
                                    GSTAmount2 += (rssCC.Fields("nett").Value * (tempTaxRate / 100))

                                    ' For a GST-exempt customer this runs after every line, so at
                                    ' the end the whole subtotal sits in TaxF and no tax is
                                    ' charged.
                                    If CoRsCust.Fields("GSTExempt").Value = True Then
                                        TaxF2 = Val(SubTotal)
                                        TaxG2 = 0
                                        GSTAmount2 = 0
                                    End If
                                    Total = SubTotal + GSTAmount2

                                    ' Order number and salesman come from the last line processed,
                                    ' so the header shows that line's values.
                                    ordstr = Trim(rssCC.Fields("OrderNo").Value & "")
                                    BatchStr = Trim(rssCC.Fields("SalesMan").Value & "")
                                End If
                            End If

                        Next
                        ' Each customer gets one header, written after its lines so the totals are
                        ' complete.
                        If AddNewRec(rsCos) = False Then Throw New System.Exception("Error AddNew Pbstrans " & errorMessage)
                        rsCos.Fields("CustCode").Value = CoRsCust.Fields("CustCode").Value
                        rsCos.Fields("Billto").Value = CoRsCust.Fields("CustCode").Value
                        rsCos.Fields("Name").Value = CoRsCust.Fields("Name").Value

                        If Trim(CoRsCust.Fields("Address1").Value & "") > "" Then rsCos.Fields("Address1").Value = Trim(CoRsCust.Fields("Address1").Value & "")
                        If Trim(CoRsCust.Fields("Address2").Value & "") > "" Then rsCos.Fields("Address2").Value = Trim(CoRsCust.Fields("Address2").Value & "")
                        If Trim(Left(CoRsCust.Fields("Address3").Value & " " & Trim(CoRsCust.Fields("PCode").Value & ""), rsCos.Fields("Address3").Size)) > "" Then
                            rsCos.Fields("Address3").Value = Trim(Left(CoRsCust.Fields("Address3").Value & " " & Trim(CoRsCust.Fields("PCode").Value & ""), rsCos.Fields("Address3").Size))
                        End If
                        ' A bill-to code that sorts after "." replaces Billto with that customer's
                        ' code when it exists. That Seek moves the customer cursor, so the
                        ' following Seek returns to the order's own customer before the delivery
                        ' fields are read.
                        If Trim(CoRsCust.Fields("Billto").Value & "") > "." Then
                            CoRsCust.Seek("=", CoRsCust.Fields("BillTo").Value)
                            If Not CoRsCust.NoMatch Then rsCos.Fields("Billto").Value = CoRsCust.Fields("CustCode").Value & ""
                        End If
                        '
                        ' This loads the deliverto from the seek record thats already established.....
                        CoRsCust.Seek("=", rsCos.Fields("CustCode").Value)
                        If Trim(CoRsCust.Fields("Name").Value & "") > "" Then rsCos.Fields("DelNme").Value = CoRsCust.Fields("Name").Value
                        ' Delivery name and address come from the DelAd fields when DelAd1 is
                        ' filled, and otherwise from the billing address.
                        If Trim(CoRsCust.Fields("DelAd1").Value & "") > "" Then
                            If Trim(CoRsCust.Fields("delAd1").Value & "") > "" Then rsCos.Fields("Delad1").Value = Trim(CoRsCust.Fields("delAd1").Value & "")
                            If Trim(CoRsCust.Fields("delAd2").Value & "") > "" Then rsCos.Fields("Delad2").Value = Trim(CoRsCust.Fields("delAd2").Value & "")
                            If Trim(Left(CoRsCust.Fields("delAd3").Value & " " & Trim(CoRsCust.Fields("DelPCode").Value & ""), rsCos.Fields("delAd3").Size)) > "" Then
                                rsCos.Fields("DelAd3").Value = Trim(Left(CoRsCust.Fields("delAd3").Value & " " & Trim(CoRsCust.Fields("DelPCode").Value & ""), rsCos.Fields("delAd3").Size))
                            End If
                        Else
                            If Trim(CoRsCust.Fields("Address1").Value & "") > "" Then rsCos.Fields("Delad1").Value = Trim(CoRsCust.Fields("Address1").Value & "")
                            If Trim(CoRsCust.Fields("Address2").Value & "") > "" Then rsCos.Fields("Delad2").Value = Trim(CoRsCust.Fields("Address2").Value & "")
                            If Trim(Left(CoRsCust.Fields("Address3").Value & " " & Trim(CoRsCust.Fields("PCode").Value & ""), rsCos.Fields("Address3").Size)) > "" Then
                                rsCos.Fields("DelAd3").Value = Trim(Left(CoRsCust.Fields("Address3").Value & " " & Trim(CoRsCust.Fields("PCode").Value & ""), rsCos.Fields("Address3").Size))
                            End If
                        End If

                        rsCos.Fields("ID").Value = "CO" & Trim(packslip)
                        rsCos.Fields("BatchNo").Value = recBatchNumber


                        If ordstr > "" Then rsCos.Fields("Orderno").Value = ordstr
                        If packslip > "" Then rsCos.Fields("Packslip").Value = packslip
                        If BatchStr > "" Then rsCos.Fields("Salesman").Value = BatchStr

                        rsCos.Fields("TrnType").Value = "CO"
                        rsCos.Fields("Subtotal").Value = SubTotal
                        rsCos.Fields("SalesTax").Value = GSTAmount2
                        rsCos.Fields("GST").Value = GSTAmount2
                        rsCos.Fields("Freight").Value = Freight
                        rsCos.Fields("Total").Value = Total
                        ' Both dates are written as text in dd/MMM/yyyy form.
                        rsCos.Fields("Date").Value = transdate.ToString("dd/MMM/yyyy")
                        rsCos.Fields("DueDate").Value = transdate.ToString("dd/MMM/yyyy")
                        rsCos.Fields("Profit").Value = 0
                        rsCos.Fields("TaxA").Value = 0
                        rsCos.Fields("TaxB").Value = 0
                        rsCos.Fields("TaxC").Value = 0
                        rsCos.Fields("TaxD").Value = 0
                        rsCos.Fields("TaxE").Value = 0
                        rsCos.Fields("TaxF").Value = TaxF2
                        rsCos.Fields("TaxG").Value = TaxG2
                        ' The whole total starts as unpaid.
                        rsCos.Fields("Unpaid").Value = Total
                        rsCos.Fields("Paid").Value = 0

                        rsCos.Fields("EnteredFrom").Value = "BC"
                        rsCos.Fields("PBSTime").Value = Now
                        rsCos.Fields("Source").Value = "v12"

                        If Trim(csgnArea) > "" Then
                            rsCos.Fields("Area").Value = csgnArea
                        End If

                        If UpdateRec(rsCos) = False Then Throw New System.Exception("Error Update Pbstrans " & errorMessage)
                        ' Each CO number is appended to the reply, giving a list such as
                        ' "1001,1002"; Trim removes the leading space that Str adds.
                        If outString > "" Then outString += ","
                        outString += Trim(Str(packslip))
                    End If
                End If

            Next

            ' All per-customer work is done, so pbo.mdb is closed, while pbs.mdb stays open for
            ' the posting counter.
            RsSCc.Close()
            CoRsCust.Close()
            rsProduct.Close()
            sRsProduct.Close()
            rsCos.Close()
            DBO.Close()

            Dim NextPostingUID As Double

            NextPostingUID = 0
            ' LastPostingUID is read, raised by one and saved, so 41 becomes 42; the new value
            ' only feeds the log line.
            rsbusinfo = DBS.OpenRecordset("Select LastPostingUID from BusInfo")
            If EditRec(rsbusinfo) = False Then Throw New System.Exception("Error Edit BusInfo " & errorMessage)
            rsbusinfo.Fields("LastPostingUID").Value = Val(rsbusinfo.Fields("LastPostingUID").Value & "") + 1
            NextPostingUID = rsbusinfo.Fields("LastPostingUID").Value
            If UpdateRec(rsbusinfo) = False Then Throw New System.Exception("Error Update BusInfo " & errorMessage)
            rsbusinfo.Close()

            DBS.Close()
            ' The log line holds the time, the tag FNX, the posting UID right-aligned in 10
            ' characters and FX padded to 10. It ends with the call's arguments in query-string
            ' form with CR and LF removed. dxGenerate and dbLocation appear there in their decoded
            ' and normalised forms.
            If processingPBSPostLog = False Then
                ' PBS post Log used in I-Series
                ' *****************************
                Dim procStr, uidStr, statusStr As String
                uidStr = RSet(Str(NextPostingUID), 10)
                statusStr = LSet("FX", 10)


                Dim sqlStr As String = "f=generatecofrombo&dxgenerate=" & dxGenerate & "&dblocation=" & dbLocation & "&csgnarea=" & csgnArea & "&suppliercode=" & supplierCode & "&partnumber=" & partNumber & "&stockedonly=" & CStr(stockedOnly)
                procStr = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & uidStr & " " & statusStr & " " & sqlStr.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, procStr)
            End If

            response = outString
        Catch ex As Exception
            closeDB(DBO)
            closeDB(DBS)
            PBS.LogError([GetType]().Name + " : " & reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If outString > "" Then outString += ","
            response = outString & "!" & ex.Message
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Returns True at the first UID in parts that exists in rsTrans and whose Part exists in
    ''' rsProd, and False when none does or parts is empty. It moves both cursors, so callers must
    ''' Seek again before reading, as GenerateCOFromBO does.
    ''' </summary>
    Friend Function HasStockLine(rsTrans As Microsoft.Office.Interop.Access.Dao.Recordset, rsProd As Microsoft.Office.Interop.Access.Dao.Recordset, parts() As String) As Boolean
        For Each p As String In parts
            rsTrans.Seek("=", Val(p))
            If Not rsTrans.NoMatch Then
                rsProd.Seek("=", Trim(rsTrans.Fields("Part").Value & ""))
                If Not rsProd.NoMatch Then Return True
            End If
        Next
        Return False
    End Function

#End Region


End Class
