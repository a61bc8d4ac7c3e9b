' Reads an exported order file of quoted, comma-separated lines and loads it into the control's
' order tables. The header goes into row 0 of PbstransDT, each item becomes a row in StktransDT,
' and one consignee row goes into each of postalDT_AP and postalDT_FW. Each data line is turned
' into a '|'-delimited field array and checked against the date cutoff and existing orders, and
' the customer is resolved once from the first line. Each line overwrites the header fields while
' item values add up in Total; GST, freight and rounding are applied once after the file is read.
' Failures are reported by setting PbstransDT.TableName to a text starting with '!'.
Option Compare Text
Imports System
Imports System.Data
Imports System.IO
Imports System.IO.MemoryStream
Imports System.IO.Directory
Imports System.IO.StreamWriter
Imports System.IO.StreamReader
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports GemBox
Imports GemBox.Spreadsheet
Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Expects PbstransDT to already hold a header row at index 0; nothing is cleared here, so
    ''' stock and postal rows are added to whatever those tables already hold.
    ''' </summary>
    Public Sub import4WDOrder(OrderFilename)
        Dim orddtls, inl() As String

        Dim CustCode As String = ""
        Dim CustCodeFound = False
        Dim Addr1 = "", Addr2 = "", Addr3 = ""
        Dim City = "", State = "", Country = "", Pcode = "", SearchCntry = "", EmailAddress = "", Phone = "", lockNey = "", Mobile = "", OrderID = ""
        Dim payRef As String
        Dim orderdate_From_Payment As String = ""
        Dim ExemptStkCode As String = "Gift Voucher"
        Dim YourStreamReader As StreamReader = Nothing
        Try  ' ***** ERROR TRAPPER *********************************
            ' FileShare.ReadWrite lets the file be read while another process still has it open
            ' for writing.
            YourStreamReader = New StreamReader(New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Dim line, colHdgs, codeName, colHdgs2, codeName2 As String
            Dim CustChecked As Boolean
            line = "" : lockNey = ""
            CustChecked = False
            Dim rw As DataRow
            ' commas holds quote, comma, quote, the boundary between two quoted fields.
            Dim commas As String = """,""".ToString
            ' custRange is a string holding "True" or "False"; the Boolean tests and the
            ' comparison with False below rely on VB converting it, and "True" makes the order tax
            ' exempt.
            Dim custRange As String = "False"
            Dim chkCustCodeSuccess As String = ""
            Dim gst As Boolean

            While YourStreamReader.Peek >= 0
                ' Uppercasing first means the heading test and the keyword tests below work on
                ' uppercase text.
                line = UCase(YourStreamReader.ReadLine)

                ' Any '|' already in the data becomes a space, so the only '|' characters left are
                ' the separators inserted below.
                line = line.Replace("|", " ")
                ' An empty brace field ,{}, becomes ,"", so it is treated as an empty quoted field
                ' and the column count is kept.
                line = line.Replace(",{},", ",""""" + ",")

                ' Example: "A","B","C" becomes "A|B|C" here, and A|B|C once the next line strips
                ' the remaining quotes.
                line = line.Replace(commas, "|") 'replace "," with |... temp
                line = line.Replace("""", "")         'strip out the "" marks

                colHdgs = "ORDERID,ADDRESS1,ADDRESS2"
                codeName = "ORDERID|ADDRESS1|ADDRESS2"

                ' Skips blank lines, since a Nothing string compares as empty, and skips the
                ' column heading line in either its raw or its converted form.
                If line > Nothing And InStr(UCase(line), colHdgs, CompareMethod.Text) = 0 And InStr(UCase(line), codeName, CompareMethod.Text) = 0 Then
                    ' ************************* Start of Order
                    line = line.Replace(",", "")   ' **** TYRO has commas in fields
                    ' Commas were removed just before this, so only '|' splits the fields; fields
                    ' 0 to 24 are read below, hence the 25-field minimum.
                    inl = line.Split("|")
                    If inl.Length < 25 Then
                        ' Exit While only leaves the loop, so the totals code after it still runs
                        ' on row 0.
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If
                    ' ********************************* check Date Range
                    If IsDate(Trim(inl(9) & "")) Then ' payment date
                        ' Rebuilds the field as day/month/year from characters 9-10, 6-7 and 1-4,
                        ' assuming a year-first layout; a value that does not fit fails the next
                        ' IsDate and no cutoff is applied.
                        orderdate_From_Payment = "" : orderdate_From_Payment = Mid(inl(9), 9, 2) + "/" : orderdate_From_Payment = orderdate_From_Payment + Mid(inl(9), 6, 2) + "/" : orderdate_From_Payment = orderdate_From_Payment + Mid(inl(9), 1, 4)
                        If IsDate(orderdate_From_Payment) = True Then
                            ' An order paid on or before the chosen date stops the whole import,
                            ' not just that line.
                            If CDate(orderdate_From_Payment) <= Me.dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If

                    ' *********************************
                    OrderID = Trim(inl(0) & "")
                    ' ********************************* CHECK TO see If Order already Exists
                    If CheckIfOrderExists(OrderID) = True Then
                        ' Any line whose order number already exists stops the import.
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If
                    ' *********************************
                    Addr1 = Trim(Mid(inl(1), 1, 80) & "")
                    Addr2 = Trim(Mid(inl(2), 1, 80) & "")
                    Addr3 = Trim(Mid(inl(3), 1, 80) & "")
                    State = Trim(Mid(inl(4), 1, 80) & "")
                    Pcode = Trim(Mid(inl(5), 1, 80) & "")
                    Country = Trim(Mid(inl(6), 1, 80) & "")
                    ' SearchCntry keeps the full country text for the countryCode lookups, while
                    ' Country holds the AbvCity form used in addresses and in the AUS test.
                    SearchCntry = Country : Country = AbvCity(Country)
                    ' The customer is resolved only from the first data line; later lines reuse
                    ' CustCode.
                    If Not CustChecked Then
                        Dim lUcase = UCase(Country).Replace("(", "").Replace(")", "")
                        ' Parentheses are stripped so "(AU)" also matches; any other country makes
                        ' the order tax exempt.
                        If lUcase <> "AUS" And lUcase <> "AU" Then     'change gst to yes if country not AUS
                            custRange = "True"
                        End If
                        ' A reply from CheckCustomerExists that begins with '!' is an error text.
                        CustCode = CheckCustomerExists(inl, custRange) : CustChecked = True
                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox("Error checking CustCode: " + CustCode)
                            PbstransDT.TableName = CustCode
                            ' Return inside the Try still runs Finally, which closes the reader.
                            Return
                        Else
                            If NetObj.fnTrue(custRange) Then ' cust code tax Exempt
                            Else
                                ' For a domestic customer whose GST status is True, custRange also
                                ' becomes True, so the totals below take the same path as an
                                ' overseas order.
                                gst = getGSTStatus(CustCode)
                                If gst = True Then ' cust code is gst
                                    custRange = True
                                End If
                            End If
                        End If
                    End If

                    ' *********************************
                    If CustCodeFound = False Then
                        ' The consignee rows are written once per file, from the first data line.
                        rw = postalDT_AP.NewRow
                        Dim custCode_Key = CustCode
                        ' When chkCustCode is ticked, the order number replaces the customer code
                        ' as the key in both postal tables.
                        If chkCustCode.Checked Then custCode_Key = OrderID
                        rw("merchantCnsgneeCode") = custCode_Key
                        rw("cnsgneeName") = UCase(Trim(inl(8) & ""))    ' BuyerUserName
                        rw("cnsgneeBusName") = "" ' Company
                        rw("cnsgneeAddrLine1") = UCase(Addr1)
                        rw("cnsgneeAddrLine2") = UCase(Addr2)
                        rw("cnsgneeAddrLine3") = ""
                        rw("cnsgneeAddrLine4") = ""
                        rw("cnsgneeSuburb") = UCase(Addr3)
                        rw("cnsgneeStateCode") = AbvCity(State)
                        rw("cnsgneePcode") = UCase(Pcode)
                        rw("cnsgneeCntryCode") = UCase(countryCode(SearchCntry))
                        rw("cnsgneeFaxNbr") = ""
                        rw("cnsgneePhoneNbr") = Trim(inl(23) & "")      '"UserPhone / Mobile"
                        rw("cnsgneeMobile") = ""
                        rw("cnsgneeEmail") = LCase(Trim(inl(14) & ""))
                        rw("cnsgneeDelivyInstrn") = Trim(inl(22) & "")
                        rw("cnsgneeCmnts") = ""
                        postalDT_AP.Rows.Add(rw)

                        rw = postalDT_FW.NewRow
                        rw("Account_Number") = custCode_Key
                        rw("Company_Name") = "" ' Company
                        rw("Contact_Name") = UCase(Trim(inl(8) & ""))
                        rw("Address_1") = UCase(Addr1)
                        rw("Address_2") = UCase(Addr2)
                        rw("Suburb") = UCase(Addr3)
                        rw("City N/A") = AbvCity(State)
                        rw("Phone") = ""
                        rw("Mobile") = Trim(inl(23) & "")    ' Phone here has spaces, use "Mobile" in this instance
                        rw("Email_Address") = UCase(Pcode)
                        rw("Special_Instructions_1") = UCase(countryCode(SearchCntry))
                        rw("Special_Instructions_2") = ""
                        rw("Special_Instructions_3") = ""
                        postalDT_FW.Rows.Add(rw)

                        CustCodeFound = True
                    End If
                    ' *********************************
                    rw = PbstransDT.Rows(0)
                    ' Each data line overwrites these header fields, so the last line's values
                    ' remain, except Total, which adds up item values.
                    rw("UID") = 0
                    rw("CustCode") = CustCode
                    rw("BillTo") = CustCode
                    rw("Name") = Trim(Mid(inl(8), 1, 40) & "")    ' Company // "BuyerUserName"
                    ' StrConv mode 3 is proper case, which turns the uppercased text into
                    ' capitalised words.
                    rw("Address1") = Trim(StrConv(Addr1, 3) & "")
                    rw("Address2") = Trim(StrConv(Addr2 + " " + Addr3, 3) & "")
                    rw("Address3") = Trim(AbvCity(State) + " " + Pcode + " " + Country) & "" ' State, PostalCode, Country
                    ' Example: a 50-character Addr2 and a 40-character Addr3 give 91 characters,
                    ' so Address2 keeps Addr2 alone and the suburb moves to the front of Address3.
                    If Len(rw("Address2")) > 80 And Len(rw("Address3")) < 80 Then
                        rw("Address2") = StrConv(Addr2, 3)
                        rw("Address3") = StrConv(Addr3, 3) + " " + AbvCity(State) + " " + Pcode + " " + Country
                    End If
                    ' Both lines are cut to 80 characters whatever the step above did.
                    If Len(rw("Address2")) > 80 Then rw("Address2") = Mid(rw("Address2"), 1, 80)
                    If Len(rw("Address3")) > 80 Then rw("Address3") = Mid(rw("Address3"), 1, 80)
                    rw("DelName") = rw("Name")
                    rw("DelAd1") = rw("Address1")
                    rw("DelAd2") = rw("Address2")
                    rw("DelAd3") = rw("Address3")
                    rw("OrderNo") = Trim(Mid(inl(0), 1, 40) & "")
                    ' The order and due dates are the import day, not the payment date from the
                    ' file.
                    rw("Date") = Format(Now.Date, "dd/MM/yyyy")
                    rw("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    rw("Reference") = "pbs2web"
                    rw("SalesMan") = "EBAY"
                    Dim transac_date As String = Trim(inl(19) & "")
                    ' Keeps the first 10 characters, the date part of a longer timestamp.
                    If transac_date.Length > 10 Then transac_date = Trim(Mid(inl(19) & "", 1, 10) & "")
                    Dim estdelivery_date As String = Trim(inl(24) & "")
                    Dim buyermsg As String = ""
                    ' Literal \n sequences in the buyer note become line breaks; "\N" is also
                    ' handled because the line was uppercased.
                    If Trim(inl(22) & "") > "" Then buyermsg = vbNewLine + "  |  MSG from Buyer: " + Trim(inl(22).Replace("\n", vbNewLine).Replace("\N", vbNewLine) & "")
                    rw("Message") = "Est Delivery: " + estdelivery_date + " | Trans Created: " + transac_date + " | Buyer ID: " + Trim(inl(7) & "") + " | Payment: " + Trim(Mid(inl(20), 1, 10) & "") + buyermsg
                    ' Val reads a leading number and gives 0 for a blank field.
                    rw("Freight") = Val(inl(17) & "")
                    rw("Status") = "F" ' As sales order
                    rw("UserID") = "pbs2web"
                    rw("PmtMethod") = Trim(Mid(inl(20), 1, 10) & "")

                    rw("Courier") = Trim(Mid(inl(21), 1, 20) & "")
                    rw("EDIPartnerAdd") = Trim(inl(7) & "")

                    Dim payMthd As String = UCase(xtrim(inl(20))) ' Txtmethod : Sales Flag 9 EXCEPTION payType
                    ' Codes are mapped only when the invoice transaction type is shown and chosen;
                    ' otherwise PmtMethod keeps the first 10 characters of the raw text.
                    If Me.pnlTransType.Visible And Me.radInvoice.Checked Then
                        ' Each match overwrites the earlier ones, so the last matching keyword
                        ' wins; for example, a text containing both VISA and MASTERCARD ends as 4.
                        If InStr(payMthd, "PAYPAL", vbTextCompare) > 0 Then payMthd = 6
                        If InStr(payMthd, "WIRETRANSFER", vbTextCompare) > 0 Then payMthd = 7
                        If InStr(payMthd, "PAYONPICKUP", vbTextCompare) > 0 Then payMthd = 6
                        If InStr(payMthd, "VISA", vbTextCompare) > 0 Then payMthd = 5
                        If InStr(payMthd, "MASTERCARD", vbTextCompare) > 0 Then payMthd = 4
                        If InStr(payMthd, "PAYNOW", vbTextCompare) > 0 Then payMthd = 6
                        If InStr(payMthd, "UNKNOWN", vbTextCompare) > 0 Then payMthd = 6
                        If InStr(payMthd, "OTHER", vbTextCompare) > 0 Then payMthd = 6
                        If InStr(payMthd, "EFTPOS", vbTextCompare) > 0 Then payMthd = 2
                        If InStr(payMthd, "CASH", vbTextCompare) > 0 Then payMthd = 1
                        If InStr(payMthd, "MONEYXFER", vbTextCompare) > 0 Then payMthd = 7
                        ' Text still longer than one character matched no keyword and falls back
                        ' to 9, as does an empty method.
                        If Len(Trim(payMthd)) > 1 Or payMthd = "" Then payMthd = 9
                        ' Account customers get 9 whatever the method text.
                        If Me.chkAccount.Checked Then payMthd = 9
                        rw("PmtMethod") = payMthd
                    End If
                    ' *********************************
                    Dim ItemName As String = Trim(inl(11) & "")
                    ' A line without an item code adds no stock line and nothing to Total.
                    If ItemName <> "" Then
                        Dim rw2 As DataRow
                        rw2 = StktransDT.NewRow
                        rw2("UID") = 0
                        rw2("Lne") = 1
                        rw2("Part") = Trim(inl(11) & "")
                        rw2("RefPart") = Trim(inl(11) & "")
                        rw2("Description") = Trim(Mid(inl(12), 1, 200) & "")
                        rw2("Status") = "F"
                        rw2("Ord") = Val(inl(13) & "")
                        ' Supplied equals ordered and back order is 0, so the whole quantity
                        ' counts as filled.
                        rw2("Supp") = Val(inl(13) & "") ' Voucher Qty
                        rw2("B/O") = 0
                        rw2("RefPrice") = Val(inl(16) & "")       ' *****  ITEM PRICE   *****
                        rw2("Disc") = "0"
                        rw2("Price") = Val(inl(16) & "")       ' *****  ITEM PRICE  *********
                        ' A blank price or quantity counts as 0. Example: price 12.50, qty 2 gives 25.
                        rw2("Nett") = Val(inl(16) & "") * Val(inl(13) & "") ' ****** PRICE * QTY *******
                        rw2("StoreID") = Trim(Mid(inl(10), 1, 10) & "")
                        ' Total on the header row is the running sum of item nett values, before
                        ' GST and freight.
                        rw("Total") = Val(rw("Total") & "") + Val(rw2("Nett") & "")     ' ******** ITEMS TOTAL *****
                        StktransDT.Rows.Add(rw2)
                    End If

                End If
            End While
            YourStreamReader.Close()

            ' Totals are computed even when the loop stopped early on a format, date or
            ' existing-order check.
            rw = PbstransDT.Rows(0)
            If gstInc Then
                ' GST-inclusive prices have the tenth backed out; for example, Total 110 gives
                ' Subtotal 100 and gst 10.
                rw("Subtotal") = Val(rw("Total") & "") / 1.1 ' *************** gstDiv ********* '
                rw("gst") = Val(rw("Total") & "") - Val(rw("Subtotal") & "")
            ElseIf custRange = False Then
                ' Prices exclude GST. Example: Total 100 gives Subtotal 100, gst 10 and Total 110.
                rw("Subtotal") = Val(rw("Total") & "")
                rw("Total") = Val(rw("Subtotal") & "") * 1.1
                rw("gst") = Val(rw("Total") & "") - Val(rw("Subtotal") & "")
            End If
            ' This runs after the branches above, so when gstInc is also set, Subtotal becomes the
            ' full Total.
            If custRange Then
                rw("Subtotal") = Val(rw("Total") & "")
                rw("gst") = 0
                rw("Taxnumber") = "EXEMPT"
            End If

            If Val(rw("freight") & "") > 0.0 Then
                Dim fov As Double = 0.0

                If custRange = False Then
                    If FreightGstInc = True Then ' **** if Freight Cost INC GST
                        ' fov is the GST inside a GST-inclusive freight; for example, freight 11
                        ' gives fov 1, gst rises by 1 and Total by 11.
                        fov = (Val(rw("freight") & "")) - (Val(rw("freight") & "") / 1.1)    ' **** calc GST value
                        rw("gst") = Val(rw("gst") & "") + fov                                   ' **** add FrtGST to order_GST
                        rw("Total") = Val(rw("Total") & "") + Val(rw("freight") & "")          ' **** 
                    Else
                        ' Freight that excludes GST is added to Total with no GST added.
                        rw("Total") = Val(rw("Total") & "") + Val(rw("freight") & "") ' **** if Freight Cost Excl GST = Total
                    End If
                Else
                    rw("Total") = Val(rw("Total") & "") + Val(rw("freight") & "") ' **** if Cust Exempt, all is Nett
                End If
            End If
            If custRange Then
                ' Repeated after the freight step so an exempt order carries no GST.
                rw("gst") = 0 ' **** if Cust Exempt, no GST values
            End If

            ' Rounding happens once at the end, so the intermediate sums keep full precision.
            rw("Total") = Math.Round(Val(rw("Total") & ""), 2)
            rw("Subtotal") = Math.Round(Val(rw("Subtotal") & ""), 2)
            rw("GST") = Math.Round(Val(rw("GST") & ""), 2)
            rw("Freight") = Math.Round(Val(rw("Freight") & ""), 2)

        Catch ex As Exception
            ' Any exception, such as an empty PbstransDT with no row 0, is shown and marked as a
            ' format error.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect" ' chk for !Format Incorrect
            Exit Sub
        Finally
            ' Closes the reader on every exit path, including the early Return.
            If YourStreamReader IsNot Nothing Then YourStreamReader.Close()
        End Try
    End Sub


End Class
