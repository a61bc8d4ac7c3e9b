' Works out the customer code for an incoming web order line and, when no matching customer
' exists, creates one. There is a separate routine for each order source, and they differ mainly
' in which fields of the split line they read. Each routine cleans the candidate code and looks it
' up in the Customer table of Pbs.mdb. On a miss it fills the first row of the shared CustomerDT
' table, serializes it through NetObj and sends it as an update, returning either a customer code
' or a message starting with "!". Helper routines read a customer's GST-exempt flag, test whether
' an order number is already recorded, and shorten Australian and New Zealand region names; Option
' Compare Text makes every = and > text comparison here case-insensitive.
Option Compare Text
Imports System.Math
Imports Microsoft.Reporting.WinForms
Imports RalreNor.Pbs2WebNewInvoice
Imports Tyro.NetApi

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    Function CheckCustomerExistseBayMethod(rawLne() As String, ExGst As String) As String
        Dim DS As DataSet = New DataSet
        Dim sqlstr As String
        Dim newCustCode As String

        ' Appending "" turns a Nothing element into an empty string before trimming and
        ' upper-casing.
        newCustCode = UCase(Trim(rawLne(1) & ""))


        ' A code typed in txtCustCode overrides the line's value and is not upper-cased; with this
        ' box checked a missing customer is reported rather than created.
        If chkCustCode.Checked Then
            newCustCode = Trim(txtCustCode.Text & "")
        End If
        ' Removes dashes, asterisks, hashes, spaces, ampersands and single quotes, so "AB-12 C"
        ' becomes "AB12C"; with quotes gone the value cannot close the SQL string literal early.
        newCustCode = newCustCode.Replace("-", "")
        newCustCode = newCustCode.Replace("*", "")
        newCustCode = newCustCode.Replace("#", "")
        newCustCode = newCustCode.Replace(" ", "")
        newCustCode = newCustCode.Replace("&", "")
        newCustCode = newCustCode.Replace("'", "")

        sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
        DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

        ' No tables at all is treated as a connection failure; an empty table means the code is
        ' unused and a new customer is built from the line.
        If DS.Tables.Count > 0 Then
            If DS.Tables(0).Rows.Count > 0 Then
                Return newCustCode
            Else
                If chkCustCode.Checked Then
                    Return "!Customer " & newCustCode & " Not found - Add to Peach then restart pbs2web program"
                End If

                Dim row As DataRow
                ' Uses the first row of the form-level CustomerDT as the record to send, so that
                ' table must already hold a row; columns not assigned below keep whatever that row
                ' held from earlier calls, including BillTo when its box is unchecked.
                row = CustomerDT.Rows(0)
                ' Codes longer than ten characters are replaced by the decimal text of their
                ' Integer hash, which has at most ten digits; a hash of -1234567890 becomes
                ' "-1234567890" and the next pass drops the sign, leaving "1234567890".
                If newCustCode.Length > 10 Then
                    newCustCode = newCustCode.GetHashCode()
                End If

                newCustCode = newCustCode.Replace("-", "")
                newCustCode = newCustCode.Replace("*", "")
                newCustCode = newCustCode.Replace("#", "")
                newCustCode = newCustCode.Replace(" ", "")
                newCustCode = newCustCode.Replace("&", "")
                newCustCode = newCustCode.Replace("'", "")

                ' Second lookup on the possibly hashed code: if it is already on file that
                ' customer is reused instead of inserting another; a missing table here falls
                ' through to the insert.
                sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
                DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        Return newCustCode
                    End If
                End If

                ' Names and addresses go through ProperCase, email and phone are lower-cased, and
                ' the uncleaned field 1 is kept as Drawer.
                row("CustCode") = UCase(newCustCode)
                row("Name") = StrConv(Trim(rawLne(2) & ""), VbStrConv.ProperCase)
                row("Address1") = StrConv(Trim(rawLne(5) & ""), VbStrConv.ProperCase)
                row("Address2") = StrConv(Trim(rawLne(6) & "") & " " & Trim(rawLne(7) & ""), VbStrConv.ProperCase)
                ' City "perth" and region "western australia" pass through AbvCity as "perth" and
                ' "WA", and the outer ProperCase turns the joined "perth WA" into "Perth Wa".
                row("Address3") = StrConv(AbvCity(Trim(rawLne(8) & "")) & " " & AbvCity(Trim(rawLne(10) & "")), VbStrConv.ProperCase)
                row("PCode") = Trim(rawLne(9) & "")
                row("Internet") = LCase(Trim(rawLne(4) & ""))
                row("Drawer") = Trim(rawLne(1) & "")
                row("RptCode") = UCase(cboOrderDef.Text)

                row("GSTExempt") = ExGst
                row("Phone") = LCase(Trim(rawLne(3) & ""))
                If chkBillTo.Checked And Trim(txtBillTo.Text & "") > "" Then
                    row("BillTo") = Trim(txtBillTo.Text & "")
                End If


                ' Reset clears the query result so the DataSet carries only CustomerDT, which the
                ' following steps address as table 0.
                DS.Reset()
                DS.Tables.Add(CustomerDT)
                Dim DXStr As String = ""
                ' A Double UID column is added if absent and moved to ordinal 0 before
                ' serializing, so the emitted data starts with that column.
                If Not DS.Tables(0).Columns.Contains("UID") Then
                    DS.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If

                DS.Tables(0).Columns("UID").SetOrdinal(0)


                ' The serialized text has every "<" replaced by a backtick and every "&" by "^"
                ' before it goes to UpdatePbsDataDX for the Customer table.
                DXStr = NetObj.CreateDXFromDataSet(DS)
                DXStr = DXStr.Replace("<", "`")


                DXStr = DXStr.Replace("&", "^")
                Dim retstr As String = NetObj.UpdatePbsDataDX(DXStr, "Customer", DBLcn, "pbs.mdb", serverIP, False, "")
                ' An update result beginning with "!" is returned unchanged as the error; any
                ' other result falls through to return the new code.
                If Mid(retstr, 1, 1) = "!" Then
                    Return retstr
                End If
            End If
        Else
            Return "!Cannot connect to database"
        End If
        Return newCustCode
    End Function

    ''' <summary>
    ''' Same flow as the eBay routine with a different layout: the code comes from field 3, or from
    ''' field 22 when the order definition is "netoman", which also selects the column mapping used
    ''' below.
    ''' </summary>
    Function CheckCustomerExistsNetoMethod(rawLne() As String, ExGst As String) As String
        Dim DS As DataSet = New DataSet
        Dim sqlstr As String
        Dim newCustCode As String

        newCustCode = UCase(Trim(rawLne(3) & ""))
        If LCase(cboOrderDef.Text) = "netoman" Then
            newCustCode = UCase(Trim(rawLne(22) & ""))
        End If

        If chkCustCode.Checked Then
            newCustCode = Trim(txtCustCode.Text & "")
        End If
        newCustCode = newCustCode.Replace("-", "")
        newCustCode = newCustCode.Replace("*", "")
        newCustCode = newCustCode.Replace("#", "")
        newCustCode = newCustCode.Replace(" ", "")
        newCustCode = newCustCode.Replace("&", "")
        newCustCode = newCustCode.Replace("'", "")

        sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
        DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

        If DS.Tables.Count > 0 Then
            If DS.Tables(0).Rows.Count > 0 Then
                Return newCustCode
            Else
                If chkCustCode.Checked Then
                    Return "!Customer " & newCustCode & " Not found - Add to Peach then restart pbs2web program"
                End If

                Dim row As DataRow
                row = CustomerDT.Rows(0)
                If newCustCode.Length > 10 Then
                    newCustCode = newCustCode.GetHashCode()
                End If

                newCustCode = newCustCode.Replace("-", "")
                newCustCode = newCustCode.Replace("*", "")
                newCustCode = newCustCode.Replace("#", "")
                newCustCode = newCustCode.Replace(" ", "")
                newCustCode = newCustCode.Replace("&", "")
                newCustCode = newCustCode.Replace("'", "")

                sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
                DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        Return newCustCode
                    End If
                End If


                ' netoman layout: name is fields 1 and 2 joined, replaced by field 3 when that is
                ' non-empty; email is 23, phone 24, and RptCode is fixed to NETO.
                If LCase(cboOrderDef.Text) = "netoman" Then
                    row("CustCode") = UCase(newCustCode)
                    row("Name") = StrConv(Trim(Trim(rawLne(1) & " " & Trim(rawLne(2) & ""))), VbStrConv.ProperCase)
                    If Trim(rawLne(3) & "") > "" Then
                        row("Name") = StrConv(Trim(rawLne(3) & ""), VbStrConv.ProperCase)
                    End If

                    row("Address1") = StrConv(Trim(rawLne(4) & ""), VbStrConv.ProperCase)
                    row("Address2") = StrConv(Trim(rawLne(5) & ""), VbStrConv.ProperCase)
                    ' Address3 is not proper-cased as a whole here; city "sydney" and region "nsw"
                    ' give "Sydney" and "nsw", and UCase makes the region "NSW", so the result is
                    ' "Sydney NSW".
                    row("Address3") = AbvCity(Trim(rawLne(6) & "")) & " " & UCase(AbvCity(Trim(rawLne(7) & "")))
                    row("PCode") = Trim(rawLne(8) & "")
                    row("Internet") = LCase(Trim(rawLne(23) & ""))
                    row("Drawer") = Trim(rawLne(22) & "")
                    row("RptCode") = UCase("NETO")
                    row("GSTExempt") = ExGst
                    row("Phone") = LCase(Trim(rawLne(24) & ""))
                Else
                    row("CustCode") = UCase(newCustCode)
                    row("Name") = StrConv(Trim(rawLne(4) & ""), VbStrConv.ProperCase)
                    row("Address1") = StrConv(Trim(rawLne(6) & ""), VbStrConv.ProperCase)
                    row("Address2") = StrConv(Trim(rawLne(7) & "") & " " & Trim(rawLne(8) & ""), VbStrConv.ProperCase)
                    row("Address3") = AbvCity(Trim(rawLne(9) & "")) & " " & AbvCity(Trim(rawLne(11) & ""))
                    row("PCode") = Trim(rawLne(10) & "")
                    row("Internet") = LCase(Trim(rawLne(5) & ""))
                    row("Drawer") = Trim(rawLne(3) & "")
                    row("RptCode") = UCase(cboOrderDef.Text)
                    row("GSTExempt") = ExGst
                End If
                If chkBillTo.Checked And Trim(txtBillTo.Text & "") > "" Then
                    row("BillTo") = Trim(txtBillTo.Text & "")
                End If

                DS.Reset()
                DS.Tables.Add(CustomerDT)
                Dim DXStr As String = ""
                If Not DS.Tables(0).Columns.Contains("UID") Then
                    DS.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If

                DS.Tables(0).Columns("UID").SetOrdinal(0)


                DXStr = NetObj.CreateDXFromDataSet(DS)
                DXStr = DXStr.Replace("<", "`")


                DXStr = DXStr.Replace("&", "^")
                Dim retstr As String = NetObj.UpdatePbsDataDX(DXStr, "Customer", DBLcn, "pbs.mdb", serverIP, False, "")
                If Mid(retstr, 1, 1) = "!" Then
                    Return retstr
                End If
            End If
        Else
            Return "!Cannot connect to database"
        End If
        Return newCustCode
    End Function


    Function CheckCustomerExistsMagnetoMethod(rawLne() As String, ExGst As String) As String
        Dim DS As DataSet = New DataSet
        Dim sqlstr As String
        Dim newCustCode As String

        newCustCode = UCase(Trim(rawLne(10) & ""))
        If chkCustCode.Checked Then
            newCustCode = Trim(txtCustCode.Text & "")
        End If
        newCustCode = newCustCode.Replace("-", "")
        newCustCode = newCustCode.Replace("*", "")
        newCustCode = newCustCode.Replace("#", "")
        newCustCode = newCustCode.Replace(" ", "")
        newCustCode = newCustCode.Replace("&", "")
        newCustCode = newCustCode.Replace("'", "")

        ' Unlike the eBay and Neto routines, an empty cleaned code falls back to the cleaned
        ' txtCustCode text even when the box is unchecked; if that is empty too, the lookup runs
        ' with an empty code.
        If newCustCode = "" Then newCustCode = Trim(txtCustCode.Text & "").Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

        sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
        DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

        If DS.Tables.Count > 0 Then
            If DS.Tables(0).Rows.Count > 0 Then
                Return newCustCode
            Else
                If chkCustCode.Checked Then
                    Return "!Customer " & newCustCode & " Not found - Add to Peach then restart pbs2web program"
                End If

                Dim row As DataRow
                row = CustomerDT.Rows(0)
                If newCustCode.Length > 10 Then
                    newCustCode = newCustCode.GetHashCode()
                End If

                newCustCode = newCustCode.Replace("-", "")
                newCustCode = newCustCode.Replace("*", "")
                newCustCode = newCustCode.Replace("#", "")
                newCustCode = newCustCode.Replace(" ", "")
                newCustCode = newCustCode.Replace("&", "")
                newCustCode = newCustCode.Replace("'", "")


                sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
                DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        Return newCustCode
                    End If
                End If

                row("CustCode") = UCase(newCustCode)
                row("Name") = StrConv(Trim(rawLne(11) & ""), VbStrConv.ProperCase)
                row("Address1") = StrConv(Trim(rawLne(15) & ""), VbStrConv.ProperCase)
                row("Address2") = StrConv(Trim(rawLne(16) & "") & " " & Trim(rawLne(17) & ""), VbStrConv.ProperCase)
                row("Address3") = AbvCity(Trim(rawLne(19) & "")) & " " & AbvCity(Trim(rawLne(20) & ""))
                row("PCode") = Trim(rawLne(18) & "")
                row("Internet") = LCase(Trim(rawLne(12) & ""))
                row("Drawer") = Trim(rawLne(10) & "")
                row("RptCode") = UCase(cboOrderDef.Text)

                row("GSTExempt") = ExGst
                row("Phone") = LCase(Trim(rawLne(13) & ""))
                If chkBillTo.Checked And Trim(txtBillTo.Text & "") > "" Then
                    row("BillTo") = Trim(txtBillTo.Text & "")
                End If

                DS.Reset()
                DS.Tables.Add(CustomerDT)
                Dim DXStr As String = ""
                If Not DS.Tables(0).Columns.Contains("UID") Then
                    DS.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If

                DS.Tables(0).Columns("UID").SetOrdinal(0)


                DXStr = NetObj.CreateDXFromDataSet(DS)
                DXStr = DXStr.Replace("<", "`")


                DXStr = DXStr.Replace("&", "^")
                Dim retstr As String = NetObj.UpdatePbsDataDX(DXStr, "Customer", DBLcn, "pbs.mdb", serverIP, False, "")
                If Mid(retstr, 1, 1) = "!" Then
                    Return retstr
                End If
            End If
        Else
            Return "!Cannot connect to database"
        End If
        Return newCustCode
    End Function

    Function CheckCustomerExistsChannelAdvisorMethod(rawLne() As String, ExGst As String) As String
        Dim DS As DataSet = New DataSet

        Dim sqlstr As String
        Dim newCustCode As String

        newCustCode = UCase(Trim(rawLne(16) & ""))
        If chkCustCode.Checked Then
            newCustCode = Trim(txtCustCode.Text & "")
        End If
        newCustCode = newCustCode.Replace("-", "")
        newCustCode = newCustCode.Replace("*", "")
        newCustCode = newCustCode.Replace("#", "")
        newCustCode = newCustCode.Replace(" ", "")
        newCustCode = newCustCode.Replace("&", "")
        newCustCode = newCustCode.Replace("'", "")

        If newCustCode = "" Then newCustCode = Trim(txtCustCode.Text & "").Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

        sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
        DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

        If DS.Tables.Count > 0 Then
            If DS.Tables(0).Rows.Count > 0 Then
                Return newCustCode
            Else
                If chkCustCode.Checked Then
                    Return "!Customer " & newCustCode & " Not found - Add to Peach then restart pbs2web program"
                End If

                Dim row As DataRow
                row = CustomerDT.Rows(0)
                If newCustCode.Length > 10 Then
                    newCustCode = newCustCode.GetHashCode()
                End If

                newCustCode = newCustCode.Replace("-", "")
                newCustCode = newCustCode.Replace("*", "")
                newCustCode = newCustCode.Replace("#", "")
                newCustCode = newCustCode.Replace(" ", "")
                newCustCode = newCustCode.Replace("&", "")
                newCustCode = newCustCode.Replace("'", "")


                sqlstr = "Select custcode from customer where custcode = '" & newCustCode & "'"
                DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        Return newCustCode
                    End If
                End If


                ' Billing address comes from fields 8 to 13 and delivery address from 19 to 23;
                ' name joins fields 17 and 18, Drawer is blank, RptCode is fixed to CHLAD, phone
                ' is 24 and mobile 25.
                row("CustCode") = UCase(newCustCode)
                row("Name") = StrConv(Trim(rawLne(17) & ""), VbStrConv.ProperCase) & " " & StrConv(Trim(rawLne(18) & ""), VbStrConv.ProperCase)
                row("Address1") = StrConv(Trim(rawLne(8) & ""), VbStrConv.ProperCase)
                row("Address2") = StrConv(Trim(rawLne(9) & "") & " " & Trim(rawLne(10) & ""), VbStrConv.ProperCase)
                row("Address3") = AbvCity(Trim(rawLne(11) & "")) & " " & AbvCity(Trim(rawLne(13) & ""))
                row("PCode") = Trim(rawLne(12) & "")
                row("DelAd1") = StrConv(Trim(rawLne(19) & ""), VbStrConv.ProperCase)
                row("DelAd2") = StrConv(Trim(rawLne(20) & ""), VbStrConv.ProperCase)
                row("DelAd3") = AbvCity(Trim(rawLne(21) & "")) & " " & AbvCity(Trim(rawLne(22) & ""))
                row("DelPCode") = Trim(rawLne(23) & "")
                row("Internet") = LCase(Trim(rawLne(16) & ""))
                row("Drawer") = ""
                row("RptCode") = "CHLAD"

                row("GSTExempt") = ExGst
                row("Phone") = LCase(Trim(rawLne(24) & ""))
                row("Mobile") = LCase(Trim(rawLne(25) & ""))
                If chkBillTo.Checked And Trim(txtBillTo.Text & "") > "" Then
                    row("BillTo") = Trim(txtBillTo.Text & "")
                End If

                DS.Reset()
                DS.Tables.Add(CustomerDT)
                Dim DXStr As String = ""
                If Not DS.Tables(0).Columns.Contains("UID") Then
                    DS.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If

                DS.Tables(0).Columns("UID").SetOrdinal(0)


                DXStr = NetObj.CreateDXFromDataSet(DS)
                DXStr = DXStr.Replace("<", "`")


                DXStr = DXStr.Replace("&", "^")
                Dim retstr As String = NetObj.UpdatePbsDataDX(DXStr, "Customer", DBLcn, "pbs.mdb", serverIP, False, "")
                If Mid(retstr, 1, 1) = "!" Then
                    Return retstr
                End If
            End If
        Else
            Return "!Cannot connect to database"
        End If
        Return newCustCode
    End Function


    ''' <summary>
    ''' Reads the GSTExempt flag for a code, doubling single quotes rather than stripping them; the
    ''' first row's value goes through NetObj.fnTrue, while no table, no row or any exception all
    ''' give False.
    ''' </summary>
    Public Function getGSTStatus(custCode As String) As Boolean

        Try
            Dim DS As DataSet = New DataSet

            Dim sqlstr As String
            sqlstr = "Select custcode, gstexempt from customer where custcode = '" & Replace(custCode & "", "'", "''") & "'"

            DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Return NetObj.fnTrue(DS.Tables(0).Rows(0)("GSTExempt"))
                End If
            End If


        Catch ex As Exception
            ' just return false

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks Pbo.mdb for CO or IE transactions with this order number; if nothing is found and
    ''' isSplit is False, the same query is repeated against Pbs.mdb, and only an empty result from
    ''' every queried file gives False.
    ''' </summary>
    Function CheckIfOrderExists(OrderID As String) As Boolean
        Dim DS As DataSet
        Dim sqlstr As String = ""
        DS = New DataSet
        sqlstr = "Select distinct OrderNo from Pbstrans where (trntype = 'CO' or trntype = 'IE') AND OrderNo = '" & Replace(OrderID & "", "'", "''") & "' "
        ' Narrows the search to the typed customer code only when the box is checked and the text
        ' is non-blank, since Trim(...) > "" holds for any non-empty text.
        If chkCustCode.Checked And Trim(txtCustCode.Text) > "" Then
            sqlstr = sqlstr + " and custCode = '" & Replace(Trim(txtCustCode.Text), "'", "''") & "'"
        End If
        DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbo.mdb", 0, False, serverIP, "", False, "")
        If DS.Tables.Count > 0 Then
            If DS.Tables(0).Rows.Count > 0 Then
                Return True
            End If
        End If
        If Not isSplit Then
            DS = NetObj.GetPBSDataDS(sqlstr, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Lower-cases the text and swaps region names for abbreviations; the specific names run before
    ''' the bare "australia" rule, otherwise "western australia" would become "western (AUS)" and
    ''' "australian capital territory" would become "(AUS)n capital territory".
    ''' </summary>
    Function AbvCity(str As String) As String
        Dim retStr As String = LCase(str)
        retStr = retStr.Replace("western australia", "WA")
        retStr = retStr.Replace("south australia", "SA")
        retStr = retStr.Replace("northern territory", "NT")
        retStr = retStr.Replace("victoria", "VIC")
        retStr = retStr.Replace("new south wales", "NSW")
        retStr = retStr.Replace("queensland", "QLD")
        retStr = retStr.Replace("tasmania", "TAS")
        retStr = retStr.Replace("australian capital territory", "ACT")

        retStr = retStr.Replace("australia", "(AUS)")
        ' Matches only an exact "au"; "au" inside longer text is left alone.
        If retStr = "au" Then retStr = "AUS"
        retStr = retStr.Replace("new zealand", "(NZ)")

        ' Only results over five characters are proper-cased, so "perth" (five) stays lower-case
        ' and a lone "WA" stays upper, while "melbourne VIC" becomes "Melbourne Vic".
        If retStr.Length > 5 Then
            retStr = StrConv(retStr, VbStrConv.ProperCase)
        End If

        Return retStr

    End Function

End Class
