' Imports eBay order export files and prepares courier consignment files. downloadFTPOrders copies
' order files from an FTP "orders" folder into the local import folder and deletes each remote
' file after saving it. importeBayOrder parses one pipe-delimited file into the shared PbstransDT
' header row, StktransDT item rows and the postalDT_AP and postalDT_FW courier tables. It reports
' failure by renaming PbstransDT.TableName to a message that starts with "!". exportPostalCSV and
' exportFastWaysXLS write the accumulated courier rows out as CSV files under the import folder's
' Exports subfolder, keeping any earlier file under a timestamped name.
Option Compare Text
Option Explicit On

Imports FentaZa.ClassPBSv6
Imports Tyro.Integ

Imports System.Data.SqlClient
Imports System.IO

Imports System.Net
Imports PeachOnlineServer

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' OrderFilename arrives as Object and is cast to a path. The file is read line by line, and
    ''' each data line updates the same header row and may add one item row. On success,
    ''' CalcPbstransTotals runs at the end. On failure, PbstransDT.TableName is set to a "!" message
    ''' so the caller can detect the problem.
    ''' </summary>
    Public Sub importeBayOrder(ByVal OrderFilename As Object)
        ' Ensures only the first data line of the file adds courier address rows, so each file
        ' yields one consignment row per courier table.
        Dim newOrder As Boolean = False
        Dim CustCode As String
        Dim streamReader As StreamReader = Nothing
        Try
            ' we have a ebay order to upload
            Dim readFileStream As New FileStream(CType(OrderFilename, String), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            streamReader = New StreamReader(readFileStream)
            Dim OrderData As String
            Dim SplitOrderData() As String
            ' Limits the customer lookup and GST decision to the first data line; later lines
            ' reuse CustCode and GSTInc.
            Dim flag As Boolean
            Dim GSTInc As String

            OrderData = ""
            CustCode = ""
            flag = False
            ' GST state is carried as the text "True" or "False" and passed on to
            ' CheckCustomerExistseBayMethod and CalcPbstransTotals.
            GSTInc = "False"
            Do While streamReader.Peek >= 0
                ' The whole line is uppercased, so the later "AU $" replacements match regardless
                ' of input case, and emails are lowered again where stored.
                OrderData = UCase(streamReader.ReadLine)

                Dim ColNames As String = "SALES RECORD NUMBER|USER ID|BUYER FULLNAME"

                ' Skips blank lines and the header line, which is recognised by its first three
                ' column names joined with pipes.
                If OrderData > vbNullString And InStr(UCase(OrderData), ColNames, CompareMethod.Text) = 0 Then
                    SplitOrderData = OrderData.Split("|"c)

                    ' check if we have sufficient columns
                    If SplitOrderData.Length < 34 Then
                        ' Field indices up to 27 are read below, so at least 34 fields are
                        ' required. Exit Do stops the whole file, but CalcPbstransTotals still
                        ' runs afterwards.
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit Do
                    End If

                    ' make sure the order is after the selected date
                    If IsDate(xtrim(SplitOrderData(23))) Then
                        ' An order dated on or before dateOnlyAfter ends processing of the file. A
                        ' date field that does not parse is not checked at all.
                        If CType(xtrim(SplitOrderData(23)), Date) <= dateOnlyAfter.Value Then
                            PbstransDT.TableName = "!Before Date Range"
                            Exit Do
                        End If
                    End If

                    ' map fields for home delivery

                    Dim AddrLine1 As String = Trim(Mid(SplitOrderData(5), 1, 40) & "")         ' Address1
                    Dim AddrLine2 As String = Trim(Mid(SplitOrderData(6), 1, 40) & "")         ' Address2
                    Dim AddrSuburb As String = Trim(Mid(SplitOrderData(7), 1, 40) & "")        ' City
                    Dim AddrState As String = Trim(Mid(SplitOrderData(8), 1, 40) & "")         ' State
                    Dim AddrPostcode As String = Trim(Mid(SplitOrderData(9), 1, 40) & "")      ' Zip
                    Dim AddrCountry As String = Trim(Mid(SplitOrderData(10), 1, 40) & "")      ' Country
                    ' The full country text is kept for countryCode, because AddrCountry is
                    ' replaced by its AbvCity form, which is what the "(AUS)" test below compares.
                    Dim AddrCountry_Full As String = AddrCountry
                    AddrCountry = AbvCity(AddrCountry)

                    ' check that our foreign orders don't match already downloaded local orders eg invoice # can be same for both
                    Dim OrderNumber As String = Trim(SplitOrderData(0) & "")      ' Order Number

                    ' A duplicate order number stops the file at this line, so no rows for it are
                    ' added.
                    If (CheckIfOrderExists(OrderNumber)) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit Do
                    End If


                    If (flag = False) Then

                        ' Any order whose abbreviated country is not "(AUS)" is treated as GST
                        ' inclusive before the customer is looked up.
                        If (UCase(AddrCountry) <> "(AUS)") Then
                            GSTInc = "True"
                        End If
                        ' access our customer

                        CustCode = CheckCustomerExistseBayMethod(SplitOrderData, GSTInc)
                        flag = True

                        ' A customer code beginning with "!" is an error message. It is shown,
                        ' stored as the table name, and the method returns without totals; Finally
                        ' still closes the reader.
                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox(CustCode)
                            PbstransDT.TableName = CustCode
                            Return
                        End If

                        ' For domestic orders, a customer flagged for GST still switches GSTInc to
                        ' "True", the text CStr(True) produces.
                        If Not NetObj.fnTrue(GSTInc) Then
                            ' check the gst status of the client
                            Dim GstStat As Boolean = getGSTStatus(CustCode)
                            If GstStat = True Then
                                GSTInc = CStr(True)
                            End If
                        End If

                    End If


                    ' tag onto Australia Post CSV
                    If newOrder = False Then
                        Dim postalDR_AP As DataRow = postalDT_AP.NewRow
                        Dim useCustCode As String = CustCode

                        ' When the checkbox is ticked, courier files carry the eBay order number
                        ' instead of the customer code.
                        If chkCustCode.Checked = True Then
                            useCustCode = OrderNumber
                        End If

                        postalDR_AP("merchantCnsgneeCode") = useCustCode
                        postalDR_AP("cnsgneeName") = UCase(Trim(SplitOrderData(2) & ""))                  ' Customer Name
                        postalDR_AP("cnsgneeBusName") = ""
                        postalDR_AP("cnsgneeAddrLine1") = UCase(AddrLine1)                              ' Address1
                        postalDR_AP("cnsgneeAddrLine2") = UCase(AddrLine2)                              ' Address2
                        postalDR_AP("cnsgneeAddrLine3") = ""
                        postalDR_AP("cnsgneeAddrLine4") = ""
                        postalDR_AP("cnsgneeSuburb") = UCase(AddrSuburb)                                ' City
                        postalDR_AP("cnsgneeStateCode") = AbvCity(AddrState)                                    ' State
                        postalDR_AP("cnsgneePcode") = UCase(AddrPostcode)                               ' Zip
                        postalDR_AP("cnsgneeCntryCode") = UCase(countryCode(AddrCountry_Full))                              ' Country
                        postalDR_AP("cnsgneeFaxNbr") = ""
                        postalDR_AP("cnsgneePhoneNbr") = LCase(Trim(SplitOrderData(3) & ""))         ' Phone
                        postalDR_AP("cnsgneeMobile") = ""
                        postalDR_AP("cnsgneeEmail") = LCase(Trim(SplitOrderData(4) & ""))            ' Email
                        postalDR_AP("cnsgneeDelivyInstrn") = ""
                        postalDR_AP("cnsgneeCmnts") = ""
                        postalDT_AP.Rows.Add(postalDR_AP)

                        ' Shipping Manager

                        Dim postalDR_FW As DataRow = postalDT_FW.NewRow
                        postalDR_FW("Account_Number") = useCustCode
                        postalDR_FW("Company_Name") = ""
                        postalDR_FW("Contact_Name") = UCase(Trim(SplitOrderData(2) & ""))
                        postalDR_FW("Address_1") = UCase(AddrLine1)                              ' Address1
                        postalDR_FW("Address_2") = UCase(AddrLine2)                              ' Address2
                        postalDR_FW("Suburb") = UCase(AddrSuburb)                                ' City
                        postalDR_FW("City N/A") = UCase(AbvCity(AddrState))                        ' State
                        postalDR_FW("Postcode") = UCase(AddrPostcode)                               ' Zip
                        postalDR_FW("Phone") = LCase(Trim(SplitOrderData(3) & ""))         ' Phone
                        postalDR_FW("Mobile") = ""
                        postalDR_FW("Email_Address") = LCase(Trim(SplitOrderData(4) & ""))            ' Email

                        postalDR_FW("Special_Instructions_1") = UCase(countryCode(AddrCountry_Full))                              ' Country
                        postalDR_FW("Special_Instructions_2") = ""
                        postalDR_FW("Special_Instructions_3") = ""
                        postalDT_FW.Rows.Add(postalDR_FW)

                        newOrder = True
                    End If

                    ' The header is written into the existing first row, not a new one, so each
                    ' data line overwrites these fields and the last line's values remain. An
                    ' empty table makes Rows(0) throw, which lands in the Catch as "!Format
                    ' Incorrect".
                    Dim PbstransDR As DataRow = PbstransDT.Rows(0)
                    PbstransDR("UID") = 0
                    PbstransDR("CustCode") = CustCode
                    PbstransDR("BillTo") = CustCode
                    PbstransDR("Name") = Trim(Mid(SplitOrderData(2), 1, 40) & "")              ' Customer Name

                    ' map fields for home delivery
                    PbstransDR("Address1") = Trim(StrConv(AddrLine1, VbStrConv.Uppercase) & "")         ' Address1
                    ' Suburb is appended to Address2, and state, postcode and country are packed
                    ' into Address3, because the header has only three 40-character address
                    ' fields.
                    PbstransDR("Address2") = Trim(StrConv(AddrLine2 & " " & AddrSuburb, VbStrConv.Uppercase) & "")         ' Address2 add suburb to address 2
                    PbstransDR("Address3") = Trim(StrConv(AbvCity(AddrState) & " " & AddrPostcode & " " & AddrCountry, VbStrConv.Uppercase) & "")         ' Address3 add state postcode to address 3

                    ' Rebalances overflow. For example, if Address2 is 45 characters and Address3
                    ' is 20, the suburb moves down into Address3. Both fields are then cut to 40
                    ' characters by the checks that follow.
                    If Len(PbstransDR("Address2")) > 40 And Len(PbstransDR("Address3")) < 40 Then
                        PbstransDR("Address2") = StrConv(AddrLine2, VbStrConv.Uppercase)         ' Address2
                        PbstransDR("Address3") = StrConv(AddrSuburb & " " & AbvCity(AddrState) & " " & AddrPostcode & " " & UCase(AddrCountry), VbStrConv.Uppercase)
                    End If
                    If Len(PbstransDR("Address2")) > 40 Then
                        PbstransDR("Address2") = Mid(PbstransDR("Address2"), 1, 40)
                    End If
                    If Len(PbstransDR("Address3")) > 40 Then
                        PbstransDR("Address3") = Mid(PbstransDR("Address3"), 1, 40)
                    End If

                    PbstransDR("DelName") = PbstransDR("Name")
                    PbstransDR("DelAd1") = PbstransDR("Address1")
                    PbstransDR("DelAd2") = PbstransDR("Address2")
                    PbstransDR("DelAd3") = PbstransDR("Address3")

                    PbstransDR("OrderNo") = Trim(Mid(SplitOrderData(0), 1, 40) & "")          ' Order Number
                    ' Both dates are the import day rather than the eBay sale date.
                    PbstransDR("Date") = Format(Now.Date, "dd/MMM/yyyy")
                    PbstransDR("DueDate") = Format(Now.Date, "dd/MMM/yyyy")
                    PbstransDR("SalesMan") = UCase(cboOrderDef.SelectedItem)          ' Salesman
                    Dim TransID As String = xtrim(SplitOrderData(13))

                    ' When field 13 is blank, field 11 is used as the transaction ID in the
                    ' message.
                    If xtrim(TransID) = "" Then TransID = xtrim(SplitOrderData(11))

                    PbstransDR("Message") = "Paid On: " & xtrim(SplitOrderData(25)) & " | TransID: " & TransID & " | PayPal ID: " & xtrim(SplitOrderData(22)) & " | eBay ID: " & xtrim(SplitOrderData(1))
                    PbstransDR("SubTotal") = 0
                    ' Val yields 0 for empty or non-numeric text. With FreightGstInc set, "AU
                    ' $11.00" becomes 11 and then 11 / 1.1 = 10, so freight is stored excluding
                    ' GST.
                    Dim ShippingCost As Double = Val(SplitOrderData(17).Replace("AU $", "") & "")
                    If FreightGstInc = True Then
                        ShippingCost = Val(CStr(ShippingCost / 1.1) & "")
                    End If

                    PbstransDR("Freight") = ShippingCost
                    ' GST and SubTotal are left at zero here and are filled in by
                    ' CalcPbstransTotals using GSTInc.
                    PbstransDR("GST") = 0 '  balancing amount added below
                    PbstransDR("Total") = Val(SplitOrderData(20).Replace("AU $", "") & "")
                    ' for eBay orders we have funds ready/cleared
                    PbstransDR("Status") = "F"
                    PbstransDR("UserID") = "pbs2web"
                    PbstransDR("Paid") = 0

                    ' Payment method is cut to its first 10 characters.
                    PbstransDR("PmtMethod") = xtrim(Mid(SplitOrderData(21), 1, 10))
                    Dim tempCourier As String = LCase(xtrim(SplitOrderData(27)))
                    ' Shortens the courier name to fit 20 characters. "Australia Post Parcel Post
                    ' Parcel" becomes "australia post parcel", then "aust post parcel", and
                    ' finally "AUST POST PARCEL".
                    tempCourier = tempCourier.Replace("australia post parcel post parcel", "australia post parcel")
                    tempCourier = tempCourier.Replace("australia", "aust")

                    tempCourier = UCase(Mid(tempCourier, 1, 20))
                    PbstransDR("Courier") = tempCourier

                    ' The buyer email is stored lowercase in both fields.
                    PbstransDR("EDIPartnerAdd") = LCase(xtrim(SplitOrderData(4)))
                    PbstransDR("Reference") = LCase(xtrim(SplitOrderData(4)))

                    ' add order items

                    If xtrim(SplitOrderData(12)) <> "" Then
                        ' add item to Stktrans
                        Dim StktransDR As DataRow = StktransDT.NewRow
                        ' A line is only added when field 12 (part) is non-blank. Every item gets
                        ' UID 0 and line number 1.
                        StktransDR("UID") = 0
                        StktransDR("Lne") = 1
                        StktransDR("Part") = xtrim(SplitOrderData(12))
                        StktransDR("RefPart") = xtrim(SplitOrderData(11))       ' added to allow for updating proper part code #
                        StktransDR("Description") = xtrim(Mid(SplitOrderData(14), 1, 200))
                        StktransDR("Status") = "F"
                        ' Field 15 fills both ordered and supplied quantities, with zero
                        ' back-ordered, so the whole quantity is treated as supplied.
                        StktransDR("Ord") = Val(SplitOrderData(15) & "")
                        StktransDR("Supp") = Val(SplitOrderData(15) & "")
                        StktransDR("B/O") = 0
                        Dim Price As Double = Val(SplitOrderData(16).Replace("AU $", "") & "")
                        StktransDR("RefPrice") = Price
                        StktransDR("Disc") = "0"
                        StktransDR("Price") = Price

                        ' this gets updated later - but otherwise causes error
                        StktransDR("Nett") = 0
                        ' trick to save the transaction id for importing into Peach so we don't overwrite PBS invoices with truncated ebay id
                        StktransDR("StoreID") = Trim(Mid(SplitOrderData(0), 1, 10) & "")    ' tweak to use storeID field in Stktrans to cut down conflict risk

                        StktransDT.Rows.Add(StktransDR)
                    End If
                End If

            Loop
            streamReader.Close()
            ' Totals are calculated from the rows gathered so far, including when the loop ended
            ' early through Exit Do.
            CalcPbstransTotals(PbstransDT, StktransDT, GSTInc)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            ' Any exception, such as a failed open, a bad cast or a missing column, is reported
            ' the same way as a short line.
            PbstransDT.TableName = "!Format Incorrect"
            Return
        Finally
            ' Runs on every exit path, including the early Return. Closing a StreamReader a second
            ' time after the earlier Close is permitted by .NET.
            If streamReader IsNot Nothing Then streamReader.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Writes postalDT_AP to Exports\eParcel.csv under the import folder. The header row uses the
    ''' same column names assigned in importeBayOrder.
    ''' </summary>
    Public Sub exportPostalCSV()
        checkExportDirectories(Trim(txtOrderImportLocation.Text) & "\Exports")
        Dim NewCsvFile As String = Trim(txtOrderImportLocation.Text) & "\Exports\eParcel.csv"
        ' rename existing file
        If IO.File.Exists(NewCsvFile) Then
            ' Now.Ticks gives the previous export a distinct name, so repeated exports do not
            ' overwrite each other.
            Dim newFilename As String = NewCsvFile.Replace("\eParcel.csv", "\eParcel_" & Now.Ticks & ".csv")
            IO.File.Move(NewCsvFile, newFilename)
        End If

        ' The new file is created before checking for rows, so an empty table still leaves an
        ' empty eParcel.csv.
        Dim readFileStream As New FileStream(NewCsvFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim streamReader As New StreamWriter(readFileStream)

        Dim CurrRow As Integer
        Dim newRow As String

        Try

            If postalDT_AP.Rows.Count > 0 Then
                CurrRow = 0

                For CurrRow = 0 To postalDT_AP.Rows.Count - 1
                    newRow = ""

                    ' tag column headings if its first loop
                    If CurrRow = 0 Then
                        ' The header is emitted only on the first pass, just before the first data
                        ' row.
                        newRow = "merchantCnsgneeCode,cnsgneeName,cnsgneeBusName,cnsgneeAddrLine1,cnsgneeAddrLine2,cnsgneeAddrLine3,"
                        newRow &= "cnsgneeAddrLine4,cnsgneeSuburb,cnsgneeStateCode,cnsgneePcode,cnsgneeCntryCode,cnsgneeFaxNbr,cnsgneePhoneNbr,"
                        newRow &= "cnsgneeMobile,cnsgneeEmail,cnsgneeDelivyInstrn,cnsgneeCmnts"
                        streamReader.WriteLine(newRow)
                    End If

                    newRow = convDataRowToString(postalDT_AP.Rows(CurrRow), ",")
                    ' Drops the last character of the converted row before writing. An empty
                    ' result would make the length -1, and Mid would throw, which the Catch
                    ' reports.
                    newRow = Mid(newRow, 1, newRow.Length - 1)

                    streamReader.WriteLine(newRow)
                Next
                txtOrderStatus.AppendText(">>> Created Australia Post CSV: " & NewCsvFile & vbNewLine)
                Application.DoEvents()
            End If
        Catch ex As Exception
            MsgBox("Error Exporting Aust Post CSV: " & ex.Message, MsgBoxStyle.Critical)
        End Try
        ' Closing outside the Try flushes whatever was written, even after an error.
        streamReader.Close()
    End Sub

    ''' <summary>
    ''' Despite the name, writes postalDT_FW as plain CSV to Exports\FastWays.csv, rotating any
    ''' previous file the same way as exportPostalCSV.
    ''' </summary>
    Public Sub exportFastWaysXLS()
        checkExportDirectories(Trim(txtOrderImportLocation.Text) & "\Exports")
        Dim NewCsvFile As String = Trim(txtOrderImportLocation.Text) & "\Exports\FastWays.csv"
        ' rename existing file

        If IO.File.Exists(NewCsvFile) Then
            Dim newFilename As String = NewCsvFile.Replace("\FastWays.csv", "\FastWays_" & Now.Ticks & ".csv")
            IO.File.Move(NewCsvFile, newFilename)
        End If

        Dim readFileStream As New FileStream(NewCsvFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim streamReader As New StreamWriter(readFileStream)

        Dim CurrRow As Integer
        Dim newRow As String

        Try

            If postalDT_FW.Rows.Count > 0 Then
                CurrRow = 0

                For CurrRow = 0 To postalDT_FW.Rows.Count - 1
                    newRow = ""

                    ' tag column headings if its first loop
                    If CurrRow = 0 Then
                        ' The heading names follow the FastWays column names set in
                        ' importeBayOrder, here separated by a comma and a space.
                        newRow = "Account_Number, Company_Name, Contact_Name, Address_1, Address_2, Suburb, City N/A, Postcode, "
                        newRow &= "Phone, Mobile, Email_Address, Special_Instructions_1, Special_Instructions_2, Special_Instructions_3"
                        streamReader.WriteLine(newRow)
                    End If

                    newRow = convDataRowToString(postalDT_FW.Rows(CurrRow), ",")
                    ' Removes the last character of each converted row, as in the eParcel export.
                    newRow = Mid(newRow, 1, newRow.Length - 1)

                    streamReader.WriteLine(newRow)
                Next
                txtOrderStatus.AppendText(">>> Created FastWays CSV: " & NewCsvFile & vbNewLine)
                Application.DoEvents()
            End If
        Catch ex As Exception
            MsgBox("Error Exporting FastWays CSV: " & ex.Message, MsgBoxStyle.Critical)
        End Try
        streamReader.Close()
    End Sub

    ''' <summary>
    ''' Returns True when FTP settings are incomplete or all listed files were processed, and False
    ''' after any error. Files handled before an error stay downloaded and deleted on the server.
    ''' </summary>
    Public Function downloadFTPOrders() As Boolean
        ' if the FTP info is empty, return true, otherwise download orders
        If txtFTPAddress.Text = "" Or txtFTPUsername.Text = "" Or txtFTPPwd.Text = "" Then
            Return True
        End If

        txtOrderStatus.AppendText("########### Start Downloading Orders from FTP - " & Now.ToLongTimeString & vbNewLine)
        txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbNewLine)
        Application.DoEvents()

        Dim OrderCount As Integer = 0
        ' Both the listing and the per-file downloads and deletes are made against this orders
        ' folder.
        Dim ListFolder As String = txtFTPAddress.Text & "/orders/"
        Dim ReqList As FtpWebRequest = CType(FtpWebRequest.Create(ListFolder), System.Net.FtpWebRequest)

        ReqList.Credentials = New System.Net.NetworkCredential(txtFTPUsername.Text, txtFTPPwd.Text)
        ReqList.KeepAlive = True
        ReqList.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

        ReqList.Proxy = Nothing
        ' Each request sets EnableSsl, so the server must accept FTP over TLS.
        ReqList.EnableSsl = True
        ReqList.UsePassive = True
        Dim reader As StreamReader = Nothing
        Dim respDownload As StreamReader = Nothing
        Dim streamWriter As StreamWriter = Nothing

        Try

            reader = New StreamReader(ReqList.GetResponse().GetResponseStream())

            ' read folder working directory
            Dim ListByCR() As String = reader.ReadToEnd().Split(vbCr)

            Dim CurrOrder As String
            For Each CurrOrder In ListByCR
                ' Splitting on carriage return leaves line feeds and spaces around each name. Trim
                ' removes them, and blank entries are skipped below.
                CurrOrder = CurrOrder.Trim

                If CurrOrder > "" Then
                    ' keep the local order file inside the import folder
                    Dim importFolder As String = Path.GetFullPath(xtrim(txtOrderImportLocation.Text) & Path.DirectorySeparatorChar)
                    Dim localOrderFile As String = Path.GetFullPath(importFolder & CurrOrder)
                    ' The resolved local path must lie inside the import folder and be longer than
                    ' it. For example, a listed name such as "..\x.txt" resolves outside the
                    ' folder and is skipped, not downloaded.
                    If Not localOrderFile.StartsWith(importFolder, StringComparison.OrdinalIgnoreCase) OrElse localOrderFile.Length <= importFolder.Length Then
                        txtOrderStatus.AppendText(">>> Skipping Order: " & CurrOrder & vbNewLine)
                        Application.DoEvents()
                        Continue For
                    End If

                    ' get each order
                    txtOrderStatus.AppendText(">>> Downloading Order: " & CurrOrder & vbNewLine)
                    Application.DoEvents()
                    ' Each file gets its own request, reusing the listing credentials.
                    Dim Requested As System.Net.FtpWebRequest = CType(System.Net.WebRequest.Create(ListFolder & CurrOrder), System.Net.FtpWebRequest)

                    Requested.Credentials = ReqList.Credentials
                    Requested.KeepAlive = True
                    Requested.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
                    Requested.Proxy = Nothing
                    Requested.EnableSsl = True

                    ' The whole file is read into memory as text before being saved.
                    respDownload = New StreamReader(Requested.GetResponse.GetResponseStream)

                    Dim Orderdata As String = respDownload.ReadToEnd
                    ' now write order

                    Dim readFileStream As New FileStream(localOrderFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    streamWriter = New StreamWriter(readFileStream)
                    ' WriteLine adds a trailing newline to the saved copy. FileMode.Create
                    ' overwrites an existing local file of the same name.
                    streamWriter.WriteLine(Orderdata)
                    streamWriter.Close()
                    respDownload.Close()
                    OrderCount += 1

                    ' delete all orders from queue

                    Dim ReqDelete As FtpWebRequest = CType(FtpWebRequest.Create(ListFolder & CurrOrder), System.Net.FtpWebRequest)
                    ReqDelete.Credentials = ReqList.Credentials
                    ReqDelete.Method = System.Net.WebRequestMethods.Ftp.DeleteFile
                    ReqDelete.EnableSsl = True

                    Dim respDelete As StreamReader = New StreamReader(ReqDelete.GetResponse().GetResponseStream())

                    respDelete.Close()

                End If ' else just loop to next entry skipping empty spaces
            Next

            reader.Close()
            txtOrderStatus.AppendText(vbNewLine)
            txtOrderStatus.AppendText("Total Orders Downloaded: " & OrderCount & vbNewLine & vbNewLine)
            txtOrderStatus.AppendText("########### Finished Downloading Order(s) from FTP - " & Now.ToLongTimeString & vbNewLine)
            txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbNewLine & vbNewLine)
            Application.DoEvents()

        Catch ex As Exception
            ' Closes whichever readers and writers were left open when the error occurred.
            If streamWriter IsNot Nothing Then streamWriter.Close()
            If respDownload IsNot Nothing Then respDownload.Close()
            If reader IsNot Nothing Then reader.Close()
            MsgBox("!FTP Error: " & ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try

        Return True
    End Function
End Class
