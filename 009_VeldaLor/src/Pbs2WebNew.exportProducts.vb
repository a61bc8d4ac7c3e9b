' Exports products and customers from the PBS database to comma-separated text files, and loads
' the form's saved export settings. Each export builds a SQL query from the filter controls and
' fetches a DataSet through NetObj.GetPBSDataDS. It then writes one line per row to Product.txt or
' Customer.txt in the chosen folder, with an optional header row of column names. When the order
' definition is 4wdweb, the product export also reads kit component rows and replaces each kit's
' stock with the number of complete kits its components can make. readiniFile fills the same
' filter and option controls from one stored settings row, and the exports read whatever those
' controls hold when they run. Option Compare Text makes string comparisons such as Trim(...) > ""
' case-insensitive.
Option Compare Text

Imports System.IO

Partial Public Class Pbs2WebNew
    Inherits UserControl

    ''' <summary>
    ''' Builds and runs the product query, writes Product.txt and reports progress in lblProdStatus.
    ''' The export button is disabled for the whole run and re-enabled at the end, whether the
    ''' export finished, found nothing or went through the Catch.
    ''' </summary>
    Public Sub exportProducts()
        Dim sSQL As String
        Dim dsData As DataSet
        Dim dsKit As DataSet
        Dim bKit As Boolean
        Dim nStream As StreamWriter = Nothing

        Try
            bKit = False
            ' Kit handling is on only for the 4wdweb order definition. It adds a KitYN column to
            ' the query and the output, and it triggers the kit stock calculation in the row loop.
            If LCase(cboOrderDef.Text) = "4wdweb" Then bKit = True

            btnExportProducts.Enabled = False
            lblProdStatus.ForeColor = Color.White
            LoadingWaiting()
            checkExportDirectories(Trim(txtProdExportLocation.Text))

            lblProdStatus.Text = "Getting Products..."
            ' DoEvents lets the label repaint before the blocking query runs; later calls serve
            ' the same purpose.
            Application.DoEvents()

            sSQL = ""
            sSQL = "select Part, Descr, Barcode, Codefield as Brand, GrpCode, [group].Name as GrpName, SubGroup, subgroup.name as SubName, InStkQty, "
            sSQL = sSQL & "Price1, Price2, Price3, Price4, Price5, Price6, CurrCost as Cost, weight, Notes "
            ' FixPrice and KitYN are appended after Notes, and the row-building code appends them
            ' in the same order. This keeps the header row, which is built from the column names,
            ' aligned with the data columns.
            If LCase(cboOrderDef.Text) = "foxweb" Then
                sSQL = sSQL & ", FixPrice "
            End If
            If bKit Then
                ' Every row starts with the literal 'FALSE'; the kit loop overwrites it with True
                ' for parts that appear as a kit code.
                sSQL = sSQL & ", 'FALSE' as KitYN "
            End If
            sSQL = sSQL & "from ((product left join [group] on product.grpcode = [group].code) "
            ' part > '' drops rows with an empty part code. The parentheses nest the two left
            ' joins, and group is bracketed because it is a reserved SQL word.
            sSQL = sSQL & "left join subgroup on product.subgroup = subgroup.code) where part > '' "
            If chkActiveOnly.Checked Then
                sSQL = sSQL & " and (active = true) "
            End If
            If chkPriceList.Checked Then
                sSQL = sSQL & " and (pricelist = true) " & " "
            End If
            If Trim(txtGrpCode.Text) > "" Then
                ' User text is trimmed and its single quotes are doubled, so a value such as
                ' O'Neil stays inside the SQL string literal.
                sSQL = sSQL & " and (product.grpcode = '" & Trim(txtGrpCode.Text).Replace("'", "''") & "') " & " "
            End If
            If Trim(txtPrefSupp.Text) > "" Then
                sSQL = sSQL & " and (product.prefsupp = '" & Trim(txtPrefSupp.Text).Replace("'", "''") & "') " & " "
            End If

            sSQL = sSQL & "Order by Part"

            dsKit = New DataSet
            dsData = New DataSet
            dsData = NetObj.GetPBSDataDS(sSQL, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

            If dsData.Tables.Count > 0 Then
                If dsData.Tables(0).Rows.Count > 0 Then

                    ' The kit table is fetched only when products were found. It holds one row per
                    ' component with a positive quantity, plus that component's current stock from
                    ' the product table.
                    If bKit Then
                        sSQL = "select kitcode, kitpart, kitqty, instkqty "
                        sSQL = sSQL & "from kit left join product on kit.kitpart = product.part where kit.kitqty > 0"

                        dsKit = NetObj.GetPBSDataDS(sSQL, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")
                    End If

                    Dim nFilename As String = Trim(txtProdExportLocation.Text) & "\Product.txt"
                    ' FileMode.Create truncates any existing Product.txt, so each export replaces
                    ' the previous file.
                    Dim nFile As New FileStream(nFilename, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    nStream = New StreamWriter(nFile)
                    Dim s As String
                    Dim f As Integer

                    s = ""

                    If chkExportProdHeaders.Checked = True Then
                        For f = 0 To dsData.Tables(0).Columns.Count - 1
                            s = s & dsData.Tables(0).Columns(f).ColumnName & ","
                        Next
                        ' Strips the trailing comma left by the column loop.
                        If Mid(s, s.Length, 1) = "," Then
                            s = Mid(s, 1, s.Length - 1)
                        End If
                        nStream.WriteLine(s)
                    End If

                    s = ""
                    Dim lStockQty As String
                    For i As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                        Dim drCurr As DataRow = dsData.Tables(0).Rows(i)
                        ' The label is updated only on rows whose index is not a multiple of ten,
                        ' so rows 0, 10, 20 and so on are skipped.
                        If i Mod 10 <> 0 Then
                            lblProdStatus.Text = "Exporting Products: " _
                                & CStr(i) & " of " & CStr(dsData.Tables(0).Rows.Count) _
                                & " - " & dsData.Tables(0).Rows(i).Item("Part")
                            Application.DoEvents()
                        End If
                        If bKit Then    'check if kit is in stock
                            Dim x As Integer = 0
                            Dim dv As DataView = New DataView
                            ' Scans all kit rows for every product. The first row whose KitCode
                            ' matches the part marks it as a kit, and Exit For stops the scan, so
                            ' each kit is computed once even though it has several component rows.
                            For x = 0 To dsKit.Tables(0).Rows.Count - 1
                                If Trim(drCurr("Part") & "") = Trim(dsKit.Tables(0).Rows(x).Item("KitCode") & "") Then
                                    drCurr.Item("kitYn") = True
                                    ' The view works on a fresh copy of the kit table for each
                                    ' kit. The deductions below therefore never alter dsKit for
                                    ' later kits that share components.
                                    dv.Table = dsKit.Tables(0).Copy      'determine instock on main kit if components are in stock
                                    dv.RowFilter = "KitCode = '" & Trim(drCurr("Part") & "").Replace("'", "''") & "'"

                                    Dim bStock As Boolean = True
                                    Dim lKitStockQty As Integer = 0
                                    Dim lkt As Integer = 0
                                    ' Each pass deducts one kit's worth of every component. A pass
                                    ' that finds any component short ends the loop without
                                    ' counting, so the count is the number of full kits. Example:
                                    ' A needs 2 with 5 in stock and B needs 1 with 2 in stock.
                                    ' Pass one leaves 3 and 1, pass two leaves 1 and 0, and pass
                                    ' three finds A short, giving 2.
                                    While bStock
                                        For lkt = 0 To dv.Count - 1
                                            Dim drv As DataRowView = dv.Item(lkt)

                                            If Val(drv("InStkQty") & "") >= Val(drv("KitQty") & "") Then
                                                drv.Item("InStkQty") = Val(drv("InStkQty") & "") - Val(drv("KitQty") & "")
                                            Else
                                                bStock = False
                                                Exit While
                                            End If
                                        Next lkt
                                        lKitStockQty = lKitStockQty + 1
                                    End While
                                    ' The kit's own stock from the product table is replaced by
                                    ' the computed count.
                                    drCurr.Item("InStkQty") = lKitStockQty
                                    Exit For
                                End If
                            Next x
                        End If

                        ' Val gives 0 for null or non-numeric stock, and CInt rounds any fraction,
                        ' so a whole number is always written.
                        lStockQty = CStr(CInt(Val(drCurr.Item("instkqty") & "")))

                        Dim lMaxStkQty As Integer = Val(txtQtyMask.Text & "")

                        ' With a mask of 50, a stock of 120 is written as "50+". A blank or zero
                        ' mask turns this off.
                        If lMaxStkQty > 0 And Val(lStockQty) > lMaxStkQty Then
                            lStockQty = lMaxStkQty & "+"
                        End If

                        ' This check runs after the mask. Val("50+") reads 50, so a masked value
                        ' never counts as negative. A stock of -3 becomes "0" only when the option
                        ' is checked.
                        If chkNegStkAsZero.Checked And Val(lStockQty) < 0 Then
                            lStockQty = "0"
                        End If

                        ' Fields are not quoted, so commas are stripped from free-text fields to
                        ' keep the column count fixed. The field order here mirrors the SELECT
                        ' list and therefore the header.
                        s = Trim(drCurr.Item("Part") & "") & ","
                        s = s & Trim(drCurr.Item("descr") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr.Item("barcode") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr.Item("brand") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr.Item("grpcode") & "") & ","
                        s = s & Trim(drCurr.Item("grpname") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr.Item("subgroup") & "") & ","
                        s = s & Trim(drCurr.Item("subname") & "").Replace(",", "") & ","
                        s = s & Trim(lStockQty & "") & ","
                        ' Val turns null or non-numeric prices and cost into 0 before formatting.
                        s = s & Format(Val(drCurr.Item("price1") & ""), "####0.#0") & ","
                        s = s & Format(Val(drCurr.Item("price2") & ""), "#####0.#0") & ","
                        s = s & Format(Val(drCurr.Item("price3") & ""), "#####0.#0") & ","
                        s = s & Format(Val(drCurr.Item("price4") & ""), "#####0.#0") & ","
                        s = s & Format(Val(drCurr.Item("price5") & ""), "#####0.#0") & ","
                        s = s & Format(Val(drCurr.Item("price6") & ""), "#####0.#0") & ","
                        s = s & Format(Val(drCurr.Item("cost") & ""), "#####0.#0") & ","
                        s = s & Trim(drCurr.Item("weight") & "") & ","
                        s = s & Trim(drCurr.Item("notes") & "").Replace(",", "")
                        If LCase(cboOrderDef.Text) = "foxweb" Then
                            s = s & "," & Trim(drCurr.Item("FixPrice") & "")
                        End If
                        If bKit Then
                            s = s & "," & Trim(drCurr.Item("KitYN") & "")
                        End If

                        ' Removing CR and LF keeps each product on one line even when Notes or
                        ' descriptions contain line breaks.
                        s = s.Replace(vbLf, "").Replace(vbCr, "")
                        nStream.WriteLine(s)

                        s = ""
                    Next

                    ' Closing flushes the writer; on an exception, the Catch closes it instead.
                    nStream.Close()

                    lblProdStatus.Text = "Completed Export...  Total Lines: " & dsData.Tables(0).Rows.Count
                    Application.DoEvents()
                Else
                    MsgBox("No Products to Export...", MsgBoxStyle.Exclamation)
                    lblProdStatus.Text = "No Products to Export..."
                    Application.DoEvents()
                End If
            Else
                MsgBox("Error reading Product Table...", MsgBoxStyle.Exclamation)
                lblProdStatus.Text = "Error reading Product Table..."
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' nStream is declared outside the Try and starts as Nothing, so this closes only a
            ' writer that was actually opened.
            If nStream IsNot Nothing Then nStream.Close()
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            lblProdStatus.Text = ex.Message
            Application.DoEvents()
        End Try

        ' LoadingFinished and re-enabling the button sit after the Try, so they run on success, on
        ' an empty result and on error alike.
        LoadingFinished()

        btnExportProducts.Enabled = True

    End Sub

    ''' <summary>
    ''' Follows the same pattern as exportProducts for the customer table, writing Customer.txt with
    ''' an optional market-code filter. Values are only trimmed, with commas and line breaks
    ''' removed.
    ''' </summary>
    Private Sub btnExportCustomers_Click(sender As Object, e As EventArgs) Handles btnExportCustomers.Click
        Dim dsData As DataSet
        Dim sSQL As String

        Try
            btnExportCustomers.Enabled = False
            lblCustStatus.ForeColor = Color.White
            LoadingWaiting()
            checkExportDirectories(Trim(txtCustExportLocation.Text))

            lblCustStatus.Text = "Getting Customers..."
            Application.DoEvents()

            sSQL = ""
            sSQL = "select CustCode, Billto, Name, Address1, Address2, Address3, Pcode, DelAd1, DelAd2, DelAd3, DelPcode, "
            sSQL = sSQL & "Phone, Fax, mobile, Internet as Email, Area, RptCode, MktCode, Salesman, Cycle, PriceLvl, Courier, Terms "
            ' CustCode > '' excludes customers with an empty code.
            sSQL = sSQL & "from customer where CustCode > '' "
            If Trim(txtMktCode.Text) > "" Then
                sSQL = sSQL & " and (mktcode = '" & Trim(txtMktCode.Text).Replace("'", "''") & "') " & " "
            End If
            sSQL = sSQL & "Order by CustCode"

            dsData = New DataSet
            dsData = NetObj.GetPBSDataDS(sSQL, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")

            If dsData.Tables.Count > 0 Then
                If dsData.Tables(0).Rows.Count > 0 Then

                    Dim nFilename As String = Trim(txtCustExportLocation.Text) & "\Customer.txt"
                    Dim nFile As New FileStream(nFilename, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim nStream As New StreamWriter(nFile)
                    Dim s As String
                    Dim f As Integer

                    s = ""

                    If chkExportCustHeaders.Checked = True Then
                        For f = 0 To dsData.Tables(0).Columns.Count - 1
                            s = s & dsData.Tables(0).Columns(f).ColumnName & ","
                        Next
                        ' Terms is the last selected column, so replacing "Terms," with "Terms"
                        ' removes the trailing comma from the header. This holds only while Terms
                        ' stays last in the SELECT list.
                        nStream.WriteLine(s.Replace("Terms,", "Terms"))
                    End If
                    s = ""
                    For i As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                        Dim drCurr As DataRow = dsData.Tables(0).Rows(i)
                        ' As in the product export, rows whose index is a multiple of ten do not
                        ' update the label.
                        If i Mod 10 <> 0 Then
                            lblCustStatus.Text = "Exporting Customers: " _
                                & CStr(i) & " of " & CStr(dsData.Tables(0).Rows.Count) _
                                & " - " & dsData.Tables(0).Rows(i).Item("CustCode")
                            Application.DoEvents()
                        End If
                        ' Commas are removed only from the name and address fields. Codes, phone
                        ' numbers and email are written trimmed but otherwise as stored.
                        s = (Trim(drCurr("CustCode") & "") & ",")
                        s = s & Trim(drCurr("Billto") & "") & ","
                        s = s & Trim(drCurr("Name") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr("Address1") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr("Address2") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr("Address3") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr("Pcode") & "") & ","
                        s = s & Trim(drCurr("DelAd1") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr("DelAd2") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr("DelAd3") & "").Replace(",", "") & ","
                        s = s & Trim(drCurr("DelPcode") & "") & ","
                        s = s & Trim(drCurr("Phone") & "") & ","
                        s = s & Trim(drCurr("Fax") & "") & ","
                        s = s & Trim(drCurr("Mobile") & "") & ","
                        s = s & Trim(drCurr("Email") & "") & ","
                        s = s & Trim(drCurr("Area") & "") & ","
                        s = s & Trim(drCurr("RptCode") & "") & ","
                        s = s & Trim(drCurr("MktCode") & "") & ","
                        s = s & Trim(drCurr("Salesman") & "") & ","
                        s = s & Trim(drCurr("Cycle") & "") & ","
                        s = s & Trim(drCurr("PriceLvl") & "") & ","
                        s = s & Trim(drCurr("Courier") & "") & ","
                        s = s & Trim(drCurr("Terms") & "")

                        s = s.Replace(vbLf, "").Replace(vbCr, "")

                        nStream.WriteLine(s)

                        s = ""
                    Next

                    nStream.Close()

                    lblCustStatus.Text = "Completed Export...  Total Lines: " & dsData.Tables(0).Rows.Count
                    Application.DoEvents()
                Else
                    MsgBox("No Customers to Export...", MsgBoxStyle.Exclamation)
                    lblCustStatus.Text = "No Customers to Export..."
                    Application.DoEvents()
                End If
            Else
                MsgBox("Error reading Customer Table...", MsgBoxStyle.Exclamation)
                lblCustStatus.Text = "Error reading Customer Table..."
                Application.DoEvents()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            lblCustStatus.Text = ex.Message
            Application.DoEvents()
        End Try

        LoadingFinished()

        btnExportCustomers.Enabled = True
    End Sub

    ''' <summary>
    ''' Loads saved settings from the userlist row keyed by the fixed names pbs2web_Settings and
    ''' pbs2web_Options. It spreads that row's delimited value, by position, over the export, FTP
    ''' and order-import controls. The cursor is reset after the Try, so it is restored after errors
    ''' too.
    ''' </summary>
    Public Sub readiniFile()
        Me.Cursor = Cursors.WaitCursor

        Try
            'reading user settings - pbs2web_settings, pbs2web_options
            Dim sUsername As String = "pbs2web_Settings"
            Dim sField As String = "pbs2web_Options"
            Dim sSQL As String = "Select uid,username,field,value from userlist where username ='" & sUsername & "' and field ='" & sField & "' "
            Dim dsData As DataSet
            Dim svalues() As String
            Dim sOrderdatevalue As String
            Dim shash As String
            Dim sValue As String
            Dim sChar As String
            dsData = New DataSet
            dsData = NetObj.GetPBSDataDS(sSQL, DBLcn, "pbs.mdb", 0, True, serverIP, "", False, "")
            ' With no saved row, Exit Try leaves every control as it was, and the default import
            ' location below is also skipped.
            If dsData.Tables(0).Rows.Count = 0 Then Exit Try
            ' Stores the settings row's UID in optionsUID; Val gives 0 if the column is empty.
            optionsUID = Val(dsData.Tables(0).Rows(0).Item("UID") & "")
            shash = "%*"
            sChar = Chr(155)
            ' Each stored "%*" separator is swapped for the single character Chr(155), so Split
            ' can break on one character.
            sValue = Trim(dsData.Tables(0).Rows(0).Item("value") & "").Replace(shash, sChar)

            ' Positions are fixed: indices 0 to 9 hold product settings, 10 to 12 customer
            ' settings, 13 to 17 FTP settings and 18 to 26 order-import settings. A value with
            ' fewer parts throws at the first missing index. The Catch reports that error, and
            ' controls filled before it keep their new values.
            svalues = sValue.Split(sChar)
            txtProdExportLocation.Text = svalues(0)
            txtGrpCode.Text = svalues(1)
            txtPrefSupp.Text = svalues(2)
            ' Checkbox states are converted implicitly from their stored text, such as "True" or
            ' "False". Text that does not convert throws and stops loading at that point.
            chkPriceList.Checked = svalues(3)
            chkActiveOnly.Checked = svalues(4)
            txtQtyMask.Text = svalues(5)
            chkExportProdHeaders.Checked = svalues(6)
            chkNegStkAsZero.Checked = svalues(7)
            ' The order date is held here and applied only after all positions are read, and only
            ' if it is not blank.
            sOrderdatevalue = svalues(8)
            cboOrderDef.SelectedItem = svalues(9)

            txtCustExportLocation.Text = svalues(10)
            txtMktCode.Text = svalues(11)
            chkExportCustHeaders.Checked = svalues(12)
            txtFTPAddress.Text = svalues(13)
            txtFTPUsername.Text = svalues(14)
            txtFTPPwd.Text = svalues(15)
            chkFTPProd.Checked = svalues(16)
            chkFTPCust.Checked = svalues(17)

            chkCustCode.Checked = svalues(18)
            txtCustCode.Text = svalues(19)
            chkBillTo.Checked = svalues(20)
            txtBillTo.Text = svalues(21)
            chkAlternates.Checked = svalues(22)
            chkAccount.Checked = svalues(23)
            txtOrderImportLocation.Text = svalues(24)
            radOrder.Checked = svalues(25)
            radInvoice.Checked = svalues(26)

            If sOrderdatevalue <> "" Then
                ' Assigning the string to the date picker relies on implicit date conversion. An
                ' unparseable value throws, and the Catch reports it.
                dateOnlyAfter.Value = sOrderdatevalue
            End If

            If Trim(txtOrderImportLocation.Text) = "" Then
                ' Gives the order import a default folder when the saved value is blank.
                txtOrderImportLocation.Text = "C:\WEBExport\Orders"
            End If

        Catch ex As Exception
            MsgBox("Error reading settings: " & ex.Message, MsgBoxStyle.Critical)
        End Try

        Me.Cursor = Cursors.Default

    End Sub

End Class
