' Reads a comma-separated order export into the header row PbstransDT.Rows(0) and the item table
' StktransDT, then works out subtotal, GST, freight and total on that header. Each line is turned
' into pipe-separated fields and must have exactly 28 of them. The first data line resolves the
' customer code that every later line writes to the header. Each line rewrites the header, so the
' last line's address and payment values remain, while Total adds up every item's nett. Results
' are reported through PbstransDT.TableName, where a value starting with "!" says why the import
' stopped. Option Compare Text makes the string comparisons here ignore case.
Option Compare Text

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' OrderFilename has no declared type, so it arrives as Object and is converted to a path when
    ''' the FileStream is opened.
    ''' </summary>
    Public Sub importMagnetoOrder(OrderFilename)
        Dim sr As IO.StreamReader = Nothing
        Try
            ' FileShare.ReadWrite lets the export be opened even while another process still holds
            ' it open for writing.
            Dim strm As New IO.FileStream(OrderFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            sr = New IO.StreamReader(strm)
            Dim inline As String = ""
            Dim txtline As String = ""
            Dim headings As Boolean = False
            ' The quote-comma-quote sequence is the boundary between two quoted fields, and it
            ' becomes the "|" separator below.
            Dim lf As String = """" & "," & """"
            Dim AccountUseExTax As String = "False"
            Dim FirstRun As Boolean = False
            ' Holds order numbers already checked against existing orders, so lines that share an
            ' order number cause only one CheckIfOrderExists call.
            Dim OrderLines As New List(Of String)

            ' A FIRSTRUN.TXT file in the application folder switches on first-run handling, which
            ' changes DueDate and forces payment method 7 below.
            If IO.File.Exists(Application.StartupPath & "\FIRSTRUN.TXT") Then FirstRun = True

            While sr.Peek >= 0

                ' The steps must run in this order. An empty ,{}, value becomes "", so that
                ' "X",{},"Y" ends as X||Y with an empty middle field. Any pipes in the data are
                ' removed before "," is turned into "|", so they cannot add fields.
                inline = UCase(sr.ReadLine)
                inline = inline.Replace(",{},", ",""""" & ",")
                inline = inline.Replace("|", "")
                inline = inline.Replace(lf, "|")
                inline = inline.Replace("""", "")

                Dim FirstChars As String = "ORDERID|ORDERCREATEDTIME"
                ' Skips blank lines and the heading line, which after normalisation contains
                ' ORDERID|ORDERCREATEDTIME.
                If inline > vbNullString And InStr(UCase(inline), FirstChars, CompareMethod.Text) = 0 Then
                    ' Commas left inside field values are dropped, so an amount like 1,234.50
                    ' becomes 1234.50 and Val reads all of it.
                    inline = inline.Replace(",", "")

                    Dim data() As String = inline.Split("|")

                    ' Check If Customers Email

                    If InStr(LCase(data(12)), "@webqem.com", CompareMethod.Text) > 0 Then
                        ' Exit While leaves the loop but not the method, so the totals after the
                        ' loop still run on the rows gathered so far.
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If

                    ' Exactly 28 fields are required, indexes 0 to 27, which the field reads below
                    ' rely on.
                    If data.Length <> 28 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If

                    If IsDate(Trim(data(1) & "")) Then
                        Dim orddate = Trim(data(1) & "")
                        If IsDate(orddate) Then
                            ' A created time on or before the dateOnlyAfter picker value stops the
                            ' whole import, not just this line.
                            If CDate(orddate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If


                    Dim OrderNo As String = Trim(data(0) & "")

                    ' Only the first sighting of an order number is checked; a number that already
                    ' exists stops the import.
                    If OrderLines.Contains(OrderNo) = False Then
                        If CheckIfOrderExists(OrderNo) Then
                            PbstransDT.TableName = "!Order Exists"
                            Exit While
                        Else
                            OrderLines.Add(OrderNo)
                        End If
                    End If

                    Dim DeliveryConf As String = "false"

                    ' Runs for the first data line only, and the customer code found there is
                    ' reused for every later line.
                    If headings = False Then

                        If LCase(DeliveryConf) = "true" Or DeliveryConf = "1" Then AccountUseExTax = "True"

                        ' Returns either a customer code or a message starting with "!".
                        txtline = CheckCustomerExistsMagnetoMethod(data, AccountUseExTax)
                        headings = True

                        If Mid(txtline, 1, 1) = "!" Then
                            MsgBox(txtline)
                            PbstransDT.TableName = txtline
                            ' Exit Sub skips the totals, but the Finally block still closes the
                            ' reader.
                            Exit Sub

                        End If

                        ' AccountUseExTax is a String, so assigning True below stores "True", and
                        ' later Boolean tests convert it back.
                        If NetObj.fnTrue(AccountUseExTax) = False Then

                            Dim gstApplicable As Boolean = getGSTStatus(txtline)
                            If gstApplicable Then AccountUseExTax = True

                        End If

                    End If

#Region "MAIN"
                    ' Fields 15 to 20 hold the billing address and fields 21 to 26 the delivery
                    ' address, and each part is cut to 40 characters.
                    Dim data1 As String = Trim(Mid(data(15), 1, 40) & "")
                    Dim data2 As String = Trim(Mid(data(16), 1, 40) & "")


                    Dim data3 As String = Trim(Mid(data(17), 1, 40) & "")

                    Dim data4 As String = UCase(Trim(Mid(data(19), 1, 40) & ""))
                    Dim data3c As String = Trim(Mid(data(18), 1, 40) & "")
                    Dim data5 As String = Trim(Mid(data(20), 1, 40) & "")
                    data4 = UCase(AbvCity(data4))
                    data5 = UCase(AbvCity(data5))

                    Dim del1 As String = Trim(Mid(data(21), 1, 40) & "")
                    Dim del2 As String = Trim(Mid(data(22), 1, 40) & "")
                    Dim del3 As String = Trim(Mid(data(23), 1, 40) & "")

                    Dim del4 As String = UCase(Trim(Mid(data(25), 1, 40) & ""))
                    Dim del4c As String = Trim(Mid(data(24), 1, 40) & "")
                    Dim del5 As String = Trim(Mid(data(26), 1, 40) & "")
                    del4 = UCase(AbvCity(del4))
                    del5 = UCase(AbvCity(del5))


                    ' The header row must already exist, because the code writes into Rows(0) and
                    ' never adds one.
                    With PbstransDT.Rows(0)

                        .Item("UID") = 0
                        .Item("CustCode") = txtline
                        .Item("BillTo") = txtline


                        .Item("Name") = Trim(Mid(data(11), 1, 40) & "")

                        .Item("Address1") = StrConv(data1, VbStrConv.ProperCase)
                        .Item("Address2") = StrConv(data2 & " " & data3, VbStrConv.ProperCase)
                        .Item("Address3") = data4 & " " & data3c & " " & data5

                        ' For example, with data2 at 30 characters and data3 at 15, Address2 would
                        ' be 46 characters. If Address3 is under 40, data3 moves to the front of
                        ' Address3, and both lines are then cut to 40.
                        If Len(.Item("Address2")) > 40 And Len(.Item("Address3")) < 40 Then
                            .Item("Address2") = StrConv(data2, VbStrConv.ProperCase)
                            .Item("Address3") = StrConv(data3, VbStrConv.ProperCase) & " " & data4 & " " & data3c & " " & data5
                        End If

                        If Len(.Item("Address2")) > 40 Then
                            .Item("Address2") = Mid(.Item("Address2"), 1, 40)
                        End If
                        If Len(.Item("Address3")) > 40 Then
                            .Item("Address3") = Mid(.Item("Address3"), 1, 40)
                        End If

                        .Item("DelName") = .Item("Name")

                        .Item("DelAd1") = StrConv(del1, VbStrConv.ProperCase)

                        .Item("DelAd2") = StrConv(del2 & " " & del3, VbStrConv.ProperCase)

                        .Item("DelAd3") = del4 & " " & del4c & " " & del5

                        If Len(.Item("DelAd2")) > 40 And Len(.Item("DelAd3")) < 40 Then
                            .Item("DelAd2") = StrConv(del2, VbStrConv.ProperCase)
                            .Item("DelAd3") = StrConv(del3, VbStrConv.ProperCase) & " " & del4 & " " & del4c & " " & del5
                        End If

                        If Len(.Item("DelAd2")) > 40 Then
                            .Item("DelAd2") = Mid(.Item("DelAd2"), 1, 40)
                        End If
                        If Len(.Item("DelAd3")) > 40 Then
                            .Item("DelAd3") = Mid(.Item("DelAd3"), 1, 40)
                        End If

                        ' DelName is a copy of Name, so this falls back to the email field exactly
                        ' when the name field is blank.
                        If Trim(.Item("Name") & "") = "" And Trim(.Item("DelName") & "") = "" Then
                            .Item("Name") = Trim(data(12) & "")
                        End If

                        .Item("OrderNo") = Trim(Mid(data(0), 1, 40) & "")

                        .Item("Date") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                        If FirstRun Then

                            If IsDate(Trim(data(1) & "")) Then
                                ' In a date format, "01" is not a specifier and is copied as
                                ' written, so DueDate becomes the first day of the order's month
                                ' and year.
                                .Item("DueDate") = Format(CDate(Trim(data(1))), "01/MM/yyyy")
                            End If

                        End If

                        .Item("Reference") = "pbs2web"
                        .Item("SalesMan") = UCase(cboOrderDef.SelectedItem)

                        Dim str1 As String = Trim(data(1) & "")
                        ' Keeps at most the first 10 characters of the created time for the
                        ' message.
                        If str1.Length > 10 Then
                            str1 = Trim(Mid(data(1), 1, 10) & "")
                        End If


                        .Item("Message") = "TransCreated: " & str1 & " | BuyerID: " & Trim(data(10) & "") & " | Payment: " & Trim(Mid(data(2), 1, 10) & "") & " | Email: " & Trim(data(12) & "")
                        .Item("Freight") = 0
                        .Item("Status") = "F"
                        .Item("UserID") = "pbs2web"

                        .Item("PmtMethod") = Trim(Mid(data(2), 1, 10) & "")
                        .Item("Area") = ""

                        If csgnActive Then

                            .Item("Area") = PrimaryArea

                        End If

                        Dim PayMethod As String = UCase(xtrim(data(2)))

                        ' The checks run in order. Once a keyword matches, PayMethod holds a
                        ' single digit that no later keyword can match, so the first match wins:
                        ' "VISA/MASTERCARD" gives 5.
                        If pnlTransType.Visible And radInvoice.Checked = True Then

                            If InStr(PayMethod, "PAYPAL", CompareMethod.Text) > 0 Then PayMethod = 6          ' PAYPAL
                            If InStr(PayMethod, "WIRETRANSFER", CompareMethod.Text) > 0 Then PayMethod = 7           ' BANK TRANSFER
                            If InStr(PayMethod, "PAYONPICKUP", CompareMethod.Text) > 0 Then PayMethod = 6           ' PAY ON PICKUP
                            If InStr(PayMethod, "VISA", CompareMethod.Text) > 0 Then PayMethod = 5           ' VISA
                            If InStr(PayMethod, "MASTERCARD", CompareMethod.Text) > 0 Then PayMethod = 4       ' MASTERCARD
                            If InStr(PayMethod, "PAYNOW", CompareMethod.Text) > 0 Then PayMethod = 6           ' PAY NOW
                            If InStr(PayMethod, "UNKNOWN", CompareMethod.Text) > 0 Then PayMethod = 6           ' UNKNOWN
                            If InStr(PayMethod, "OTHER", CompareMethod.Text) > 0 Then PayMethod = 6           ' OTHER
                            If InStr(PayMethod, "EFTPOS", CompareMethod.Text) > 0 Then PayMethod = 2           ' EFTPOS
                            If InStr(PayMethod, "CASH", CompareMethod.Text) > 0 Then PayMethod = 1           ' CASH

                            ' Any value not mapped to a single digit, such as "CHEQUE", or an
                            ' empty one, falls back to 7.
                            If Len(Trim(PayMethod)) > 1 Or PayMethod = "" Then PayMethod = 7

                            ' An account order overrides the mapped code with 9, and first-run
                            ' mode then overrides everything with 7.
                            If chkAccount.Checked = True Then PayMethod = 9

                            If FirstRun Then PayMethod = 7

                            .Item("PmtMethod") = PayMethod

                        End If

                        Dim Part As String = Trim(data(3) & "")

                        If Part <> "" Then

                            ' A part code longer than 20 characters is replaced by the digits of
                            ' its hash code, with any minus sign removed, so it fits the
                            ' 20-character Part field.
                            If Len(Part) > 20 Then
                                Part = Part.GetHashCode
                                Part = Part.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")
                                data(3) = Part
                            End If

                        End If

                        If Trim(data(3) & "") <> "" Then

                            Dim StkRow As DataRow
                            StkRow = StktransDT.NewRow

                            StkRow.Item("UID") = 0
                            ' Every item row gets line number 1, whatever its position in the
                            ' file.
                            StkRow.Item("Lne") = 1
                            StkRow.Item("Part") = Mid(Trim(data(3) & ""), 1, 20)
                            StkRow.Item("RefPart") = Mid(Trim(data(3) & ""), 1, 20)
                            StkRow.Item("Description") = Trim(Mid(data(4), 1, 200) & "")
                            StkRow.Item("Status") = "F"

                            StkRow.Item("Ord") = Val(data(8) & "")
                            StkRow.Item("Supp") = Val(data(9) & "")
                            StkRow.Item("B/O") = 0
                            StkRow.Item("RefPrice") = Val(data(6) & "")
                            StkRow.Item("Disc") = "0"
                            StkRow.Item("Price") = Val(data(6) & "")

                            ' Nett is price times supplied quantity, so a price of 12.5 with 3
                            ' supplied gives 37.5, and Val turns blank fields into 0.
                            StkRow.Item("Nett") = Val(StkRow.Item("Price") * StkRow.Item("Supp") & "")
                            StkRow.Item("StoreID") = Trim(Mid(data(0), 1, 10) & "")

                            ' Total builds up across all lines because the header row is shared,
                            ' while the other header fields are simply overwritten.
                            .Item("Total") = Val(.Item("Total") & "") + Val(StkRow.Item("Nett") & "")

                            StktransDT.Rows.Add(StkRow)

                        End If

                    End With
#End Region

                End If

            End While

            sr.Close()

            Dim PbsHeadrow = PbstransDT.Rows(0)

            ' Splits out 10% GST from an inclusive total: 110 gives a subtotal of 100 and GST of
            ' 10. When gstInc is off, prices exclude GST: 100 gives a subtotal of 100, GST of 10
            ' and a total of 110.
            If gstInc Then
                PbsHeadrow("Subtotal") = Val(PbsHeadrow.Item("Total") & "") / 1.1
                PbsHeadrow("gst") = Val(PbsHeadrow.Item("Total") & "") - Val(PbsHeadrow.Item("Subtotal") & "")
            ElseIf AccountUseExTax = False Then
                ' Prices exclude GST here, so 10% is added on top.
                PbsHeadrow("Subtotal") = Val(PbsHeadrow.Item("Total") & "")
                PbsHeadrow("Total") = Val(PbsHeadrow.Item("Subtotal") & "") * 1.1
                PbsHeadrow("gst") = Val(PbsHeadrow.Item("Total") & "") - Val(PbsHeadrow.Item("Subtotal") & "")
            End If

            ' A GST-exempt account keeps the whole total as the subtotal with zero GST, even after
            ' the inclusive split above.
            If AccountUseExTax Then
                PbsHeadrow("Subtotal") = Val(PbsHeadrow.Item("Total") & "")
                PbsHeadrow("gst") = 0
                PbsHeadrow("Taxnumber") = "EXEMPT"
            End If

            If Val(PbsHeadrow.Item("freight") & "") > 0 Then

                Dim FreightGst As Double = 0

                If AccountUseExTax = False And FreightGstInc = True Then

                    ' Freight is treated as GST-inclusive, so 11 of freight adds 1 of GST, and the
                    ' full 11 is added to Total.
                    FreightGst = Val(PbsHeadrow.Item("freight") & "") - Val(PbsHeadrow.Item("freight") & "") / 1.1

                    PbsHeadrow.Item("gst") = Val(PbsHeadrow.Item("gst") & "") + FreightGst
                    PbsHeadrow.Item("Total") = Val(PbsHeadrow.Item("Total") & "") + Val(PbsHeadrow.Item("freight") & "")

                Else
                    PbsHeadrow.Item("Total") = Val(PbsHeadrow.Item("Total") & "") + Val(PbsHeadrow.Item("freight") & "")

                End If

            End If

            ' Forces GST back to zero for exempt accounts after the freight step.
            If AccountUseExTax Then PbsHeadrow("gst") = 0

            ' Rounding happens only here, after every sum, so the stored parts can differ from the
            ' total by a cent. Math.Round rounds exact halves to the even digit.
            PbsHeadrow.Item("Total") = Math.Round(Val(PbsHeadrow.Item("Total") & ""), 2)
            PbsHeadrow.Item("Subtotal") = Math.Round(Val(PbsHeadrow.Item("Subtotal") & ""), 2)
            PbsHeadrow.Item("GST") = Math.Round(Val(PbsHeadrow.Item("GST") & ""), 2)
            PbsHeadrow.Item("Freight") = Math.Round(Val(PbsHeadrow.Item("Freight") & ""), 2)

        Catch ex As Exception

            ' Any failure, including a line too short for the fields read before the length check,
            ' is reported as a format error.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"

        Finally

            ' Closing the reader also closes the underlying FileStream, and this runs on every
            ' exit path, including Exit Sub.
            If sr IsNot Nothing Then sr.Close()

        End Try

    End Sub

End Class
