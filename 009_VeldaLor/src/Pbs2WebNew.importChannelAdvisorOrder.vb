' Imports a pipe-delimited order export into the control's in-memory tables: the first row of
' PbstransDT becomes the order header, and each line item that has a part code is appended to
' StktransDT. The customer is looked up once, from the first data row, and its GST exemption is
' settled then. A problem stops the import by setting PbstransDT.TableName to a message starting
' with "!", which is the only error signal the method leaves. After the read loop, the header gets
' GST and freight applied and its money fields rounded to two decimals. Option Compare Text makes
' the string comparisons below case-insensitive.
Option Compare Text
Imports System.IO
Imports FentaZa

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    Public Sub importChannelAdvisorOrder(ByVal OrderFilename As Object)
        Dim dr As StreamReader = Nothing
        Try

            Dim fs As FileStream
            ' FileShare.ReadWrite lets the export be opened even while another process still has
            ' it open for writing.
            fs = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            dr = New StreamReader(fs)
            Dim RecordLine As String = ""
            Dim CustCode As String = ""
            Dim csgnValidated As Boolean = False
            Dim dlmtChar As String = "|"
            ' Held as text but later compared with and assigned Boolean values, which relies on
            ' implicit conversion, so it must stay a value that converts, such as "True" or
            ' "False".
            Dim DefaultExempt As String = "False"
            Dim flagExempt As Boolean = False
            'Common fields
            Dim shipAddressName As String
            Dim shipAddress1 As String
            Dim shipAddress2 As String
            Dim shipAddressCity As String
            Dim shipAddressState As String
            Dim shipAddressCountry As String
            Dim shipAddressZip As String
            Dim drr As DataRow
            Dim StktransDR As DataRow
            Dim strgOrdExists As String
            Dim existingOrders As List(Of String) = New List(Of String)
            Dim exportDate As Date

            While dr.Peek >= 0

                RecordLine = UCase(dr.ReadLine)

                ' A literal {} field becomes an empty quoted field, and the next line strips every
                ' quote, so A,{},B ends up as A,,B.
                RecordLine = RecordLine.Replace(",{},", ",""" & "" & """,")
                RecordLine = RecordLine.Replace(ControlChars.Quote, "")
                Dim tester As String = "CHANNELADVISOR ORDER ID"

                ' Skips blank lines and the column-header line; a blank line compares equal to
                ' Nothing, so "> Nothing" is true only for non-empty text.
                If RecordLine > Nothing And InStr(UCase(RecordLine), tester) = 0 Then
                    ' Commas are removed before splitting on the pipe, so a value such as 1,200.00
                    ' reaches Val as 1200.00 instead of stopping at 1.
                    RecordLine = RecordLine.Replace(",", "")
                    Dim fields() As String = RecordLine.Split("|"c)
                    ' Any row that does not split into exactly 34 fields stops the whole import,
                    ' not just that row.
                    If fields.Length <> 34 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If


                    ' A date in fields(1) on or before the dateOnlyAfter picker stops the import;
                    ' a value that is not a date skips this check.
                    If IsDate(Trim(fields(1) & "")) = True Then
                        strgOrdExists = Trim(fields(1) & "")
                        If IsDate(strgOrdExists) Then
                            If CDate(strgOrdExists) <= Me.dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If

                    End If

                    Dim strtOrdNo As String = Trim(fields(0) & "")

                    ' Order numbers already seen in this file are not looked up again, so the
                    ' several item lines of one order cost a single CheckIfOrderExists call, and a
                    ' repeated number within the file is accepted.
                    If Not existingOrders.Contains(strtOrdNo) Then
                        If CheckIfOrderExists(strtOrdNo) = True Then
                            PbstransDT.TableName = "!Order Exists"
                            Exit While
                        End If
                        existingOrders.Add(strtOrdNo)
                    End If


                    Dim shipAddressAsResident As String = "false"
                    ' The customer is resolved only from the first data row; every later row
                    ' reuses the same CustCode and exemption.
                    If csgnValidated = False Then
                        If LCase(shipAddressAsResident) = "true" Or shipAddressAsResident = "1" Then DefaultExempt = "True"
                        CustCode = CheckCustomerExistsChannelAdvisorMethod(fields, DefaultExempt)
                        csgnValidated = True
                        ' A code starting with "!" is an error message; it is shown, stored as the
                        ' table name, and the method returns at once, with Finally still closing
                        ' the reader.
                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox(CustCode)
                            PbstransDT.TableName = CustCode
                            Exit Sub
                        End If
                        ' Exemption can only be switched on here, by getGSTStatus, never off.
                        If NetObj.fnTrue(DefaultExempt) = False Then
                            Dim tmpCsgnGSTExem As Boolean = getGSTStatus(CustCode)
                            If tmpCsgnGSTExem = True Then DefaultExempt = True
                        End If
                    End If
                    shipAddressName = Trim(Mid(fields(8), 1, 40) & "")
                    shipAddress1 = Trim(Mid(fields(9), 1, 40) & "")
                    shipAddress2 = Trim(Mid(fields(10), 1, 40) & "")
                    shipAddressCity = UCase(Trim(Mid(fields(11), 1, 40) & ""))
                    shipAddressState = Trim(Mid(fields(12), 1, 40) & "")
                    shipAddressCountry = Trim(Mid(fields(13), 1, 40) & "")
                    shipAddressCity = UCase(AbvCity(shipAddressCity))
                    shipAddressCountry = UCase(AbvCity(shipAddressCountry))

                    Dim delAddressCompany As String = Trim(Mid(fields(19), 1, 40) & "")
                    Dim delAddress1 As String = Trim(Mid(fields(20), 1, 40) & "")
                    Dim delAddress2 As String = Trim(Mid(fields(21), 1, 40) & "")
                    Dim delAddressCity As String = UCase(Trim(Mid(fields(22), 1, 40) & ""))
                    Dim delAddressState As String = Trim(Mid(fields(23), 1, 40) & "")
                    Dim delAddressCountry As String = ""

                    delAddressCity = UCase(AbvCity(delAddressCity))
                    delAddressCountry = UCase(AbvCity(delAddressCountry))

                    ' Every data row writes into the same header row, so header fields end up
                    ' holding the last row's values while Total accumulates across rows;
                    ' PbstransDT must already contain a row.
                    drr = PbstransDT.Rows(0)
                    drr("UID") = 0
                    drr("CustCode") = CustCode
                    drr("BillTo") = CustCode
                    drr("Name") = Trim(Mid(fields(17), 1, 40) & " " & Mid(fields(18), 1, 40) & "")
                    drr("Address1") = StrConv(shipAddressName, VbStrConv.ProperCase)
                    drr("Address2") = StrConv(shipAddress1 & " " & shipAddress2, VbStrConv.ProperCase)
                    drr("Address3") = shipAddressCity & " " & shipAddressState & " " & shipAddressCountry
                    If Len(drr("Address2")) > 40 And Len(drr("Address3")) < 40 Then
                        drr("Address2") = StrConv(shipAddress1, VbStrConv.ProperCase)
                        drr("Address3") = StrConv(shipAddress2, VbStrConv.ProperCase) & " " & shipAddressCity & " " & shipAddressState & " " & shipAddressCountry
                    End If
                    If Len(drr("Address2")) > 40 Then drr("Address2") = Mid(drr("Address2"), 1, 40)
                    If Len(drr("Address3")) > 40 Then drr("Address3") = Mid(drr("Address3"), 1, 40)

                    drr("DelName") = drr("Name")
                    drr("DelAd1") = StrConv(delAddressCompany, VbStrConv.ProperCase)
                    drr("DelAd2") = StrConv(delAddress1 & " " & delAddress2, VbStrConv.ProperCase)
                    drr("DelAd3") = delAddressCity & " " & delAddressState & " " & delAddressCountry
                    If Len(drr("DelAd2")) > 40 And Len(drr("DelAd3")) < 40 Then
                        drr("DelAd2") = StrConv(delAddress1, VbStrConv.ProperCase)
                        drr("DelAd3") = StrConv(delAddress2, VbStrConv.ProperCase) & " " & delAddressCity & " " & delAddressState & " " & delAddressCountry
                    End If
                    If Len(drr("DelAd2")) > 40 Then drr("DelAd2") = Mid(drr("DelAd2"), 1, 40)
                    If Len(drr("DelAd3")) > 40 Then drr("DelAd3") = Mid(drr("DelAd3"), 1, 40)

                    drr("OrderNo") = Trim(Mid(fields(0), 1, 20) & "")
                    ' Date and DueDate are today's date as dd/MM/yyyy text, not the order date
                    ' from fields(1).
                    drr("Date") = Format(Now.Date, "dd/MM/yyyy")
                    drr("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    drr("Reference") = "pbs2web"
                    drr("SalesMan") = "CHLWEB"
                    Dim transdate As String = Trim(fields(1) & "")
                    ' Keeps only the first 10 characters of the order timestamp, the date portion,
                    ' for the message.
                    If transdate.Length > 10 Then transdate = Trim(Mid(fields(1), 1, 10) & "")
                    drr("Message") = "TransCreated: " & transdate & " | BuyerID: " & Trim(fields(16) & "") & " | TransID: " & Trim(Mid(fields(5), 1, 30) & "")

                    ' Freight is taken as GST-inclusive and divided by 1.1 to strip 10%: 11.00
                    ' becomes 10.00; text Val cannot parse gives 0.
                    Dim frt As Double = Val(fields(26).Replace("$", "") & "")
                    If frt > 0 Then frt = frt / 1.1
                    drr("Freight") = frt
                    drr("Status") = "F"
                    drr("UserID") = "pbs2web"
                    drr("PmtMethod") = ""
                    drr("Area") = ""
                    If csgnActive = True Then drr("Area") = PrimaryArea

                    Dim skuExt As String = Trim(fields(29) & "")
                    If skuExt <> "" Then
                        ' Part codes longer than 20 characters are replaced by the string's hash
                        ' code as text, with the minus sign of a negative hash and other
                        ' punctuation removed so it fits the 20-character Part column.
                        If Len(skuExt) > 20 Then
                            skuExt = skuExt.GetHashCode
                            skuExt = skuExt.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")
                            fields(29) = skuExt
                        End If
                    End If
                    ' A row with no part code adds no item line but still updates the header.
                    If Trim(fields(29) & "") <> "" Then

                        StktransDR = StktransDT.NewRow
                        Dim spngUnt As Double = Val(fields(30).Replace("$", "") & "")
                        If spngUnt > 0 Then spngUnt = spngUnt / 1.1
                        Dim Qty As Double = Val(fields(31) & "")
                        Dim tmpPrice As Double = spngUnt

                        Dim FrtAmt As Double = Val(fields(32).Replace("$", "") & "")
                        If FrtAmt <> 0 Then FrtAmt = FrtAmt / 1.1
                        ' Item freight is spread per unit and folded into the price: unit 22.00
                        ' becomes 20.00, freight 5.50 becomes 5.00, over quantity 2 that is 2.50,
                        ' so Price is 22.50 while RefPrice keeps 20.00 and Nett is 45.00; a
                        ' quantity of 0 makes this Double division give Infinity or NaN instead of
                        ' an error.
                        FrtAmt = FrtAmt / Qty
                        If (FrtAmt) <> 0 Then
                            spngUnt = spngUnt + (FrtAmt)
                        End If

                        StktransDR("UID") = 0
                        ' Every item line gets line number 1, whatever its position in the order.
                        StktransDR("Lne") = 1

                        StktransDR("Part") = Mid(Trim(fields(29) & ""), 1, 20)
                        StktransDR("RefPart") = Mid(Trim(fields(29) & ""), 1, 20)
                        StktransDR("Description") = Trim(Mid(fields(28), 1, 200) & "")
                        StktransDR("Status") = "F"
                        StktransDR("Ord") = Qty
                        StktransDR("Supp") = Qty
                        StktransDR("B/O") = 0
                        StktransDR("RefPrice") = tmpPrice
                        StktransDR("Disc") = "0"
                        StktransDR("Price") = spngUnt
                        StktransDR("Nett") = Val((StktransDR("Price") * StktransDR("Supp")) & "")
                        StktransDR("StoreID") = Trim(Mid(fields(0), 1, 10) & "")
                        ' Running total of item Nett values, excluding header freight until after
                        ' the loop.
                        drr("Total") = Val(drr("Total") & "") + Val(StktransDR("Nett") & "")
                        StktransDT.Rows.Add(StktransDR)
                    End If

                End If
            End While

            dr.Close()

            drr = PbstransDT.Rows(0)

            ' The total is already GST-exclusive: 100.00 gives Subtotal 100.00 and GST 10.00.
            ' Otherwise Subtotal and GST are not set here.
            If gstInc = True Then
                drr("Subtotal") = Val(drr("Total") & "")
                drr("gst") = (Val(drr("Subtotal") & "") * 1.1) - Val(drr("Subtotal") & "")
            End If

            ' Exemption overrides any GST worked out above, setting Subtotal to the item total and
            ' marking the tax number.
            If DefaultExempt = True Then
                drr("Subtotal") = Val(drr("Total") & "")
                drr("gst") = 0
                drr("Taxnumber") = "EXEMPT"
            End If

            ' Freight is added to Total after Subtotal was set, so Subtotal never includes
            ' freight. Freight GST is counted only when not exempt and FreightGstInc is set, e.g.
            ' 10.00 freight (already GST-exclusive) adds 1.00 GST.
            If Val(drr("freight") & "") > 0 Then
                Dim gstFrt As Double = 0
                If DefaultExempt = False And FreightGstInc = True Then
                    gstFrt = (Val(drr("freight") & "") * 1.1) - Val(drr("freight") & "")
                    drr("gst") = Val(drr("gst") & "") + gstFrt
                    drr("Total") = Val(drr("Total") & "") + Val(drr("freight") & "")
                Else
                    drr("Total") = Val(drr("Total") & "") + Val(drr("freight") & "")
                End If
            End If
            ' gst is not added
            If DefaultExempt = True Then drr("gst") = 0
            ' Math.Round with no mode rounds a midpoint to the even neighbour.
            drr("Total") = Math.Round(Val(drr("Total") & ""), 2)
            drr("Subtotal") = Math.Round(Val(drr("Subtotal") & ""), 2)
            drr("GST") = Math.Round(Val(drr("GST") & ""), 2)
            drr("Freight") = Math.Round(Val(drr("Freight") & ""), 2)

        Catch ex As Exception
            ' Any failure, including an empty PbstransDT or an unparsable number, is reported and
            ' marked as a format error.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            ' Runs on every exit path, including the early Exit Sub after a failed customer check.
            If dr IsNot Nothing Then dr.Close()
        End Try

    End Sub

End Class
