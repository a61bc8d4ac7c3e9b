' Imports a pipe-delimited order file into the single header row of PbstransDT and into new line
' rows of StktransDT, then works out the order's subtotal, GST, freight and total. Each data line
' must have 29 fields, a date after dateOnlyAfter and an order ID not already present; any failure
' sets PbstransDT.TableName to a message starting with "!" and stops reading. The customer is
' resolved once, from the first accepted line, through CheckCustomerExists and getGSTStatus, and
' that decides GST exemption for the whole order. Header fields are rewritten from every line
' while item amounts accumulate into Total, and the GST arithmetic runs once after the loop.
Option Compare Text
Imports Tyro.Integ.Client
Imports System.Data.SqlClient
Imports System.Web.Services
Imports PeachApp
Imports PdfPrintingNet



Imports System
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Windows.Forms


Imports Microsoft.Reporting.WinForms
Imports System.IO
Imports System.Net.Http



Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Expects PbstransDT to already hold a row at index 0, because every line writes into Rows(0)
    ''' instead of adding a header row. Callers learn the outcome from PbstransDT.TableName, which
    ''' this method changes only on failure.
    ''' </summary>
    Public Sub importToolBarnOrder(OrderFilename)
        Dim sr As StreamReader = Nothing
        Try

            ' FileShare.ReadWrite lets the file be opened even while another process still has it
            ' open for writing.
            Dim fs As New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(fs)
            Dim OneLine As String

            Dim x As String = ""
            Dim s() As String
            Dim CustCode As String = ""

            Dim bool As Boolean
            Dim PbsRow As DataRow
            Dim StktransRow As DataRow
            Dim OrderID As String = ""
            Dim ExemptGst As String
            Dim CheckExemptGst As String
            ' bool records whether the customer has been resolved. CheckExemptGst holds the
            ' exemption as the text True or False, so it can be passed on and later converted with
            ' CBool.
            bool = False
            CheckExemptGst = "False"

            While sr.Peek >= 0
                OneLine = UCase(sr.ReadLine)
                Dim ToCheckBefore As String = "ORDERID|ADDRESS1|ADDRESS2"
                ' Blank lines and the column-heading line, recognised by the text
                ' ORDERID|ADDRESS1|ADDRESS2, are skipped. Lines were upper-cased first, so this
                ' test and the payment keywords match in any case.
                If OneLine > Nothing And InStr(UCase(OneLine), ToCheckBefore, CompareMethod.Text) = 0 Then

                    ' Commas are stripped before splitting, so a value such as 1,250.00 becomes
                    ' 1250.00 and Val reads all of it.
                    OneLine = OneLine.Replace(",", "")

                    s = OneLine.Split(Chr(124))
                    ' Exactly 29 fields (indexes 0 to 28) are required; a missing column or a pipe
                    ' inside a value ends the import.
                    If s.Length <> 29 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If
                    If IsDate(Trim(s(9) & "")) Then
                        Dim DateStringHere As String = ""
                        ' Rebuilds a YYYY-MM-DD value as DD/MM/YYYY by taking characters 9-10, 6-7
                        ' and 1-4.
                        DateStringHere = Mid(s(9), 9, 2) + "/"
                        DateStringHere = DateStringHere + Mid(s(9), 6, 2) + "/"
                        DateStringHere = DateStringHere + Mid(s(9), 1, 4)
                        If IsDate(DateStringHere) Then
                            ' An order dated on or before the dateOnlyAfter setting stops the
                            ' import.
                            If DateStringHere <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If

                    OrderID = Trim(s(0) & "")

                    ' This check runs for every line, using that line's own order ID.
                    If CheckIfOrderExists(OrderID) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    Else
                        'OK to proceed
                    End If
                    ExemptGst = "true"
                    ExemptGst = Trim(s(27) & "")
                    ' Customer lookup and GST exemption are settled on the first accepted line
                    ' only; later lines reuse CustCode and CheckExemptGst.
                    If Not bool Then

                        If LCase(ExemptGst) = "true" Or ExemptGst = "1" Then
                            CheckExemptGst = "True"
                        End If

                        CustCode = CheckCustomerExists(s, CheckExemptGst)
                        bool = True
                        ' A customer code starting with ! is an error message. It is shown and
                        ' stored as the table name, and the method returns at once, with Finally
                        ' closing the reader.
                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox(CustCode)
                            PbstransDT.TableName = CustCode
                            Exit Sub
                        End If
                        ' When the file does not mark the order exempt, the customer's stored GST
                        ' status can still make it exempt. Assigning True to the string stores the
                        ' text True.
                        If fnTrue(CheckExemptGst) = False Then
                            Dim getTrue As Boolean = getGSTStatus(CustCode)
                            If getTrue Then
                                CheckExemptGst = True
                            End If
                        End If

                    End If

                    Dim custAdd1 As String
                    Dim custAdd2 As String
                    Dim custAdd3 As String
                    Dim custAdd4 As String
                    Dim custAdd5 As String

                    Dim custSuburb As String

                    Dim delAdd1 As String
                    Dim delAdd2 As String
                    Dim delAdd3 As String
                    Dim delAdd4 As String
                    Dim delAdd5 As String
                    Dim delSuburb As String

                    ' Every address part is cut to 40 characters. Field 4 is the state, field 5
                    ' the postcode, and the suburb goes through AbvCity.
                    custAdd1 = Trim(Mid(s(1), 1, 40) & "")
                    custAdd2 = Trim(Mid(s(2), 1, 40) & "")
                    custAdd3 = Trim(Mid(s(3), 1, 40) & "")
                    custAdd4 = UCase(Trim(Mid(s(4), 1, 40) & "")) 'state
                    custAdd5 = Trim(Mid(s(5), 1, 40) & "") 'postcode
                    custSuburb = Trim(Mid(s(6), 1, 40) & "")
                    custSuburb = UCase(AbvCity(custSuburb))
                    delAdd1 = Trim(Mid(s(20), 1, 40) & "")
                    delAdd2 = Trim(Mid(s(21), 1, 40) & "")
                    delAdd3 = Trim(Mid(s(22), 1, 40) & "")
                    delAdd4 = UCase(Trim(Mid(s(23), 1, 40) & ""))
                    delAdd5 = Trim(Mid(s(24), 1, 40) & "")
                    delSuburb = Trim(Mid(s(25), 1, 40) & "")
                    delSuburb = UCase(AbvCity(delSuburb))

                    PbsRow = PbstransDT.Rows(0)
                    PbsRow("UID") = 0
                    PbsRow("CustCode") = CustCode
                    PbsRow("BillTo") = CustCode
                    PbsRow("Name") = Trim(Mid(s(8), 1, 40) & "")
                    PbsRow("Address1") = StrConv(custAdd1, 3)
                    PbsRow("Address2") = StrConv((custAdd2 & " " & custAdd3), 3)
                    PbsRow("Address3") = custAdd4 & " " & custAdd5 & " " & custSuburb
                    ' If the joined Address2 is over 40 characters and Address3 is under 40, the
                    ' third address part moves to the front of Address3 instead. Both are then cut
                    ' to 40 characters. StrConv mode 3 gives proper case.
                    If Len(PbsRow("Address2")) > 40 And Len(PbsRow("Address3")) < 40 Then
                        PbsRow("Address2") = StrConv(custAdd2, 3)
                        PbsRow("Address3") = StrConv(custAdd3, 3) & " " & custAdd4 & " " & custAdd5 & " " & custSuburb
                    End If
                    If Len(PbsRow("Address2")) > 40 Then PbsRow("Address2") = Mid(PbsRow("Address2"), 1, 40)
                    If Len(PbsRow("Address3")) > 40 Then PbsRow("Address3") = Mid(PbsRow("Address3"), 1, 40)
                    PbsRow("DelName") = PbsRow("Name")
                    PbsRow("DelAd1") = StrConv(delAdd1, 3)
                    PbsRow("DelAd2") = StrConv((delAdd2 & " " & delAdd3), 3)

                    PbsRow("DelAd3") = delAdd4 & " " & delAdd5 & " " & delSuburb
                    ' Same overflow rule as the billing address, applied to the delivery fields 20
                    ' to 25.
                    If Len(PbsRow("DelAd2")) > 40 And Len(PbsRow("DelAd3")) < 40 Then
                        PbsRow("DelAd2") = StrConv(delAdd2, 3)
                        PbsRow("DelAd3") = StrConv(delAdd3, 3) & " " & delAdd4 & " " & delAdd5 & " " & delSuburb
                    End If
                    If Len(PbsRow("DelAd2")) > 40 Then PbsRow("DelAd2") = Mid(PbsRow("DelAd2"), 1, 40)
                    If Len(PbsRow("DelAd3")) > 40 Then PbsRow("DelAd3") = Mid(PbsRow("DelAd3"), 1, 40)

                    PbsRow("OrderNo") = Trim(Mid(s(0), 1, 40) & "")
                    ' Date and due date are today's date, not the order date read from field 9.
                    PbsRow("Date") = Format(Now.Date, "dd/MM/yyyy")

                    PbsRow("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    PbsRow("Reference") = "pbs2web"

                    PbsRow("SalesMan") = UCase(cboOrderDef.SelectedItem)
                    Dim OrderNo As String
                    OrderNo = Trim(s(18) & "")
                    If OrderNo.Length > 10 Then OrderNo = Trim(Mid(s(18), 1, 10) & "")
                    PbsRow("Message") = "TransCreated: " & OrderNo & " | BuyerID: " & Trim(s(7) & "") & " | Payment: " & Trim(Mid(s(19), 1, 10) & "")
                    PbsRow("Freight") = Val(s(26) & "")
                    PbsRow("Status") = "F"
                    PbsRow("UserID") = "pbs2web"
                    PbsRow("PmtMethod") = Trim(Mid(s(19), 1, 10) & "")
                    PbsRow("Area") = ""
                    ' When csgnActive is set, field 28 supplies the area, falling back to
                    ' PrimaryArea when it is blank.
                    If csgnActive Then
                        Dim areaStr As String = Trim(Mid(s(28), 1, 10) & "")
                        If areaStr = "" Then
                            PbsRow("Area") = PrimaryArea
                        Else
                            PbsRow("Area") = areaStr
                        End If
                    End If

                    Dim perCardType As String = UCase(xtrim(s(19)))
                    ' The payment text becomes a numeric code only when the transaction-type panel
                    ' is shown and Invoice is chosen. Once a keyword matches, perCardType becomes
                    ' a single digit, so later keywords no longer match and the first one in this
                    ' order wins: PAYPAL VISA gives 6.
                    If pnlTransType.Visible And radInvoice.Checked Then
                        If InStr(perCardType, "PAYPAL", CompareMethod.Text) > 0 Then perCardType = 6
                        If InStr(perCardType, "WIRETRANSFER", CompareMethod.Text) > 0 Then perCardType = 7
                        If InStr(perCardType, "PAYONPICKUP", CompareMethod.Text) > 0 Then perCardType = 6

                        If InStr(perCardType, "VISA", CompareMethod.Text) > 0 Then perCardType = 5
                        If InStr(perCardType, "MASTERCARD", CompareMethod.Text) > 0 Then perCardType = 4

                        If InStr(perCardType, "PAYNOW", CompareMethod.Text) > 0 Then perCardType = 6


                        If InStr(perCardType, "UNKNOWN", CompareMethod.Text) > 0 Then perCardType = 6
                        If InStr(perCardType, "OTHER", CompareMethod.Text) > 0 Then perCardType = 6


                        If InStr(perCardType, "EFTPOS", CompareMethod.Text) > 0 Then perCardType = 2
                        If InStr(perCardType, "CASH", CompareMethod.Text) > 0 Then perCardType = 1

                        ' Text longer than one character that matched no keyword, or empty text,
                        ' gives 9. A ticked chkAccount forces 9 regardless.
                        If Len(Trim(perCardType)) > 1 Or perCardType = "" Then perCardType = 9
                        If chkAccount.Checked = True Then perCardType = 9
                        PbsRow("PmtMethod") = perCardType
                    End If

                    PbsRow("EDIPartnerAdd") = Trim(s(7) & "")

                    ' A line item is added only when field 11 names a part, and every item gets
                    ' line number 1. Field 13 is the quantity for both ordered and supplied.
                    If Trim(s(11) & "") <> "" Then
                        StktransRow = StktransDT.NewRow
                        StktransRow("UID") = 0
                        StktransRow("Lne") = 1
                        StktransRow("Part") = Trim(s(11) & "")
                        StktransRow("RefPart") = Trim(s(11) & "")
                        StktransRow("Description") = Trim(Mid(s(12), 1, 200) & "")
                        StktransRow("Status") = "F"
                        StktransRow("Ord") = Val(s(13) & "")
                        StktransRow("Supp") = Val(s(13) & "")

                        StktransRow("B/O") = 0
                        StktransRow("RefPrice") = Val(s(15) & "")
                        StktransRow("Disc") = "0"
                        StktransRow("Price") = Val(s(15) & "")
                        ' Price times quantity: 12.50 and 2 give a Nett of 25. The string
                        ' multiplication converts both fields to numbers, so non-numeric text
                        ' raises an exception that reaches the Catch block.
                        StktransRow("Nett") = Val((s(15) * s(13)) & "")
                        StktransRow("StoreID") = Trim(Mid(s(10), 1, 10) & "")

                        ' Total accumulates item Nett values from all lines in the one header row.
                        PbsRow("Total") = Val(PbsRow("Total") & "") + Val(StktransRow("Nett") & "")
                        StktransDT.Rows.Add(StktransRow)

                    End If
                End If

            End While

            ' Also reached after an early Exit While, so the totals below are computed from
            ' whatever was read.
            sr.Close()
            PbsRow = PbstransDT.Rows(0)
            ' With GST-inclusive prices, GST is one eleventh of the total: 110.00 gives a subtotal
            ' of 100.00 and GST of 10.00.
            If gstInc Then
                PbsRow("Subtotal") = Val(PbsRow("Total") & "") / 1.1
                PbsRow("gst") = Val(PbsRow("Total") & "") - Val(PbsRow("Subtotal") & "")

            ElseIf Not CBool(CheckExemptGst) Then
                ' Prices exclude GST. For example, a total of 100.00 gives a subtotal of 100.00,
                ' GST of 10.00 and a total of 110.00.
                PbsRow("Subtotal") = Val(PbsRow("Total") & "")
                PbsRow("Total") = Val(PbsRow("Subtotal") & "") * 1.1
                PbsRow("gst") = Val(PbsRow("Total") & "") - Val(PbsRow("Subtotal") & "")
            End If
            ' An exempt order overrides either branch above: subtotal equals total, GST is zero
            ' and the tax number reads EXEMPT.
            If CheckExemptGst Then
                PbsRow("Subtotal") = Val(PbsRow("Total") & "")
                PbsRow("gst") = 0
                PbsRow("Taxnumber") = "EXEMPT"
            End If

            Dim freightGst As Double
            ' Freight is added to Total in every case. Its GST share is added only for a
            ' non-exempt order with FreightGstInc set; freight of 11.00 adds 1.00 GST.
            If Val(PbsRow("freight") & "") > 0 Then

                freightGst = 0
                If Not CBool(CheckExemptGst) And FreightGstInc Then
                    freightGst = Val(PbsRow("freight") & "") - (Val(PbsRow("freight") & "") / 1.1)
                    PbsRow("gst") = Val(PbsRow("gst") & "") + freightGst
                    PbsRow("Total") = Val(PbsRow("Total") & "") + Val(PbsRow("freight") & "")
                Else
                    PbsRow("Total") = Val(PbsRow("Total") & "") + Val(PbsRow("freight") & "")
                End If
            End If

            ' Clears GST again for exempt orders, so no freight GST stays on them.
            If CheckExemptGst = True Then
                PbsRow("gst") = 0
            End If

            ' Money fields are rounded to two decimals only here, so the sums above keep full
            ' precision.
            PbsRow("Total") = Math.Round(Val(PbsRow("Total") & ""), 2)
            PbsRow("Subtotal") = Math.Round(Val(PbsRow("Subtotal") & ""), 2)
            PbsRow("GST") = Math.Round(Val(PbsRow("GST") & ""), 2)
            PbsRow("Freight") = Math.Round(Val(PbsRow("Freight") & ""), 2)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            ' Any exception, including a non-numeric field in the arithmetic, is shown and
            ' reported through the table name as a format error.
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            ' Covers the early Exit Sub and exception paths. Closing the StreamReader also closes
            ' the FileStream it wraps.
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Sub
End Class
