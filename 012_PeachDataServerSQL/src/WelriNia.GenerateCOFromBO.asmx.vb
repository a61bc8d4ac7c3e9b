' Turns back-ordered stock lines into customer-order (CO) lines, one packing slip per customer
' record, using pbs.mdb for customers and products and pbo.mdb for transactions. dxGenerate holds
' "~|"-separated records of "~_"-separated fields. Record 0 is a header, and each later record has
' the customer code, salesman, order number and comma-separated StkTrans UIDs. For each known
' customer whose UIDs pass HasStockLine, a number from NextNumberSeriesDAO becomes the slip. Each
' line's BkOrd moves into Ord and Supp, the Product order and back-order totals move with it, and
' a PbsTrans header with addresses, tax and totals is added. The return value is the
' comma-separated slips, or on error the slips so far plus ",!" and the message.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Net.Mail
Imports Microsoft.Reporting.WebForms
Imports System.Web.Configuration
Imports System.Security.Cryptography

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region "SQLPublicFunctions"
    Friend Function GenerateCOFromBO(ByVal dxGenerate As String, ByVal dbLocation As String, ByVal csgnArea As String,
                                      ByVal supplierCode As String, ByVal partNumber As String, ByVal stockedOnly As Boolean) As String
        Dim retStr As String = ""
        ' Single-character tokens stand in for the two-character separators so Split can use one
        ' character. "~~" is replaced first so it can't be read as part of "~_" or "~|".
        Dim tok1 As String = Chr(149)
        Dim tok2 As String = Chr(151)
        Dim tok3 As String = Chr(155)

        ' An empty input gets a default header and one record whose parts field is a single space.
        ' Val(" ") is 0.
        If dxGenerate = "" Then
            dxGenerate = "CustCode~_PackSlip~_OrderNo~_Parts"
            dxGenerate = dxGenerate + "~|"
            dxGenerate = dxGenerate + "BLATC~_~_~_ "
        End If

        dxGenerate = dxGenerate.Replace("~~", tok1)
        dxGenerate = dxGenerate.Replace("~_", tok2)
        dxGenerate = dxGenerate.Replace("~|", tok3)

        Dim dxArray As String() = dxGenerate.Split(tok3)

        ' A "!" lock status is returned before any database is opened.
        Dim status As String = getLockStatus(dbLocation, "READ", "")
        If Mid(status, 1, 1) = "!" Then Return status

        ' The same location normalisation as GenerateBTMinMaxLevels, so "acme" becomes "\acme\"
        ' and an empty value becomes c:\pbsvb\.
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory

        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" + dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation + "\"

        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim db2 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' Both databases are opened for writing, since StkTrans, Product and PbsTrans are
            ' updated.
            db1 = DBEngine.OpenDatabase(dbLocation + "pbs.mdb", False, False, ";pwd=" + dbPwd)
            db2 = DBEngine.OpenDatabase(dbLocation + "pbo.mdb", False, False, ";pwd=" + dbPwd)

            Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("Info")
            Dim rsBusinfo As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("Select Activated999 from Businfo")
            Dim rsPbsinfo As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("Select TaxRateF,TaxRateG from PBSInfo")
            Dim multiCurrency As Boolean = rsBusinfo.Fields("Activated999").Value
            ' TaxRateF and TaxRateG are percentages from the first PBSInfo row. PbsDate from Info
            ' becomes both Date and DueDate of every header.
            Dim taxF As Double = Val(rsPbsinfo.Fields("TaxRateF").Value)
            Dim taxG As Double = Val(rsPbsinfo.Fields("TaxRateG").Value)

            Dim orderDate As String = rsInfo.Fields("PbsDate").Value
            rsInfo.Close()
            rsBusinfo.Close()
            rsPbsinfo.Close()

            ' The indexes let Seek find a customer code, a part, a part in an area, and a StkTrans
            ' UID.
            Dim rsCustomer As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("Customer")
            rsCustomer.Index = "CustCode"
            Dim rsProduct As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("Product")
            rsProduct.Index = "Part"
            Dim rsProdCsgn As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"

            Dim rsStkTrans As Microsoft.Office.Interop.Access.Dao.Recordset = db2.OpenRecordset("Stktrans")
            rsStkTrans.Index = "UID"

            Dim rsPbsTrans As Microsoft.Office.Interop.Access.Dao.Recordset = db2.OpenRecordset("Pbstrans")

            Dim orderNo As String = ""

            Dim dxTokens() As String
            Dim cust As String
            Dim salesman As String
            Dim parts As String
            Dim wsAvail As Double = 0
            Dim salesmanCode As String = ""

            ' Index 0 is the header. A record with fewer than four fields raises an exception,
            ' which ends in the Catch.
            For i As Integer = 1 To dxArray.GetUpperBound(0)
                dxTokens = dxArray(i).Split(tok2)
                cust = dxTokens(0)
                salesman = dxTokens(1)
                orderNo = dxTokens(2)
                parts = dxTokens(3)

                ' Records for unknown customers are skipped without a result.
                rsCustomer.Seek("=", cust)

                If rsCustomer.NoMatch = False Then
                    Dim subtotal As Double = 0
                    Dim freight As Double = 0
                    Dim tax As Double = 0
                    Dim total As Double = 0
                    Dim totTF As Double = 0
                    Dim totTG As Double = 0

                    Dim tokens() As String = parts.Split(",")

                    If HasStockLine(rsStkTrans, rsProduct, tokens) Then
                        Dim pSlip As String = NextNumberSeriesDAO("CO", csgnArea, dbLocation, True)

                        For x As Integer = 0 To tokens.Length - 1

                            ' UIDs are parsed with Val. Missing UIDs, or lines whose part isn't in
                            ' Product, are skipped.
                            rsStkTrans.Seek("=", Val(tokens(x)))
                            If rsStkTrans.NoMatch = False Then

                                rsProduct.Seek("=", Trim(rsStkTrans.Fields("Part").Value & ""))
                                If rsProduct.NoMatch = False Then
                                    If EditRec(rsStkTrans) = False Then Throw New System.Exception("Error Edit Stktrans " & PBS.errorMessage)

                                    rsStkTrans.Fields("Trntype").Value = "CO"
                                    ' The back-ordered quantity becomes both ordered and supplied,
                                    ' and BkOrd is cleared.
                                    rsStkTrans.Fields("Ord").Value = Val(rsStkTrans.Fields("BkOrd").Value & "")
                                    rsStkTrans.Fields("Supp").Value = Val(rsStkTrans.Fields("BkOrd").Value & "")
                                    rsStkTrans.Fields("BkOrd").Value = 0
                                    rsStkTrans.Fields("TaxCode").Value = Trim(rsProduct.Fields("TaxCode").Value & "")
                                    ' stockedOnly caps Supp at the area's stock, or at the
                                    ' product's stock when no area is given, and treats anything
                                    ' below 0.5 as 0. The shortfall goes back to BkOrd. Example:
                                    ' BkOrd 10 with 4 available gives Ord 10, Supp 4, BkOrd 6.
                                    If stockedOnly Then
                                        If csgnArea > "" Then
                                            rsProdCsgn.Seek("=", rsProduct.Fields("Part").Value & "", csgnArea)
                                            If rsProdCsgn.NoMatch = False Then wsAvail = Val(rsProdCsgn.Fields("Instkqty").Value & "") Else wsAvail = 0
                                        Else

                                            wsAvail = Val(rsProduct.Fields("InStkQty").Value & "")
                                        End If

                                        If wsAvail < 0.5 Then wsAvail = 0
                                        If Val(rsStkTrans.Fields("Supp").Value & "") > wsAvail Then
                                            rsStkTrans.Fields("Supp").Value = wsAvail
                                            rsStkTrans.Fields("BkOrd").Value = Val(rsStkTrans.Fields("Ord").Value & "") - Val(rsStkTrans.Fields("Supp").Value & "")
                                        End If
                                    End If

                                    ' Nett uses the full ordered quantity, not the capped supplied
                                    ' one.
                                    rsStkTrans.Fields("Nett").Value = Val(rsStkTrans.Fields("Price").Value & "") * Val(rsStkTrans.Fields("Ord").Value & "")
                                    If pSlip > "" Then rsStkTrans.Fields("Packslip").Value = pSlip

                                    rsStkTrans.Fields("ID").Value = "CO" & Trim(pSlip)
                                    rsStkTrans.Fields("BatchNo").Value = recBatchNumber
                                    If csgnArea > "" Then rsStkTrans.Fields("FromArea").Value = csgnArea
                                    ' Product totals move the full Ord from back-order to
                                    ' customer-order quantity and value. Example: Ord 10 at price
                                    ' 2 adds 20 to CustOrdVal and takes 20 off BkOrdVal.
                                    If EditRec(rsProduct) = False Then Throw New System.Exception("Error Edit Product " & PBS.errorMessage)
                                    rsProduct.Fields("CustOrdQty").Value = Val(rsProduct.Fields("CustOrdQty").Value & "") + Val(rsStkTrans.Fields("Ord").Value & "")
                                    rsProduct.Fields("CustOrdVal").Value = Val(rsProduct.Fields("CustOrdVal").Value & "") + (Val(rsStkTrans.Fields("Ord").Value & "") * Val(rsStkTrans.Fields("Price").Value & ""))
                                    rsProduct.Fields("BkOrdQty").Value = Val(rsProduct.Fields("BkOrdQty").Value & "") - Val(rsStkTrans.Fields("Ord").Value & "")
                                    rsProduct.Fields("BkOrdVal").Value = Val(rsProduct.Fields("BkOrdVal").Value & "") - (Val(rsStkTrans.Fields("Ord").Value & "") * Val(rsStkTrans.Fields("Price").Value & ""))
                                    If UpdateRec(rsProduct) = False Then Throw New System.Exception("Error Update Product " & PBS.errorMessage)

                                    If UpdateRec(rsStkTrans) = False Then Throw New System.Exception("Error Update Stktrans " & PBS.errorMessage)
                                    subtotal = subtotal + (rsStkTrans.Fields("Ord").Value * Val(rsStkTrans.Fields("Price").Value & ""))

                                    Dim taxCode As String = Trim(rsProduct.Fields("TaxCode").Value & "")
                                    ' Any tax code other than G counts as F. Example: nett 100
                                    ' with TaxRateF 15 adds 15 to tax.
                                    If taxCode <> "G" Then taxCode = "F"
                                    Dim taxPerc As Double = 0
                                    If taxCode = "F" Then
                                        totTF = totTF + rsStkTrans.Fields("nett").Value
                                        taxPerc = taxF
                                    End If
                                    If taxCode = "G" Then
                                        totTG = totTG + rsStkTrans.Fields("nett").Value
                                        taxPerc = taxG
                                    End If

                                    tax = tax + (rsStkTrans.Fields("nett").Value * (taxPerc / 100))
                                    ' For a GST-exempt customer, the F total is set to the
                                    ' subtotal so far and G and tax to 0. This is recomputed on
                                    ' every line, so after the loop the values cover the whole
                                    ' slip.
                                    If rsCustomer.Fields("GSTExempt").Value = True Then
                                        totTF = Val(subtotal)
                                        totTG = 0
                                        tax = 0
                                    End If
                                    total = subtotal + tax

                                    ' The order number and salesman of the last processed line are
                                    ' the ones written to the header.
                                    orderNo = Trim(rsStkTrans.Fields("OrderNo").Value & "")
                                    salesmanCode = Trim(rsStkTrans.Fields("SalesMan").Value & "")
                                End If
                            End If
                        Next

                        ' One PbsTrans header is added per slip, with billing fields from the
                        ' customer.
                        If AddNewRec(rsPbsTrans) = False Then Throw New System.Exception("Error AddNew Pbstrans " & PBS.errorMessage)
                        rsPbsTrans.Fields("CustCode").Value = rsCustomer.Fields("CustCode").Value
                        rsPbsTrans.Fields("Billto").Value = rsCustomer.Fields("CustCode").Value

                        rsPbsTrans.Fields("Name").Value = rsCustomer.Fields("Name").Value
                        If Trim(rsCustomer.Fields("Address1").Value & "") > "" Then rsPbsTrans.Fields("Address1").Value = Trim(rsCustomer.Fields("Address1").Value & "")
                        If Trim(rsCustomer.Fields("Address2").Value & "") > "" Then rsPbsTrans.Fields("Address2").Value = Trim(rsCustomer.Fields("Address2").Value & "")
                        If Trim(Left(rsCustomer.Fields("Address3").Value & " " & Trim(rsCustomer.Fields("PCode").Value & ""), rsPbsTrans.Fields("Address3").Size)) > "" Then rsPbsTrans.Fields("Address3").Value = Trim(Left(rsCustomer.Fields("Address3").Value & " " & Trim(rsCustomer.Fields("PCode").Value & ""), rsPbsTrans.Fields("Address3").Size))
                        ' Only a BillTo that sorts above "." is looked up. The Seek moves the
                        ' customer cursor, which is why the order's customer is sought again
                        ' before the delivery address is read.
                        If Trim(rsCustomer.Fields("Billto").Value & "") > "." Then

                            rsCustomer.Seek("=", rsCustomer.Fields("BillTo").Value)
                            If rsCustomer.NoMatch = False Then rsPbsTrans.Fields("Billto").Value = rsCustomer.Fields("CustCode").Value & ""

                        End If

                        rsCustomer.Seek("=", rsPbsTrans.Fields("CustCode").Value)
                        If Trim(rsCustomer.Fields("Name").Value & "") > "" Then rsPbsTrans.Fields("DelNme").Value = rsCustomer.Fields("Name").Value
                        ' The delivery address uses the DelAd fields when DelAd1 is set, and
                        ' otherwise the main address. The third line is joined with the postcode
                        ' and cut to the field's size.
                        If Trim(rsCustomer.Fields("DelAd1").Value & "") > "" Then
                            If Trim(rsCustomer.Fields("delAd1").Value & "") > "" Then rsPbsTrans.Fields("Delad1").Value = Trim(rsCustomer.Fields("delAd1").Value & "")
                            If Trim(rsCustomer.Fields("delAd2").Value & "") > "" Then rsPbsTrans.Fields("Delad2").Value = Trim(rsCustomer.Fields("delAd2").Value & "")
                            If Trim(Left(rsCustomer.Fields("delAd3").Value & " " & Trim(rsCustomer.Fields("DelPCode").Value & ""), rsPbsTrans.Fields("delAd3").Size)) > "" Then rsPbsTrans.Fields("DelAd3").Value = Trim(Left(rsCustomer.Fields("delAd3").Value & " " & Trim(rsCustomer.Fields("DelPCode").Value & ""), rsPbsTrans.Fields("delAd3").Size))
                        Else
                            If Trim(rsCustomer.Fields("Address1").Value & "") > "" Then rsPbsTrans.Fields("Delad1").Value = Trim(rsCustomer.Fields("Address1").Value & "")
                            If Trim(rsCustomer.Fields("Address2").Value & "") > "" Then rsPbsTrans.Fields("Delad2").Value = Trim(rsCustomer.Fields("Address2").Value & "")
                            If Trim(Left(rsCustomer.Fields("Address3").Value & " " & Trim(rsCustomer.Fields("PCode").Value & ""), rsPbsTrans.Fields("Address3").Size)) > "" Then _
                                    rsPbsTrans.Fields("DelAd3").Value = Trim(Left(rsCustomer.Fields("Address3").Value & " " & Trim(rsCustomer.Fields("PCode").Value & ""), rsPbsTrans.Fields("Address3").Size))

                        End If

                        rsPbsTrans.Fields("ID").Value = "CO" & Trim(pSlip)
                        rsPbsTrans.Fields("BatchNo").Value = recBatchNumber

                        If orderNo > "" Then rsPbsTrans.Fields("Orderno").Value = orderNo
                        If pSlip > "" Then rsPbsTrans.Fields("Packslip").Value = pSlip
                        If salesmanCode > "" Then rsPbsTrans.Fields("Salesman").Value = salesmanCode
                        rsPbsTrans.Fields("TrnType").Value = "CO"

                        ' SalesTax and GST both get the same tax, freight is 0, and the whole
                        ' total is left unpaid.
                        rsPbsTrans.Fields("Subtotal").Value = subtotal
                        rsPbsTrans.Fields("SalesTax").Value = tax
                        rsPbsTrans.Fields("GST").Value = tax
                        rsPbsTrans.Fields("Freight").Value = freight
                        rsPbsTrans.Fields("Total").Value = total

                        rsPbsTrans.Fields("Date").Value = orderDate
                        rsPbsTrans.Fields("DueDate").Value = orderDate
                        rsPbsTrans.Fields("Profit").Value = 0
                        rsPbsTrans.Fields("TaxA").Value = 0
                        rsPbsTrans.Fields("TaxB").Value = 0
                        rsPbsTrans.Fields("TaxC").Value = 0
                        rsPbsTrans.Fields("TaxD").Value = 0
                        rsPbsTrans.Fields("TaxE").Value = 0

                        rsPbsTrans.Fields("TaxF").Value = totTF
                        rsPbsTrans.Fields("TaxG").Value = totTG
                        rsPbsTrans.Fields("Unpaid").Value = total
                        rsPbsTrans.Fields("Paid").Value = 0
                        rsPbsTrans.Fields("EnteredFrom").Value = "BC"
                        rsPbsTrans.Fields("PBSTime").Value = Now
                        rsPbsTrans.Fields("Source").Value = "v12"
                        If Trim(csgnArea) > "" Then rsPbsTrans.Fields("Area").Value = csgnArea

                        If UpdateRec(rsPbsTrans) = False Then Throw New System.Exception("Error Update Pbstrans " & PBS.errorMessage)
                        ' Slip numbers build up comma-separated, so two slips give something like
                        ' "101,102".
                        If retStr > "" Then retStr = retStr & ","
                        retStr = retStr & Trim(Str(pSlip))

                    End If

                End If
            Next

            rsStkTrans.Close()
            rsCustomer.Close()
            rsProduct.Close()
            rsProdCsgn.Close()
            rsPbsTrans.Close()

            db1.Close()
            db2.Close()
            Return retStr

        Catch ex As System.Exception
            ' Each database is closed with closeDB, db2 first. The partial slip list is kept, so a
            ' failure returns something like "101,!message", or ",!message" when no slip was
            ' written.
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(db2)
            closeDB(db1)
            Return retStr + ",!" + ex.Message
        End Try

    End Function
#End Region

End Class
