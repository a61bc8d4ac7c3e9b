' Reads a pipe-delimited order file line by line and builds one order from it: a single header row
' in PbstransDT.Rows(0) and one StktransDT row for each line that names a part. When the whole
' file has been read, a final pass works out GST, freight and rounding on the header. Problems are
' reported by setting PbstransDT.TableName to text that starts with "!". The customer account and
' GST-exempt status are settled once, from the first data line. Option Compare Text makes the =, >
' and InStr string comparisons case-insensitive.
Option Compare Text

Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Http
Imports GemBox.Spreadsheet
Imports System.Web
Imports System.Reflection.Emit
Imports Forms = System.Windows.Forms
Imports System.Environment

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' PbstransDT must already hold a row at index 0. If it does not, the exception is caught below
    ''' and reported as "!Format Incorrect". Most stops use Exit Do, so the totals pass still runs
    ''' over whatever was read before the stop.
    ''' </summary>
    Public Sub importISWOrder(ByVal OrderFilename)
        Dim fileReader As System.IO.StreamReader = Nothing
        Try
            ' Read access with read-write sharing lets the file be read while another process
            ' still has it open.
            Dim FileStream As New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            fileReader = New System.IO.StreamReader(FileStream)
            Dim ImportString, ImportAcct As String
            Dim ArrayString() As String
            Dim Ctry, Ctry2 As String
            Dim SetDefaultOrderNoString As String
            Dim ImportISWOrderCheckAccount As Boolean
            ImportString = ""
            ImportAcct = ""
            ImportISWOrderCheckAccount = False
            ' Holds the GST-exempt flag as the text "True" or "False". It is later read through
            ' CBool and through implicit Boolean conversion in If act.
            Dim act As String = "False"

            ' Peek returns -1 at end of stream, which ends the loop.
            Do While fileReader.Peek() >= 0
                ImportString = UCase(fileReader.ReadLine())
                ' Skips blank lines and the column-title line.
                If ImportString > Nothing And InStr(UCase(ImportString), "ORDERID|ADDRESS1|ADDRESS2") = 0 Then
                    ' Commas are stripped before splitting. A value such as "1,250.00" therefore
                    ' reaches Val as 1250.00 rather than stopping at the comma. Commas inside
                    ' addresses are lost as well.
                    ImportString = ImportString.Replace(",", "")
                    ArrayString = ImportString.Split("|")
                    ' Exactly 34 fields (indexes 0 to 33) are required. Any other count stops the
                    ' import at that line, but stock rows already added stay in StktransDT.
                    If ArrayString.Length = 34 Then
                    Else
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit Do
                    End If


                    ' Column 9 is expected in yyyy-MM-dd order. Characters 9-10, 6-7 and 1-4 are
                    ' rearranged into dd/MM/yyyy before the date is compared.
                    If IsDate(Trim(ArrayString(9) & "")) Then
                        Ctry = ""
                        Ctry = Mid(ArrayString(9), 9, 2) & "/"
                        Ctry = Ctry & Mid(ArrayString(9), 6, 2) & "/"
                        Ctry = Ctry & Mid(ArrayString(9), 1, 4)

                        If IsDate(Ctry) Then
                            ' An order dated on or before the dateOnlyAfter value stops the
                            ' import.
                            If CDate(Ctry) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit Do
                            End If
                        End If
                    End If

                    Ctry = Trim(ArrayString(0) & "")
                    ' The order ID in column 0 is checked on every line. A match on any line stops
                    ' the import.
                    If CheckIfOrderExists(Ctry) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit Do
                    End If

                    Dim TokenHere = ("true")
                    ' Column 27 is the exempt flag. The line was upper-cased on reading, so LCase
                    ' is needed to match "true"; "1" is also accepted.
                    TokenHere = Trim(ArrayString(27) & "")

                    ' Runs only for the first data line. Later lines reuse ImportAcct and act.
                    If Not ImportISWOrderCheckAccount Then
                        If LCase(TokenHere) = "true" Or TokenHere = "1" Then
                            act = "True"
                        End If
                        ImportAcct = CheckCustomerExists(ArrayString, act)
                        ImportISWOrderCheckAccount = True
                        ' An error from CheckCustomerExists starts with "!". Exit Sub skips the
                        ' totals pass, while Finally still closes the reader.
                        If Mid(ImportAcct, 1, 1) = "!" Then
                            MsgBox(ImportAcct)
                            PbstransDT.TableName = ImportAcct
                            Exit Sub
                        End If
                        ' When the file does not flag the order exempt, the account's own GST
                        ' status can still make it exempt. Assigning True stores "True" in the
                        ' string.
                        If Not NetObj.fnTrue(act) Then
                            Dim blGst As Boolean = getGSTStatus(ImportAcct)
                            If blGst Then act = True
                        End If
                    End If

                    ' Each address part is cut to its first 40 characters and trimmed.
                    Ctry = Trim((Mid(ArrayString(1), 1, 40)) & "")
                    Ctry2 = Trim((Mid(ArrayString(2), 1, 40)) & "")
                    Dim Ctry3 As String = Trim((Mid(ArrayString(3), 1, 40)) & "")
                    Dim billcity As String = UCase(Trim((Mid(ArrayString(4), 1, 40)) & ""))
                    Dim BillState As String = Trim((Mid(ArrayString(5), 1, 40)) & "")
                    Dim BillPostcode As String = Trim((Mid(ArrayString(6), 1, 40)) & "")
                    BillPostcode = UCase(AbvCity(BillPostcode))
                    Dim delname As String = Trim((Mid(ArrayString(20), 1, 40)) & "")
                    Dim DelAdd1 As String = Trim((Mid(ArrayString(21), 1, 40)) & "")
                    Dim DelAdd2 As String = Trim((Mid(ArrayString(22), 1, 40)) & "")
                    Dim DelCity As String = UCase(Trim((Mid(ArrayString(23), 1, 40)) & ""))
                    Dim Delstate As String = Trim((Mid(ArrayString(24), 1, 40)) & "")
                    Dim Delpostcode As String = Trim((Mid(ArrayString(25), 1, 40)) & "")
                    Delpostcode = UCase(AbvCity(Delpostcode))

                    ' Every data line writes into the same header row. Header fields therefore end
                    ' up holding the last line's values, while Total accumulates across all lines.
                    With PbstransDT.Rows(0)
                        .Item("UID") = 0
                        .Item("CustCode") = ImportAcct
                        .Item("BillTo") = ImportAcct
                        .Item("Name") = Trim((Mid(ArrayString(8), 1, 40)) & "")
                        .Item("Address1") = StrConv(Ctry, VbStrConv.ProperCase)
                        .Item("Address2") = StrConv(Ctry2 & " " & Ctry3, VbStrConv.ProperCase)
                        .Item("Address3") = billcity & " " & BillState & " " & BillPostcode
                        ' Address2 joins two address parts. If that is over 40 characters and the
                        ' city line has room, the second part moves to the front of Address3.
                        ' Example: parts of 30 and 15 characters give 46, so Address2 becomes the
                        ' 30-character part and the 15-character part leads Address3. Both are
                        ' then cut to 40.
                        If Len(.Item("Address2")) > 40 And Len(.Item("Address3")) < 40 Then
                            .Item("Address2") = StrConv(Ctry2, VbStrConv.ProperCase)
                            .Item("Address3") = StrConv(Ctry3, VbStrConv.ProperCase) & " " & billcity & " " & BillState & " " & BillPostcode
                        End If
                        If Len(.Item("Address2")) > 40 Then .Item("Address2") = Mid(.Item("Address2"), 1, 40)
                        If Len(.Item("Address3")) > 40 Then .Item("Address3") = Mid(.Item("Address3"), 1, 40)
                        ' The delivery name repeats the billing name, and column 20 goes into the
                        ' first delivery address line.
                        .Item("DelName") = .Item("Name")
                        .Item("DelAd1") = StrConv(delname, VbStrConv.ProperCase)
                        .Item("DelAd2") = StrConv(DelAdd1 & " " & DelAdd2, VbStrConv.ProperCase)
                        .Item("DelAd3") = DelCity & " " & Delstate & " " & Delpostcode
                        ' Uses the same 40-character rebalancing as the billing address.
                        If Len(.Item("DelAd2")) > 40 And Len(.Item("DelAd3")) < 40 Then
                            .Item("DelAd2") = StrConv(DelAdd1, VbStrConv.ProperCase)
                            .Item("DelAd3") = StrConv(DelAdd2, VbStrConv.ProperCase) & " " & DelCity & " " & Delstate & " " & Delpostcode
                        End If
                        If Len(.Item("DelAd2")) > 40 Then .Item("DelAd2") = Mid(.Item("DelAd2"), 1, 40)
                        If Len(.Item("DelAd3")) > 40 Then .Item("DelAd3") = Mid(.Item("DelAd3"), 1, 40)
                        .Item("OrderNo") = Trim((Mid(ArrayString(0), 1, 40)) & "")
                        ' Date and DueDate are set to today, not to the order date in column 9.
                        .Item("Date") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("Reference") = "pbs2web"
                        'SalesMan:
                        Dim Person As String
                        Person = UCase(Trim(ArrayString(31)))
                        ' A blank salesman column falls back to the salesman selected in
                        ' cboOrderDef.
                        If Person = "" Then Person = UCase(cboOrderDef.SelectedItem)
                        .Item("SalesMan") = Person
                        'Sales GL Code:
                        Dim SaleGL As String
                        Dim myrow() As Object
                        SaleGL = UCase(Trim(ArrayString(30)))
                        ' A GL code is looked up by primary key in the first table of dsGLCodes;
                        ' an unknown code is replaced by GLSalesCtrl. A blank code, or an empty
                        ' table, leaves the value unchecked.
                        If SaleGL > "" And dsGLCodes.Tables(0).Rows.Count > 0 Then
                            myrow = New Object() {SaleGL}
                            Dim dr As DataRow = dsGLCodes.Tables(0).Rows.Find(myrow)
                            If dr Is Nothing Then SaleGL = GLSalesCtrl
                        End If
                        .Item("GLCode") = SaleGL

                        'dept Code:
                        Dim DeptCode As String
                        DeptCode = UCase(Trim(ArrayString(29)))
                        .Item("deptCode") = DeptCode
                        'Import Stock in PBS2Web:

                        SetDefaultOrderNoString = UCase(Trim(ArrayString(32)))
                        ' Column 32 decides whether stock is adjusted; only "TRUE" (any case) sets
                        ' DontAdjustStock.
                        If SetDefaultOrderNoString = "TRUE" Then

                            .Item("DontAdjustStock") = "true"
                        Else
                            .Item("DontAdjustStock") = "false"

                        End If

                        Dim TmpStr As String = Trim(ArrayString(18) & "")
                        ' Only the first 10 characters of the creation value in column 18 are kept
                        ' in the message.
                        If TmpStr.Length > 10 Then TmpStr = Trim((Mid(ArrayString(18), 1, 10)) & "")
                        .Item("Message") = "TransCreated: " & TmpStr & " | " & "BuyerID: " & Trim(ArrayString(7) & "") & " | Payment: " & Trim((Mid(ArrayString(19), 1, 10)) & "")
                        ' Val yields 0 for non-numeric freight.
                        .Item("Freight") = Val(ArrayString(26) & "")
                        .Item("Status") = "F"
                        .Item("UserID") = "pbs2web"
                        .Item("Area") = ""
                        'Add in Area of Sale if the company uses Area of Sale
                        If csgnActive = True Then
                            Dim Area As String
                            Area = Trim((Mid(ArrayString(28), 1, 10)) & "")
                            If Area = "" Then
                                .Item("Area") = PrimaryArea
                            Else
                                .Item("Area") = Area
                            End If
                        End If
                        ' The value from column 33 is written only when the transaction-type panel
                        ' is visible and invoice is selected. Values outside 1 to 9 become 9.
                        Dim TransType As Integer = Val(xtrim(ArrayString(33)))
                        If pnlTransType.Visible And radInvoice.Checked Then
                            If TransType >= 1 And TransType <= 9 Then
                                ' do nothing
                            Else
                                TransType = 9 'Default to invoice
                            End If
                            .Item("PmtMethod") = TransType
                        End If

                        .Item("EDIPartnerAdd") = Trim(ArrayString(7) & "") 'this is buyerID also keep it in the address box just in case...
                        ' A line with a blank part column adds no stock row, but it has already
                        ' overwritten the header fields above.
                        If Trim(ArrayString(11) & "") = "" Then
                        Else
                            Dim sRowS As DataRow = StktransDT.NewRow()
                            sRowS.Item("UID") = 0
                            ' Every stock row gets line number 1.
                            sRowS.Item("Lne") = 1
                            sRowS.Item("Part") = Trim(ArrayString(11) & "")
                            sRowS.Item("RefPart") = Trim(ArrayString(11) & "")
                            sRowS.Item("Description") = Trim((Mid(ArrayString(12), 1, 200)) & "")
                            sRowS.Item("Status") = "F"
                            sRowS.Item("Ord") = Val(ArrayString(13) & "")
                            sRowS.Item("Supp") = Val(ArrayString(13) & "")
                            sRowS.Item("B/O") = 0
                            sRowS.Item("RefPrice") = Val(ArrayString(15) & "")
                            sRowS.Item("Disc") = "0"
                            sRowS.Item("Price") = Val(ArrayString(15) & "")
                            ' Nett is price times quantity; for example, 2 at 12.50 gives 25.
                            sRowS.Item("Nett") = Val(ArrayString(15) & "") * Val(ArrayString(13) & "")
                            sRowS.Item("StoreID") = Trim((Mid(ArrayString(10), 1, 10)) & "")

                            ' Total becomes the running sum of Nett over all stock rows.
                            .Item("Total") = Val(.Item("Total") & "") + Val(sRowS.Item("Nett") & "")

                            StktransDT.Rows.Add(sRowS)
                        End If

                    End With 'For each line in the ISW Import File

                End If 'not the first line which is the title...

            Loop

            ' The reader is closed here and again in Finally, so it stays closed when the loop
            ' exits early.
            fileReader.Close()

            'do this only once per file- get first record...
            With PbstransDT.Rows(0)
                ' With GST-inclusive prices, Total 110 splits into Subtotal 100 and GST 10.
                If gstInc Then
                    .Item("Subtotal") = (Val(.Item("Total") & "") / 1.1)
                    .Item("gst") = (Val(.Item("Total") & "") - Val(.Item("Subtotal") & ""))
                ElseIf Not CBool(act) Then
                    ' Prices exclude GST, so Total 100 becomes Subtotal 100, GST 10 and Total 110.
                    .Item("Subtotal") = Val(.Item("Total") & "")
                    .Item("Total") = (Val(.Item("Subtotal") & "") * 1.1)
                    .Item("gst") = (Val(.Item("Total") & "") - Val(.Item("Subtotal") & ""))
                End If

                'GST exempt
                If act Then
                    ' An exempt order overrides either branch above: Subtotal equals Total, GST is
                    ' 0 and the tax number is marked EXEMPT.
                    .Item("Subtotal") = Val(.Item("Total") & "")
                    .Item("gst") = 0
                    .Item("Taxnumber") = "EXEMPT"
                End If

                If Val(.Item("freight") & "") > 0 Then
                    Dim FrtGst As Double = 0
                    ' If freight includes GST and the order is not exempt, the GST portion is
                    ' added to GST. For example, freight 11 adds 1 to GST and 11 to Total.
                    ' Otherwise the freight is added to Total with no GST.
                    If Not CBool(act) And FreightGstInc Then
                        FrtGst = Val(.Item("freight") & "") - (Val(.Item("freight") & "") / 1.1)
                        .Item("gst") = Val(.Item("gst") & "") + FrtGst
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    Else
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    End If

                End If

                ' Keeps GST at 0 for exempt orders after freight handling.
                If act Then .Item("gst") = 0
                ' Math.Round to 2 places uses banker's rounding by default, so midpoint values
                ' round to the even digit.
                .Item("Total") = Math.Round(Val(.Item("Total") & ""), 2)
                .Item("Subtotal") = Math.Round(Val(.Item("Subtotal") & ""), 2)
                .Item("GST") = Math.Round(Val(.Item("GST") & ""), 2)
                .Item("Freight") = Math.Round(Val(.Item("Freight") & ""), 2)
            End With

        Catch ex As Exception
            ' Any exception, for example from a missing header row or an unreadable file, shows
            ' its message and replaces any earlier TableName with "!Format Incorrect".
            MsgBox(ex.Message, vbCritical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            If fileReader IsNot Nothing Then fileReader.Close()
        End Try
    End Sub


End Class
