' Imports web-order export files into this control's transaction tables. Each method reads a
' quoted, comma-separated file line by line, turns each line into a pipe-split field array, writes
' header values into PbstransDT.Rows(0) and adds one StktransDT item row per data line. Failures
' set PbstransDT.TableName to a message starting with "!" and stop the read, so the outcome is
' read from TableName. The first data line decides the customer for the whole file, while each
' later line overwrites the header row with its own values. Option Compare Text makes the string
' comparisons and default InStr calls here case-insensitive.
Option Compare Text

Imports System.IO

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Reads an FS-format export whose data lines must have exactly 29 fields. PbstransDT must
    ''' already hold a row at index 0, because every header value is written into Rows(0) rather
    ''' than into a new row.
    ''' </summary>
    Sub importFSWebOrder(OrderFilename)

        Dim out As StreamReader = Nothing
        Try
            ' FileShare.ReadWrite lets the file open even while another process still has it open
            ' for writing.
            Dim fs As FileStream = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            out = New StreamReader(fs)
            Dim linetext As String = ""
            Dim Custcode As String = ""
            Dim Customer_Exists As Boolean = False


            ' This is the three-character sequence quote, comma, quote, which separates two quoted
            ' fields.
            Dim buyerID As String = Chr(34) + Chr(44) + Chr(34).ToString

            ' Peek returns -1 at end of stream, so the loop runs once for each remaining line.
            While out.Peek >= 0
                linetext = UCase(out.ReadLine)
                ' As an example of the normalisation, "A",{},"B" becomes "A","","B" and then A||B,
                ' so an empty {} field still keeps its own slot when the line is split.
                linetext = linetext.Replace(",{},", ",""" & Chr(34) & ",")
                linetext = linetext.Replace(buyerID, "|")
                ' The only quotes left here are the ones at the start and end of the line, so
                ' removing them leaves a bare pipe-separated line.
                linetext = linetext.Replace(Chr(34), "")

                ' check for title with no orders
                Dim W As String = "ORDERID,ADDRESS1,ADDRESS2"
                Dim v As String = "ORDERID|ADDRESS1|ADDRESS2"
                ' Comparing against Nothing is true only for a non-empty line. A header line is
                ' skipped in either its comma form or its pipe form, whichever the quote
                ' replacement left.
                If linetext > Nothing And InStr(UCase(linetext), W, CompareMethod.Text) = 0 And InStr(UCase(linetext), v, CompareMethod.Text) = 0 Then

                    ' Any comma left at this point sits inside a field value, so SMITH, J becomes
                    ' SMITH J before the split.
                    linetext = linetext.Replace(",", "")

                    Dim DL() As String = linetext.Split("|")
                    ' A line with any other field count marks the whole import "!Format Incorrect"
                    ' and stops reading. Item rows already added to StktransDT stay in the table.
                    If DL.Length <> 29 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If

                    ' DL(9) is read as year in characters 1-4, month in 6-7 and day in 9-10. It is
                    ' rebuilt as day/month/year before the comparison.
                    If IsDate(Trim(DL(9) & "")) Then
                        Dim Checkdate As String = ""
                        Checkdate = Mid(DL(9), 9, 2) + "/"
                        Checkdate = Checkdate + (Mid(DL(9), 6, 2)) + "/"
                        Checkdate = Checkdate + (Mid(DL(9), 1, 4))

                        If IsDate(Checkdate) Then
                            ' An order dated on or before dateOnlyAfter stops the whole import, so
                            ' the boundary day itself is excluded.
                            If CDate(Checkdate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If

                    Dim OrderNo As String = Trim(DL(0) & "")
                    ' A duplicate order number stops the whole file, not just this line.
                    If CheckIfOrderExists(OrderNo) = True Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If


                    ' The customer is looked up only for the first data line, and every later line
                    ' reuses the same Custcode. A result starting with "!" is an error message; it
                    ' is shown to the user and stored as the TableName.
                    If Customer_Exists = False Then
                        Custcode = CheckCustomerExists(DL, False)
                        Customer_Exists = True
                        If Mid(Custcode, 1, 1) = "!" Then
                            MsgBox(Custcode)
                            PbstransDT.TableName = Custcode
                            Exit While
                        End If
                    End If

                    ' Each address part is cut to 40 characters before the parts are combined.
                    Dim Address1 As String = Trim(Mid(DL(1), 1, 40) & "")
                    Dim Address2 As String = Trim(Mid(DL(2), 1, 40) & "")
                    Dim Address3 As String = Trim(Mid(DL(3), 1, 40) & "")

                    Dim DelAd1 As String = Trim(Mid(DL(4), 1, 40) & "")
                    Dim DelAd2 As String = Trim(Mid(DL(5), 1, 40) & "")
                    Dim DelAd3 As String = Trim(Mid(DL(6), 1, 40) & "")
                    Dim DelAd11 As String = Trim(Mid(DL(20), 1, 40) & "")
                    Dim DelAd12 As String = Trim(Mid(DL(21), 1, 40) & "")
                    Dim DelAd13 As String = Trim(Mid(DL(22), 1, 40) & "")
                    Dim DelAd21 As String = Trim(Mid(DL(23), 1, 40) & "")
                    Dim DelAd22 As String = Trim(Mid(DL(24), 1, 40) & "")
                    Dim DelAd23 As String = Trim(Mid(DL(25), 1, 40) & "")

                    PbstransDT.Rows(0)("UID") = 0
                    PbstransDT.Rows(0)("CustCode") = Custcode
                    PbstransDT.Rows(0)("BillTo") = Custcode
                    PbstransDT.Rows(0)("Name") = Trim(Mid(DL(8), 1, 40) & "")
                    PbstransDT.Rows(0)("Address1") = StrConv(Address1, VbStrConv.ProperCase)
                    PbstransDT.Rows(0)("Address2") = StrConv(Address2 + " " + Address3, VbStrConv.ProperCase)
                    PbstransDT.Rows(0)("Address3") = AbvCity(DelAd1) + " " + DelAd2 + " " + AbvCity(DelAd3)

                    If Len(PbstransDT.Rows(0)("Address2")) > 40 And Len(PbstransDT.Rows(0)("Address3")) < 40 Then
                        PbstransDT.Rows(0)("Address2") = StrConv(Address2, VbStrConv.ProperCase)
                        PbstransDT.Rows(0)("Address3") = StrConv(Address3, VbStrConv.ProperCase) + " " + AbvCity(DelAd1) + " " + DelAd2 + " " + AbvCity(DelAd3)
                    End If

                    ' This final cap applies even after the move above, so both lines end at no
                    ' more than 40 characters.
                    If Len(PbstransDT.Rows(0)("Address2")) > 40 Then PbstransDT.Rows(0)("Address2") = Mid(PbstransDT.Rows(0)("Address2"), 1, 40)
                    If Len(PbstransDT.Rows(0)("Address3")) > 40 Then PbstransDT.Rows(0)("Address3") = Mid(PbstransDT.Rows(0)("Address3"), 1, 40)

                    PbstransDT.Rows(0)("DelName") = PbstransDT.Rows(0)("Name")
                    ' The delivery address comes from DL(20) to DL(25) and is packed into three
                    ' lines by the same rules as the billing address.
                    PbstransDT.Rows(0)("DelAd1") = StrConv(DelAd11, VbStrConv.ProperCase)
                    PbstransDT.Rows(0)("DelAd2") = StrConv(DelAd12 + " " + DelAd13, VbStrConv.ProperCase)
                    PbstransDT.Rows(0)("DelAd3") = AbvCity(DelAd21) + " " + DelAd22 + " " + AbvCity(DelAd23)

                    If Len(PbstransDT.Rows(0)("DelAd2")) > 40 And Len(PbstransDT.Rows(0)("DelAd3")) < 40 Then
                        PbstransDT.Rows(0)("DelAd2") = StrConv(DelAd12, VbStrConv.ProperCase)
                        PbstransDT.Rows(0)("DelAd3") = StrConv(DelAd13, VbStrConv.ProperCase) + " " + AbvCity(DelAd21) + " " + DelAd22 + " " + AbvCity(DelAd23)
                    End If

                    If Len(PbstransDT.Rows(0)("DelAd2")) > 40 Then PbstransDT.Rows(0)("DelAd2") = Mid(PbstransDT.Rows(0)("DelAd2"), 1, 40)
                    If Len(PbstransDT.Rows(0)("DelAd3")) > 40 Then PbstransDT.Rows(0)("DelAd3") = Mid(PbstransDT.Rows(0)("DelAd3"), 1, 40)

                    ' Date and DueDate are set to the import day, not to the order date held in
                    ' DL(9).
                    PbstransDT.Rows(0)("OrderNo") = Trim(Mid(DL(0), 1, 40) & "")
                    PbstransDT.Rows(0)("Date") = Format(Now.Date, "dd/MM/yyyy")
                    PbstransDT.Rows(0)("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    PbstransDT.Rows(0)("Reference") = "pbs2web"
                    ' SalesMan takes whatever item is currently selected in cboOrderDef.
                    PbstransDT.Rows(0)("SalesMan") = cboOrderDef.SelectedItem

                    Dim msg As String = ""
                    ' One phone number is shown when the biller and recipient numbers match;
                    ' otherwise both are listed.
                    If Trim(DL(26) & "") = Trim(DL(27) & "") Then
                        msg = "Phone: " + Trim(DL(26) & "")
                    Else
                        msg = "BillerPhone: " + Trim(DL(26) & "") + " | RcptPhone: " + Trim(DL(27) & "")
                    End If
                    ' The Payment text and PmtMethod both take the first 10 characters of DL(19).
                    PbstransDT.Rows(0)("Message") = "InvSent: " + Trim(DL(17) & "") + " | BuyerID: " + Trim(DL(7) & "") + " | Payment: " + Trim(Mid(DL(19), 1, 10) & "")

                    PbstransDT.Rows(0)("Message") = Trim(PbstransDT.Rows(0)("Message") & "") + " | " + msg

                    ' Totals are left at zero, and nothing in this method recalculates them.
                    PbstransDT.Rows(0)("SubTotal") = 0
                    PbstransDT.Rows(0)("Freight") = 0
                    PbstransDT.Rows(0)("GST") = 0

                    PbstransDT.Rows(0)("Total") = 0

                    PbstransDT.Rows(0)("Status") = "F"
                    ' Status F for Filename

                    PbstransDT.Rows(0)("UserID") = "pbs2web"

                    PbstransDT.Rows(0)("Paid") = 0
                    PbstransDT.Rows(0)("PmtMethod") = Trim(Mid(DL(19), 1, 10) & "")
                    PbstransDT.Rows(0)("EDIPartnerAdd") = Trim(DL(7) & "")

                    ' now add item
                    If Trim(DL(11) & "") <> "" Then
                        Dim newrow As DataRow = StktransDT.NewRow
                        Dim Checkit As String
                        Checkit = LCase(Trim(DL(11) & ""))

                        Dim Part As String
                        Dim Refpart As String
                        ' If the lowered DL(11) contains item, the first two space-separated words
                        ' become Part and RefPart, so abc12 itemx gives ABC12 and ITEMX. A value
                        ' with no space makes Split return one element, so index 1 throws and the
                        ' Catch marks the file "!Format Incorrect". Any other value is upper-cased
                        ' and used whole for both fields.
                        If InStr(Checkit, "item") > 0 Then
                            Part = UCase(Checkit.Split(" ")(0))
                            Refpart = UCase(Checkit.Split(" ")(1))
                        Else
                            Part = UCase(Trim(DL(11) & ""))
                            Refpart = UCase(Trim(DL(11) & ""))
                        End If
                        newrow("UID") = 0
                        ' Lne is 1 for every item row, so items from separate lines share the same
                        ' line number.
                        newrow("Lne") = 1
                        newrow("Part") = Part
                        newrow("RefPart") = Refpart
                        newrow("Description") = Trim(Mid(DL(12), 1, 200) & "")
                        newrow("Status") = "F"

                        ' Val reads the leading number and gives 0 for blank or non-numeric text.
                        ' In this format the quantity is DL(14).
                        newrow("Ord") = Val(DL(14) & "")
                        newrow("Supp") = Val(DL(14) & "")
                        newrow("B/O") = 0
                        newrow("RefPrice") = Val(DL(15) & "")
                        newrow("Disc") = "0"
                        newrow("Price") = Val(DL(15) & "")
                        ' A blank price or quantity counts as 0. E.g. 2 x 12.50 gives 25.
                        newrow("Nett") = Val(DL(15) & "") * Val(DL(14) & "")
                        ' StoreID takes the first 10 characters of DL(10).
                        newrow("StoreID") = Trim(Mid(DL(10), 1, 10) & "")

                        StktransDT.Rows.Add(newrow)
                    End If

                End If
            End While
            out.Close()
        Catch ex As Exception
            ' Any exception, such as a missing Rows(0) or an unreadable file, is shown to the user
            ' and reported as "!Format Incorrect".
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            ' Closing here covers the exception path, where the Close inside the Try was never
            ' reached.
            If out IsNot Nothing Then out.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Reads a Fox-format export of exactly 20 fields per data line and fills the same Rows(0)
    ''' header and item rows. It then has CalcPbstransTotals compute the totals using a credit flag.
    ''' </summary>
    Sub importFoxWebOrder(OrderFilename)

        Dim out As StreamReader = Nothing
        Try
            Dim fs As FileStream = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            out = New StreamReader(fs)
            Dim linetext As String = ""
            Dim Custcode As String = ""
            Dim Customer_Exists As Boolean = False


            Dim buyerID As String = Chr(34) + Chr(44) + Chr(34).ToString
            ' iscredit is held as the text "False" or "True". It is passed to CheckCustomerExists,
            ' NetObj.fnTrue and CalcPbstransTotals.
            Dim iscredit As String = "False"

            While out.Peek >= 0
                linetext = UCase(out.ReadLine)
                linetext = linetext.Replace(",{},", ",""" & Chr(34) & ",")
                linetext = linetext.Replace(buyerID, "|")
                linetext = linetext.Replace(Chr(34), "")

                ' check for title with no orders
                Dim W As String = "ORDERID,ADDRESS1,ADDRESS2"
                Dim v As String = "ORDERID|ADDRESS1|ADDRESS2"
                If linetext > Nothing And InStr(UCase(linetext), W, CompareMethod.Text) = 0 And InStr(UCase(linetext), v, CompareMethod.Text) = 0 Then

                    linetext = linetext.Replace(",", "")

                    ' foxweb is the most complicated of the 3 systems, it has a couple of additional rows to the record
                    ' row 18 and 19 contain a date of formation and payment method

                    Dim DL() As String = linetext.Split("|")
                    ' Fox lines must have 20 fields. Any other count stops the read with "!Format
                    ' Incorrect", as in the FS import.
                    If DL.Length <> 20 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If

                    ' Check date 
                    If IsDate(Trim(DL(9) & "")) Then
                        Dim Checkdate As String = ""
                        Checkdate = Mid(DL(9), 9, 2) + "/"
                        Checkdate = Checkdate + (Mid(DL(9), 6, 2)) + "/"
                        Checkdate = Checkdate + (Mid(DL(9), 1, 4))

                        If IsDate(Checkdate) Then
                            If CDate(Checkdate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If

                    Dim Address1 As String = Trim(Mid(DL(1), 1, 40) & "")
                    Dim Address2 As String = Trim(Mid(DL(2), 1, 40) & "")
                    Dim Address3 As String = Trim(Mid(DL(3), 1, 40) & "")

                    Dim DelAd1 As String = Trim(Mid(DL(4), 1, 40) & "")
                    Dim DelAd2 As String = Trim(Mid(DL(5), 1, 40) & "")
                    Dim DelAd11 As String = Trim(Mid(DL(6), 1, 40) & "")

                    ' DL(6) goes through AbvCity before it is used in both the credit test and
                    ' Address3.
                    DelAd11 = AbvCity(DelAd11)

                    Dim OrderNo As String = Trim(DL(0) & "")
                    ' A blank order number ends the read quietly, without setting an error
                    ' TableName.
                    If OrderNo = "" Then
                        Exit While
                    End If

                    If CheckIfOrderExists(OrderNo) = True Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If

                    If Customer_Exists = False Then
                        ' Only "(AUS)" after AbvCity leaves iscredit as "False". Any other value,
                        ' including a blank one, sets it to "True" before the customer lookup.
                        If UCase(DelAd11) = "(AUS)" Then
                        Else
                            iscredit = "True"
                        End If
                        Custcode = CheckCustomerExists(DL, iscredit)
                        Customer_Exists = True
                        If Mid(Custcode, 1, 1) = "!" Then
                            MsgBox(Custcode)
                            PbstransDT.TableName = Custcode
                            ' Return is used here rather than Exit While, so CalcPbstransTotals is
                            ' skipped when the customer lookup fails. Finally still closes the
                            ' reader.
                            Return
                        End If

                        ' For a customer not already flagged, getGSTStatus can still turn the flag
                        ' on. Assigning the Boolean True to this String stores the text "True".
                        If NetObj.fnTrue(iscredit) = False Then
                            Dim hasgst As Boolean = getGSTStatus(Custcode)
                            If hasgst = True Then
                                iscredit = True
                            End If
                        End If
                    End If

                    PbstransDT.Rows(0)("UID") = 0
                    PbstransDT.Rows(0)("CustCode") = Custcode
                    PbstransDT.Rows(0)("BillTo") = Custcode
                    PbstransDT.Rows(0)("Name") = Trim(Mid(DL(8), 1, 40) & "")
                    PbstransDT.Rows(0)("Address1") = Trim(StrConv(Address1, VbStrConv.ProperCase) & "")
                    PbstransDT.Rows(0)("Address2") = Trim(StrConv(Address2 + " " + Address3, VbStrConv.ProperCase) & "")

                    ' Trim removes the trailing spaces left when DL(5) or DL(6) is blank.
                    PbstransDT.Rows(0)("Address3") = Trim(AbvCity(DelAd1) + " " + DelAd2 + " " + DelAd11 + "")

                    If Len(PbstransDT.Rows(0)("Address2")) > 40 And Len(PbstransDT.Rows(0)("Address3")) < 40 Then
                        PbstransDT.Rows(0)("Address2") = StrConv(Address2, VbStrConv.ProperCase)
                        PbstransDT.Rows(0)("Address3") = StrConv(Address3, VbStrConv.ProperCase) + " " + AbvCity(DelAd1) + " " + DelAd2 + " " + DelAd11
                    End If

                    If Len(PbstransDT.Rows(0)("Address2")) > 40 Then PbstransDT.Rows(0)("Address2") = Mid(PbstransDT.Rows(0)("Address2"), 1, 40)
                    If Len(PbstransDT.Rows(0)("Address3")) > 40 Then PbstransDT.Rows(0)("Address3") = Mid(PbstransDT.Rows(0)("Address3"), 1, 40)

                    PbstransDT.Rows(0)("DelName") = PbstransDT.Rows(0)("Name")
                    ' The delivery lines are copies of the finished billing lines, so they carry
                    ' the same 40-character limits.
                    PbstransDT.Rows(0)("DelAd1") = PbstransDT.Rows(0)("Address1")
                    PbstransDT.Rows(0)("DelAd2") = PbstransDT.Rows(0)("Address2")
                    PbstransDT.Rows(0)("DelAd3") = PbstransDT.Rows(0)("Address3")


                    PbstransDT.Rows(0)("OrderNo") = Trim(Mid(DL(0), 1, 40) & "")
                    PbstransDT.Rows(0)("Date") = Format(Now.Date, "dd/MM/yyyy")
                    PbstransDT.Rows(0)("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    PbstransDT.Rows(0)("Reference") = "pbs2web"
                    PbstransDT.Rows(0)("SalesMan") = "WEB"

                    ' Only the first 10 characters of DL(18) are kept for the message.
                    Dim SOrderDate As String = Trim(DL(18) & "")
                    If SOrderDate.Length > 10 Then
                        SOrderDate = Trim(Mid(DL(18), 1, 10) & "")
                    End If

                    PbstransDT.Rows(0)("Message") = "TransCreated: " + SOrderDate + " | BuyerID: " + Trim(DL(7) & "") + " | Payment: " + Trim(Mid(DL(19), 1, 10) & "")

                    PbstransDT.Rows(0)("SubTotal") = 0

                    PbstransDT.Rows(0)("Freight") = 0.0
                    PbstransDT.Rows(0)("GST") = 0

                    PbstransDT.Rows(0)("Total") = 0

                    PbstransDT.Rows(0)("Status") = "F"
                    ' Status F for Filename

                    PbstransDT.Rows(0)("UserID") = "pbs2web"
                    PbstransDT.Rows(0)("Paid") = 0
                    PbstransDT.Rows(0)("PmtMethod") = Trim(Mid(DL(19), 1, 10) & "")
                    PbstransDT.Rows(0)("Courier") = ""
                    PbstransDT.Rows(0)("EDIPartnerAdd") = Trim(DL(7) & "")

                    ' now add item
                    If Trim(DL(11) & "") <> "" Then
                        Dim newrow As DataRow = StktransDT.NewRow

                        newrow("UID") = 0
                        newrow("Lne") = 1
                        newrow("Part") = Trim(DL(11) & "")
                        newrow("RefPart") = Trim(DL(11) & "")
                        newrow("Description") = Trim(Mid(DL(12), 1, 200) & "")
                        newrow("Status") = "F"

                        ' The quantity is DL(13) in this format, whereas the FS import reads
                        ' DL(14).
                        newrow("Ord") = Val(DL(13) & "")
                        newrow("Supp") = Val(DL(13) & "")
                        newrow("B/O") = 0
                        newrow("RefPrice") = Val(DL(15) & "")
                        newrow("Disc") = "0"
                        newrow("Price") = Val(DL(15) & "")
                        newrow("Nett") = Val(DL(15) & "") * Val(DL(13) & "")
                        ' StoreID is "p2w" followed by up to 10 characters of the buyer ID in
                        ' DL(7).
                        newrow("StoreID") = "p2w" + Trim(Mid(DL(7), 1, 10) & "")

                        StktransDT.Rows.Add(newrow)
                    End If

                End If
            End While
            out.Close()
            ' This also runs after any Exit While, so totals are calculated even when TableName
            ' holds an error such as "!Order Exists".
            CalcPbstransTotals(PbstransDT, StktransDT, iscredit)


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            If out IsNot Nothing Then out.Close()
        End Try

    End Sub

End Class
