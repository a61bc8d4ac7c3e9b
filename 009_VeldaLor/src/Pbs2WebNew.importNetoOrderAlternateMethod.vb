' Imports a marketplace order export into the form's pending transaction tables. It reads a
' pipe-delimited file of 26 fields per line and skips blank lines and the column header. The first
' data line resolves the customer and GST status and fills one consignee row each in postalDT_AP
' and postalDT_FW. Every line rewrites the single header row in PbstransDT and may add stock lines
' to StktransDT. Totals are calculated at the end, and failures are reported by setting
' PbstransDT.TableName to text that starts with "!".
Option Compare Text
Option Explicit On
Imports BarcodeLib
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports PeachCN = PeachOnlineServer.CNnote
Imports System.Web.Services.Protocols
Imports PeachOnlineServer
Imports System.Drawing
Imports GemBox.Spreadsheet
Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

#Region "Import NewNeto Order from csv Order File"


    ''' <summary>
    ''' OrderFilename is passed as Object and converted with CStr, so any value whose text is a path
    ''' works; a missing file raises inside the Try and ends up as "!Format Incorrect".
    ''' </summary>
    Public Sub importNetoOrderAlternateMethod(ByVal OrderFilename As Object)
        Dim FormComplete As Boolean
        FormComplete = False
        Dim NewCustCode As String
        Dim sFileData As FileStream = Nothing
        Dim stringLine() As String
        Dim stringLineM As String
        Try
            ' FileShare.ReadWrite lets the file be read while another process still has it open
            ' for writing.
            sFileData = New FileStream(CStr(OrderFilename), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' Filestream goes into the streamreader
            Dim sr = New StreamReader(sFileData)
            stringLineM = ""
            NewCustCode = ""
            ' GotVisibleGST and FormComplete make the customer lookup and the consignee rows
            ' happen once per file, on the first data line only.
            Dim GotVisibleGST As Boolean = False
            Dim GSTStatus As String = "False"
            While sr.Peek >= 0
                ' Each line is uppercased before splitting, so every field below, names and
                ' addresses included, arrives in capitals unless lowercased again.
                stringLineM = UCase(sr.ReadLine)
                Dim headerLine As String
                Dim Address1, Suburb, Address2, City, Postcode, DelName As String
                Dim OrderNo, Message As String
                Dim Description As String
                Dim FreightVal As Double
                headerLine = "ORDER ID|SHIP FIRST NAME|SHIP LAST NAME"
                ' Under Option Compare Text, comparing with Nothing treats it as an empty string,
                ' so this drops empty lines as well as the header line, wherever they appear.
                If stringLineM > Nothing And InStr(UCase(stringLineM), headerLine) = 0 Then
                    stringLine = stringLineM.Split(CChar("|"))
                    ' A line with any other field count stops the loop, but the lines read before
                    ' it stay in the tables, and totals are still calculated after the loop.
                    If stringLine.Length <> 26 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    Else
                        Address1 = Trim(Mid$(stringLine(4), 1, 40) & "")
                        Address2 = Trim(Mid$(stringLine(5), 1, 40) & "")
                        Suburb = Trim(Mid$(stringLine(6), 1, 40) & "")
                        City = Trim(Mid$(stringLine(7), 1, 40) & "")
                        Postcode = Trim(Mid$(stringLine(8), 1, 40) & "")
                        Dim state As String = Trim(Mid$(stringLine(9), 1, 40) & "")
                        Dim stateCheck As String = state
                        state = AbvCity(state)
                        ' The delivery name is first name plus last name, cut to 40 characters; a
                        ' non-blank field 3 replaces it, e.g. "JO|SMITH|ACME PTY" gives "ACME
                        ' PTY".
                        DelName = Trim(Mid$(stringLine(1) & " " & stringLine(2), 1, 40) & "")
                        If Trim(stringLine(3)) > "" Then
                            DelName = Trim(Mid$(stringLine(3), 1, 40) & "")
                        End If
                        OrderNo = Trim(stringLine(0) & "")
                        Dim CustCode As String
                        ' A duplicate order number ends reading here, before anything from this
                        ' line is written.
                        If CheckIfOrderExists(OrderNo) Then
                            PbstransDT.TableName = "!Order Exists"
                            Exit While
                        End If

                        If Not GotVisibleGST Then
                            ' GST is set to "True" only when the state, as returned by AbvCity, is
                            ' not "(AUS)"; this value is also passed to the customer lookup.
                            If UCase(state) <> "(AUS)" Then GSTStatus = "True"
                            NewCustCode = CheckCustomerExistsNetoMethod(stringLine, GSTStatus)
                            GotVisibleGST = True
                            ' A lookup result starting with "!" is an error text. Exit Sub skips
                            ' CalcPbstransTotals, while Finally still closes the file stream.
                            If Mid(NewCustCode, 1, 1) = "!" Then
                                MsgBox(NewCustCode)
                                PbstransDT.TableName = NewCustCode
                                Exit Sub
                            End If
                            ' When the address alone did not set GST, the stored setting of the
                            ' customer can still turn it on.
                            If Not NetObj.fnTrue(GSTStatus) Then
                                Dim otaGST As Boolean
                                otaGST = getGSTStatus(NewCustCode)
                                If otaGST = True Then GSTStatus = CStr(True)
                            End If

                        End If

                        If Not FormComplete Then
                            Dim drOrder As DataRow = postalDT_AP.NewRow
                            CustCode = NewCustCode
                            ' With chkCustCode ticked, the order number becomes the consignee code
                            ' in both postal tables, while PbstransDT keeps the resolved customer
                            ' code.
                            If chkCustCode.Checked = True Then CustCode = OrderNo
                            drOrder("merchantCnsgneeCode") = CustCode
                            ' Commas are removed from names, addresses, phone and email, and line
                            ' breaks from descriptions.
                            drOrder("cnsgneeName") = UCase(Trim(DelName & "")).Replace(",", "")
                            drOrder("cnsgneeBusName") = ""
                            drOrder("cnsgneeAddrLine1") = UCase(Address1).Replace(",", "")
                            drOrder("cnsgneeAddrLine2") = UCase(Address2).Replace(",", "")
                            drOrder("cnsgneeAddrLine3") = ""
                            drOrder("cnsgneeAddrLine4") = ""
                            drOrder("cnsgneeSuburb") = UCase(Suburb)
                            drOrder("cnsgneeStateCode") = AbvCity(City)
                            drOrder("cnsgneePcode") = UCase(Postcode)
                            drOrder("cnsgneeCntryCode") = UCase(countryCode(stateCheck))
                            drOrder("cnsgneeFaxNbr") = ""
                            drOrder("cnsgneePhoneNbr") = LCase(Trim(stringLine(24) & "")).Replace(",", "")
                            drOrder("cnsgneeMobile") = ""
                            drOrder("cnsgneeEmail") = LCase(Trim(stringLine(23) & "")).Replace(",", "")
                            drOrder("cnsgneeDelivyInstrn") = ""
                            drOrder("cnsgneeCmnts") = ""
                            postalDT_AP.Rows.Add(drOrder)
                            drOrder = postalDT_FW.NewRow
                            drOrder("Account_Number") = CustCode
                            drOrder("Company_Name") = UCase(Trim(DelName & "")).Replace(",", "")
                            drOrder("Contact_Name") = ""
                            drOrder("Address_1") = UCase(Address1).Replace(",", "")
                            drOrder("Address_2") = UCase(Address2).Replace(",", "")
                            drOrder("Suburb") = UCase(Suburb)
                            drOrder("City N/A") = UCase(AbvCity(City))
                            drOrder("Postcode") = UCase(Postcode)
                            drOrder("Phone") = stringLine(24)
                            drOrder("Mobile") = ""
                            drOrder("Email_Address") = LCase(stringLine(23))
                            ' Every consignee row in this table asks for a signature on delivery.
                            drOrder("Special_Instructions_1") = "SIGNATURE ON DELIVERY REQUIRED"
                            drOrder("Special_Instructions_2") = ""
                            drOrder("Special_Instructions_3") = ""
                            postalDT_FW.Rows.Add(drOrder)
                            FormComplete = True
                        End If
                        ' "(AUS)" is dropped so domestic addresses end with the postcode only.
                        If UCase(state) = "(AUS)" Then state = ""
                        ' Row 0 must already exist in PbstransDT. Each data line overwrites it, so
                        ' for a multi-line file the header fields come from the last line read.
                        Dim drPbs As DataRow = PbstransDT.Rows(0)
                        drPbs("UID") = 0
                        drPbs("CustCode") = NewCustCode
                        drPbs("BillTo") = NewCustCode
                        drPbs("Name") = DelName

                        drPbs("Address1") = Trim(StrConv(Address1, vbUpperCase) & "")
                        drPbs("Address2") = Trim(StrConv(Address2 & " " & Suburb, vbUpperCase) & "")
                        drPbs("Address3") = Trim(StrConv(AbvCity(City) & " " & Postcode & " " & state, vbUpperCase) & "")


                        ' When Address2 plus suburb is over 40 characters and Address3 has room,
                        ' the suburb moves down a line. Then both lines are cut to 40. For
                        ' example, a 35-character street plus " " plus an 8-character suburb is 44
                        ' characters, so Address2 keeps the street and Address3 starts with the
                        ' suburb.
                        If Len(drPbs("Address2")) > 40 And Len(drPbs("Address3")) < 40 Then
                            drPbs("Address2") = StrConv(Address2, vbUpperCase)
                            drPbs("Address3") = StrConv(Suburb & " " & AbvCity(City) & " " & Postcode & " " & UCase(state), vbUpperCase)
                        End If
                        If Len(drPbs("Address2")) > 40 Then drPbs("Address2") = Mid(CStr(drPbs("Address2")), 1, 40)
                        If Len(drPbs("Address3")) > 40 Then drPbs("Address3") = Mid(CStr(drPbs("Address3")), 1, 40)

                        drPbs("DelName") = drPbs("Name")
                        drPbs("DelAd1") = drPbs("Address1")
                        drPbs("DelAd2") = drPbs("Address2")
                        drPbs("DelAd3") = drPbs("Address3")
                        drPbs("OrderNo") = Trim(Mid$(stringLine(0), 1, 40) & "")
                        ' Dates are stored as text in dd/MMM/yyyy form; the due date comes from
                        ' the dteNetoMan picker, not from the file.
                        drPbs("Date") = Format(Now.Date, "dd/MMM/yyyy")
                        drPbs("DueDate") = Format(dteNetoMan.Value, "dd/MMM/yyyy")
                        drPbs("SalesMan") = UCase(stringLine(18))

                        ' Buyer, creation time, payment method and transaction id are kept
                        ' together in one free-text Message, since the header has no fields of its
                        ' own for them.
                        Message = "BuyerID: " & xtrim(stringLine(22)) & " | Created: " & xtrim(stringLine(20)) & " | PmtMethod: " & xtrim(stringLine(16))
                        Message = Message & " | TransID: " & xtrim(stringLine(21))
                        drPbs("Message") = Message
                        drPbs("SubTotal") = 0
                        ' Val yields 0 for blank or non-numeric text, so a missing freight amount
                        ' becomes 0 rather than an error.
                        FreightVal = Val(stringLine(15) & "")
                        drPbs("Freight") = FreightVal
                        drPbs("GST") = 0
                        drPbs("Total") = 0
                        drPbs("Status") = "F"
                        drPbs("UserID") = "pbs2web"
                        drPbs("Paid") = 0
                        Dim strPayMethod As String
                        ' Only the first 10 characters of the payment method are checked, and they
                        ' are stored as they are unless invoice mode is active.
                        strPayMethod = UCase(xtrim(Mid$(stringLine(16), 1, 10)))
                        ' The checks run in order and a later match replaces an earlier one, e.g.
                        ' text containing both "DIRECT" and "MONEY" ends as "7". Once a code is
                        ' set, it has one character and matches no later keyword.
                        If pnlTransType.Visible = True And radInvoice.Checked = True Then
                            If InStr(strPayMethod, "PAYPAL") > 0 Then
                                strPayMethod = "7"
                            End If
                            If InStr(strPayMethod, "MASTER") > 0 Then
                                strPayMethod = "3"
                            End If
                            If InStr(strPayMethod, "VISA") > 0 Then
                                strPayMethod = "3"
                            End If
                            If InStr(strPayMethod, "AMERICAN") > 0 Then
                                strPayMethod = "6"
                            End If
                            If InStr(strPayMethod, "DIRECT") > 0 Then
                                strPayMethod = "7"
                            End If
                            If InStr(strPayMethod, "MONEY") > 0 Then
                                strPayMethod = "7"
                            End If
                            If InStr(strPayMethod, "CHEQUE") > 0 Then
                                strPayMethod = "8"
                            End If
                            ' Unrecognised text, e.g. "AFTERPAY", is still longer than one
                            ' character and falls back to "3"; a ticked chkAccount then overrides
                            ' any result with "9".
                            If Len(Trim(strPayMethod)) > 1 Or strPayMethod = "" Then strPayMethod = "3"
                            If chkAccount.Checked = True Then strPayMethod = "9"
                        End If
                        drPbs("PmtMethod") = strPayMethod
                        Dim sCarrier As String
                        sCarrier = LCase(xtrim(stringLine(10)))
                        drPbs("Courier") = UCase(sCarrier)
                        ' The lowercased order id is kept as the EDI partner address as well as
                        ' the order number.
                        drPbs("EDIPartnerAdd") = LCase(xtrim(stringLine(0)))
                        ' A line without a part code adds no stock rows but has still rewritten
                        ' the header row above.
                        If xtrim(stringLine(11)) <> "" Then
                            Dim drStk As DataRow = StktransDT.NewRow
                            Description = xtrim(Mid$(stringLine(19), 1, 200))
                            Description = Description.Replace(",", "")
                            Description = Description.Replace(vbLf, " ")
                            Description = Description.Replace(vbCr, " ")

                            drStk("UID") = 0
                            ' Every part row gets line number 1 and the order's first 10
                            ' characters as StoreID, whichever line of the file it came from.
                            drStk("Lne") = 1
                            drStk("Part") = xtrim(stringLine(11))
                            drStk("RefPart") = xtrim(stringLine(11))
                            drStk("Description") = Description
                            drStk("Status") = "F"
                            drStk("Ord") = Val(stringLine(12) & "")
                            drStk("Supp") = Val(stringLine(12) & "")
                            drStk("B/O") = 0
                            Dim RefPrice As Double = Val(stringLine(14) & "")
                            drStk("RefPrice") = RefPrice
                            drStk("Disc") = "0"
                            drStk("Price") = RefPrice
                            ' Nett is quantity supplied times unit price, e.g. quantity "2" and
                            ' price "15.50" give 31.
                            drStk("Nett") = Val(drStk("Supp") & "") * RefPrice
                            drStk("StoreID") = Trim(Mid$(stringLine(0), 1, 10) & "")
                            drStk("Cost") = 0
                            StktransDT.Rows.Add(drStk)
                            ' The description is added as its own row with only the Description
                            ' column set, right after its part row.
                            If xtrim(Description) <> "" Then
                                drStk = StktransDT.NewRow
                                drStk("Description") = xtrim(Mid$(Description, 1, 200))
                                StktransDT.Rows.Add(drStk)
                            End If
                        End If
                    End If
                End If

            End While
            sr.Close()

            ' GSTStatus is passed on so that totals use the GST decision made on the first line.
            CalcPbstransTotals(PbstransDT, StktransDT, GSTStatus)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            ' Any exception, including a missing file or a missing column in the tables, is
            ' reported as a format error after the message box.
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            ' Closing the FileStream here covers early exits; on the normal path the StreamReader
            ' was already closed.
            If sFileData IsNot Nothing Then sFileData.Close()
        End Try
    End Sub

#End Region

End Class
