' Checks an imported order's stock lines against the server's product table, builds the empty
' DataTable layouts used for orders, customers, marketplace exports and carrier files, and moves
' processed order files into status folders. checkProductsExist reads the Stktrans and Pbstrans
' tables of an order DataSet, the same names CreateStktransDT and CreatePbstransDT give their
' tables. It queries the server through NetObj, rewrites matched supplier part numbers in place
' and appends unknown parts to the shared addNewParts list. Several builders and fileOrderAway
' choose their layout or target from the current cboOrderDef text, so that must be set before they
' are called. Option Compare Text makes the =, > and InStr string comparisons here ignore case.
Option Compare Text
Imports System
Imports System.ComponentModel


Imports System.Collections.Generic
Imports FentaZa.Entity

Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Imports System.Math

Imports PeachOnlineServer.WebService

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    '====================================
    '=====================================

    Public Sub checkProductsExist(ByVal dsOrd As DataSet)
        '==============================
        ' Check if partys on Order
        '   exist in the database
        ' If Not - create an entry
        ' Description is filled in from order file
        ' Alternates is entered in an Alternate Table
        '==============================
        Dim PartNumber As String
        ' With no stock lines the method returns without contacting the server, and addNewParts
        ' and dsOrd are left untouched.
        If dsOrd.Tables("Stktrans").Rows.Count > 0 Then

            Dim dsProduct As New DataSet
            ' Copy takes schema and rows, so the lookup works on a separate set; dsOrd itself is
            ' changed only later, by the alternate rewrite.
            dsProduct = dsOrd.Copy()
            ' DataTableCollection.Remove throws an ArgumentException if the order DataSet has no
            ' Pbstrans table.
            dsProduct.Tables.Remove("Pbstrans")
            ' Whichever table is now first is renamed Product, and the pruning and request below
            ' address it by that name. The order DataSet therefore needs its stock lines to be the
            ' first table once Pbstrans is gone.
            dsProduct.Tables(0).TableName = "Product"
            Dim col As New DataColumn
            ' The loop walks dsOrd's Stktrans columns, not the copy's, so removing columns from
            ' the copy does not alter the collection being enumerated. LCase makes the keep test
            ' match UID and Part in any case, and everything else is dropped, leaving a two-column
            ' UID and Part table to send.
            For Each col In dsOrd.Tables("Stktrans").Columns
                Select Case LCase(col.ColumnName)
                    Case "uid", "part"
                        ' leave UID alone for checking
                    Case Else
                        dsProduct.Tables("Product").Columns.Remove(col.ColumnName)
                End Select
            Next

            '===========================
            ' Product Alternates for creating alternate entries
            '===========================
            Dim dsProductAlt As New DataSet
            ' Clone copies only the schema, so the alternates table starts empty with the same UID
            ' and Part columns. Part is renamed SuppPart and SuppProd is added, giving the shape
            ' the ProdAlt lookup sends and reads back.
            dsProductAlt = dsProduct.Clone()
            dsProductAlt.Tables(0).TableName = "ProdAlt"
            dsProductAlt.Tables(0).Columns("Part").ColumnName = "SuppPart"
            dsProductAlt.Tables(0).Columns.Add("SuppProd")

            Dim xmlData As String = ""

            xmlData = NetObj.CreateDXFromDataTable(dsProduct.Tables(0), 0)
            ' req joins its fields with &, so any & in the serialized table is swapped for ^ to
            ' keep it from being read as the start of a new field. < is likewise swapped for a
            ' backtick, and the alternates payload gets the same two substitutions below.
            xmlData = xmlData.Replace("&", "^") : xmlData = xmlData.Replace("<", "`")

            Dim index1 As String = "Part"
            Dim index2 As String = ""
            Dim req = "f=GetXDX&dxData=" & xmlData & "&lcn=" & (pbsDB) & "&tablename=" & (dsProduct.Tables(0).TableName) & "&index1=" & index1 & "&index2=" & index2
            ' The returned DataSet replaces dsProduct, and the loop below reads UID and Part from
            ' its first table, so the reply must carry both columns.
            dsProduct = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(req))
            ' A reply whose DataSetName starts with ! is shown to the user as a warning, but the
            ' method does not stop: it goes on to read Tables(0) of that reply.
            If Mid(dsProduct.DataSetName, 1, 1) = "!" Then
                MsgBox("Checking Part Exists: " & dsProduct.DataSetName, MsgBoxStyle.Exclamation)
            End If
            Dim i As Integer
            For i = 0 To dsProduct.Tables(0).Rows.Count - 1
                ' A row counts as not found when its UID does not read as a nonzero number.
                ' Val("") and Val("0") both give 0, while "1042" gives 1042 and counts as found.
                ' Appending "" hands Val a string even when the cell is empty.
                If Val(dsProduct.Tables(0).Rows(i).Item("UID") & "") = 0 Then
                    ' not found
                    If Len(Trim(dsProduct.Tables(0).Rows(i).Item("Part") & "")) > 0 Then
                        ' add new Supplier part to product Alternate table
                        Dim dr As DataRow
                        ' Every unfound, non-blank part gets a ProdAlt row with UID 0 and an empty
                        ' SuppProd, whether or not alternates are enabled. The table is sent to
                        ' the server only when chkAlternates is checked.
                        dr = dsProductAlt.Tables(0).NewRow()
                        dr("UID") = 0
                        dr("SuppPart") = (Trim(dsProduct.Tables(0).Rows(i).Item("Part") & ""))
                        dr("SuppProd") = ""
                        dsProductAlt.Tables(0).Rows.Add(dr)

                        ' With alternates off, an unfound part goes straight to addNewParts. With
                        ' them on, it is added later only if the alternates lookup fails as well.
                        If chkAlternates.Checked = False Then

                            ' InStr finds substrings, and under Option Compare Text it ignores
                            ' case. A part is skipped if it already appears as a whole entry in the
                            ' list.
                            If InStr(", " & addNewParts, ", " & (Trim(dsProduct.Tables(0).Rows(i).Item("Part") & "")) & ", ") = 0 Then

                                ' Every entry is followed by ", ", which the whole-entry check
                                ' depends on. With addNewParts = "AB1, CD2, ", the part B1 is
                                ' searched as ", B1, " in ", AB1, CD2, ", is not found and is
                                ' appended, giving "AB1, CD2, B1, ". The part cd2 matches ", CD2,
                                ' " and is skipped.
                                addNewParts = addNewParts & Trim((dsProduct.Tables(0).Rows(i).Item("Part") & "")) & ", "
                            End If
                        End If
                    End If

                End If
            Next

            ' Runs only when alternates are enabled and at least one part was unfound. With none,
            ' no second request is made and dsOrd is left as it was.
            If chkAlternates.Checked = True And dsProductAlt.Tables(0).Rows.Count > 0 Then
                xmlData = ""

                xmlData = NetObj.CreateDXFromDataTable(dsProductAlt.Tables(0), 0)
                xmlData = xmlData.Replace("&", "^") : xmlData = xmlData.Replace("<", "`")

                index1 = "SupPart"
                index2 = ""
                req = "f=GetXDX&dxData=" & xmlData & "&lcn=" & (pbsDB) & "&tablename=" & (dsProductAlt.Tables(0).TableName) & "&index1=" & index1 & "&index2=" & index2
                ' The reply replaces dsProductAlt, and the loop reads UID, SuppPart and SuppProd
                ' from its first table.
                dsProductAlt = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(req))
                ' As with the product lookup, an error reply only raises a warning, and the loop
                ' below still runs on whatever came back.
                If Mid(dsProductAlt.DataSetName, 1, 1) = "!" Then
                    MsgBox("Checking Alternate Exists: " & dsProductAlt.DataSetName, MsgBoxStyle.Exclamation)
                End If
                Dim i2 As Integer
                For i2 = 0 To dsProductAlt.Tables(0).Rows.Count - 1
                    ' UID 0 again means no alternate was found, so the supplier part goes to
                    ' addNewParts with the same whole-entry duplicate check used above.
                    If Val(dsProductAlt.Tables(0).Rows(i2).Item("UID") & "") = 0 Then
                        ' not found

                        If InStr(", " & addNewParts, ", " & (Trim(dsProductAlt.Tables(0).Rows(i2).Item("SuppPart") & "")) & ", ") = 0 Then
                            addNewParts = addNewParts & Trim((dsProductAlt.Tables(0).Rows(i2).Item("SuppPart") & "")) & ", "
                        End If


                    Else
                        ' if alternate part exists - change the suppliers code via alternates to the products code

                        Dim i6 As Integer
                        ' A known alternate rewrites the first order line whose Part equals the
                        ' supplier part. Because of Exit For, a second line with the same supplier
                        ' part keeps its original code. For example, a line with Part X-100 and
                        ' description Widget, matched to an alternate whose SuppProd is P55,
                        ' becomes Part P55 with description Widget (X-100). dsOrd is the caller's
                        ' object, so the caller sees these edits.
                        For i6 = 0 To dsOrd.Tables("Stktrans").Rows.Count - 1
                            ' Both sides are Object cells compared with VB's =, which follows the
                            ' file's Option Compare Text and so ignores case.
                            If dsOrd.Tables("Stktrans").Rows(i6).Item("Part") = (dsProductAlt.Tables(0).Rows(i2).Item("SuppPart")) Then
                                dsOrd.Tables("Stktrans").Rows(i6).Item("Part") = dsProductAlt.Tables(0).Rows(i2).Item("SuppProd")
                                ' The column is addressed as description while CreateStktransDT
                                ' names it Description. DataColumnCollection falls back to a
                                ' case-insensitive name match, so both refer to the same column.
                                dsOrd.Tables("Stktrans").Rows(i6).Item("description") = dsOrd.Tables("Stktrans").Rows(i6).Item("description") & " (" & dsProductAlt.Tables(0).Rows(i2).Item("SuppPart") & ")"
                                Exit For
                            End If
                        Next

                    End If
                Next

            End If
            '=============================
        End If

    End Sub
    ''' <summary>
    ''' Returns a one-row Pbstrans header table. After the columns are added, a single row is
    ''' created, every String column is set to "" and every Double column to 0. Packed, the only
    ''' Boolean column, is therefore left DBNull in the returned row.
    ''' </summary>
    Private Function CreatePbstransDT() As DataTable
        '=================================
        ' DB Table Details
        '=================================
        Dim myDataTable As New DataTable("Pbstrans")
        Dim stringType As Type = Type.GetType("System.String")
        Dim doubleType As Type = Type.GetType("System.Double")
        Dim boolType As Type = Type.GetType("System.Boolean")

        ' Create Customer Columns on the table
        myDataTable.Columns.Add("UID", (doubleType))
        myDataTable.Columns.Add("CustCode", (stringType))
        myDataTable.Columns.Add("BillTo", (stringType))
        myDataTable.Columns.Add("Name", (stringType))
        myDataTable.Columns.Add("Address1", (stringType))
        myDataTable.Columns.Add("Address2", (stringType))
        myDataTable.Columns.Add("Address3", (stringType))
        myDataTable.Columns.Add("DelName", (stringType))
        myDataTable.Columns.Add("DelAd1", (stringType))
        myDataTable.Columns.Add("DelAd2", (stringType))
        myDataTable.Columns.Add("DelAd3", (stringType))
        myDataTable.Columns.Add("PackSlip", (stringType))
        myDataTable.Columns.Add("OrderNo", (stringType))
        myDataTable.Columns.Add("Date", (stringType))
        myDataTable.Columns.Add("DueDate", (stringType))
        myDataTable.Columns.Add("Reference", (stringType))
        myDataTable.Columns.Add("SalesMan", (stringType))
        myDataTable.Columns.Add("Courier", (stringType))
        myDataTable.Columns.Add("ConNote", (stringType))
        myDataTable.Columns.Add("Cartons", (stringType))
        myDataTable.Columns.Add("Weight", (stringType))
        myDataTable.Columns.Add("Message", (stringType))
        myDataTable.Columns.Add("SubTotal", (doubleType))
        myDataTable.Columns.Add("Freight", (doubleType))
        myDataTable.Columns.Add("GST", (doubleType))
        myDataTable.Columns.Add("Total", (doubleType))
        myDataTable.Columns.Add("Area", (stringType))
        myDataTable.Columns.Add("Status", (stringType))
        myDataTable.Columns.Add("UserID", (stringType))
        myDataTable.Columns.Add("Paid", (doubleType))
        myDataTable.Columns.Add("Unpaid", (doubleType))
        myDataTable.Columns.Add("PmtMethod", (stringType))
        myDataTable.Columns.Add("Tendered", (stringType))
        myDataTable.Columns.Add("Change", (stringType))
        myDataTable.Columns.Add("InvoicedBy", (stringType))
        myDataTable.Columns.Add("PackedBy", (stringType))
        myDataTable.Columns.Add("CheckedBy", (stringType))
        myDataTable.Columns.Add("CashDiscRate", (stringType))
        myDataTable.Columns.Add("CashDiscAmount", (stringType))
        myDataTable.Columns.Add("CommRate", (stringType))
        myDataTable.Columns.Add("CommAmount", (stringType))
        myDataTable.Columns.Add("PayDays", (stringType))
        myDataTable.Columns.Add("PayDate", (stringType))
        myDataTable.Columns.Add("DeptCode", (stringType))
        myDataTable.Columns.Add("GLCode", (stringType))
        myDataTable.Columns.Add("EDIPartnerAdd", (stringType))
        myDataTable.Columns.Add("Taxnumber", (stringType))
        myDataTable.Columns.Add("Packed", (boolType))
        myDataTable.Columns.Add("COReference", (stringType))
        myDataTable.Columns.Add("DontAdjustStock", (stringType))

        ' Create an empty row
        ' Needs new row pased into xDX even though AddRow is a standalone process
        Dim myDataRow As DataRow
        ' NewRow only builds a row with the table's schema; Rows.Add is what makes it Rows(0), the
        ' row the fill loop below writes into.
        myDataRow = myDataTable.NewRow()
        myDataTable.Rows.Add(myDataRow)
        ' Fill the row with the defaul values
        Dim col As DataColumn
        For Each col In myDataTable.Columns
            ' The Is test works because each runtime type has a single Type object, so
            ' Type.GetType returns the same instance that the column's DataType holds.
            If col.DataType Is Type.GetType("System.String") Then
                myDataTable.Rows(0)(col.ColumnName) = ""
            End If
            If col.DataType Is Type.GetType("System.Double") Then
                myDataTable.Rows(0)(col.ColumnName) = 0
            End If
        Next

        ' send back the details
        Return myDataTable
    End Function
    ''' <summary>
    ''' Builds the Stktrans line table with columns only and no rows, unlike the Pbstrans and
    ''' Customer builders. Its name and its UID, Part and Description columns are what
    ''' checkProductsExist reads and rewrites. Lne, Ord, Supp, B/O and the price and cost columns
    ''' are Doubles, so any value put into them must convert to a number.
    ''' </summary>
    Private Function CreateStktransDT() As DataTable
        '=================================
        ' DB Table Details
        '=================================
        Dim myDataTable As New DataTable("Stktrans")
        Dim stringType As Type = Type.GetType("System.String")
        Dim doubleType As Type = Type.GetType("System.Double")
        ' Create Customer Columns on the table
        myDataTable.Columns.Add("UID", (doubleType))
        myDataTable.Columns.Add("Lne", (doubleType))
        myDataTable.Columns.Add("Part", (stringType))
        myDataTable.Columns.Add("RefPart", (stringType))
        myDataTable.Columns.Add("Description", (stringType))
        myDataTable.Columns.Add("Status", (stringType))
        myDataTable.Columns.Add("Ord", (doubleType))
        myDataTable.Columns.Add("Supp", (doubleType))
        myDataTable.Columns.Add("B/O", (doubleType))
        myDataTable.Columns.Add("RefPrice", (doubleType))
        myDataTable.Columns.Add("Disc", (stringType))
        myDataTable.Columns.Add("Price", (doubleType))
        myDataTable.Columns.Add("Nett", (doubleType))
        myDataTable.Columns.Add("StoreID", (stringType))
        myDataTable.Columns.Add("Cost", (doubleType))


        Return myDataTable
    End Function
    ''' <summary>
    ''' Returns the Customer table with one defaulted row, filled the same way as the Pbstrans
    ''' header. Its width depends on the order definition in use when it is called, so code that
    ''' writes DelAd1 or DelPCode needs the ChannelAdvisor definition selected.
    ''' </summary>
    Private Function CreateCustomerDT() As DataTable
        '=================================
        ' DB Table Details
        '=================================
        Dim myDataTable As New DataTable("Customer")
        Dim boolType As Type = Type.GetType("System.Boolean")
        Dim stringType As Type = Type.GetType("System.String")
        Dim doubleType As Type = Type.GetType("System.Double")
        ' Create Customer Columns on the table
        myDataTable.Columns.Add("UID", (doubleType))


        myDataTable.Columns.Add("CustCode", (stringType))

        myDataTable.Columns.Add("Name", (stringType))
        myDataTable.Columns.Add("Address1", (stringType))
        myDataTable.Columns.Add("Address2", (stringType))
        myDataTable.Columns.Add("Address3", (stringType))
        myDataTable.Columns.Add("PCode", (stringType))
        myDataTable.Columns.Add("Phone", (stringType))
        myDataTable.Columns.Add("Fax", (stringType))
        myDataTable.Columns.Add("Mobile", (stringType))
        myDataTable.Columns.Add("Internet", (stringType))
        myDataTable.Columns.Add("RptCode", (stringType))
        myDataTable.Columns.Add("Drawer", (stringType))
        myDataTable.Columns.Add("GSTExempt", (stringType))
        ' UCase folds the combo text before comparing, so ChannelAdvisor and channeladvisor both
        ' add the four delivery columns. That gives 18 columns, against 14 for any other
        ' definition.
        If UCase(cboOrderDef.Text) = "CHANNELADVISOR" Then
            myDataTable.Columns.Add("DelAd1", (stringType))
            myDataTable.Columns.Add("DelAd2", (stringType))
            myDataTable.Columns.Add("DelAd3", (stringType))
            myDataTable.Columns.Add("DelPCode", (stringType))
        End If


        ' Create an empty row
        ' Needs new row pased into xDX even though AddRow is a standalone process
        Dim myDataRow As DataRow
        myDataRow = myDataTable.NewRow()


        myDataTable.Rows.Add(myDataRow)
        ' Fill the row with the defaul values
        Dim col As DataColumn
        ' The same default fill as the Pbstrans row: text columns become "" and numeric ones 0, so
        ' no text or numeric cell goes out as DBNull.
        For Each col In myDataTable.Columns
            If col.DataType Is Type.GetType("System.String") Then
                myDataTable.Rows(0)(col.ColumnName) = ""
            End If
            If col.DataType Is Type.GetType("System.Double") Then
                myDataTable.Rows(0)(col.ColumnName) = 0
            End If
        Next

        ' send back the details
        Return myDataTable
    End Function
    ''' <summary>
    ''' Returns an empty MultiOrders table whose 33 columns, in order, form the eBay order layout.
    ''' Every column is String, so dates, prices and quantities are held as text, and any conversion
    ''' is left to the code that reads them.
    ''' </summary>
    Private Function CreateMultiEBAYOrdersDT() As DataTable
        Dim myDataTable As New DataTable("MultiOrders")
        Dim stringType As Type = Type.GetType("System.String")

        ' eBay Order output template
        myDataTable.Columns.Add("SalesRecordNumber", (stringType))
        myDataTable.Columns.Add("UserID", (stringType))
        myDataTable.Columns.Add("BuyerFullname", (stringType))
        myDataTable.Columns.Add("BuyerPhoneNumber", (stringType))
        myDataTable.Columns.Add("BuyerEmail", (stringType))
        myDataTable.Columns.Add("BuyerAddress1", (stringType))
        myDataTable.Columns.Add("BuyerAddress2", (stringType))
        myDataTable.Columns.Add("BuyerCity", (stringType))
        myDataTable.Columns.Add("BuyerState", (stringType))
        myDataTable.Columns.Add("BuyerPostcode", (stringType))
        myDataTable.Columns.Add("BuyerCountry", (stringType))
        myDataTable.Columns.Add("OrderID", (stringType))
        myDataTable.Columns.Add("ItemID", (stringType))
        myDataTable.Columns.Add("TransactionID", (stringType))
        myDataTable.Columns.Add("ItemTitle", (stringType))
        myDataTable.Columns.Add("Quantity", (stringType))
        myDataTable.Columns.Add("SalePrice", (stringType))
        myDataTable.Columns.Add("PostageandHandling", (stringType))
        myDataTable.Columns.Add("SalesTax", (stringType))
        myDataTable.Columns.Add("Insurance", (stringType))
        myDataTable.Columns.Add("TotalPrice", (stringType))
        myDataTable.Columns.Add("PaymentMethod", (stringType))
        myDataTable.Columns.Add("PayPalTransactionID", (stringType))
        myDataTable.Columns.Add("SaleDate", (stringType))
        myDataTable.Columns.Add("CheckoutDate", (stringType))
        myDataTable.Columns.Add("PaidonDate", (stringType))
        myDataTable.Columns.Add("PostedonDate", (stringType))
        myDataTable.Columns.Add("PostageService", (stringType))
        myDataTable.Columns.Add("FeedbackLeft", (stringType))
        myDataTable.Columns.Add("FeedbackReceived", (stringType))
        myDataTable.Columns.Add("NotestoYourself", (stringType))
        myDataTable.Columns.Add("CustomLabel", (stringType))
        myDataTable.Columns.Add("VariationDetails", (stringType))

        Return myDataTable
    End Function
    ''' <summary>
    ''' Returns an empty MultiOrders table whose columns depend on cboOrderDef when it is called:
    ''' one layout for neto, another with spaced header names for netoman, and no columns at all for
    ''' any other definition. The two layouts name their columns differently, for example ItemId and
    ''' Price against SKU and Item Unit Price. Rows must therefore be filled using the names of the
    ''' layout actually returned.
    ''' </summary>
    Private Function CreateMultiNetoOrdersDT() As DataTable
        Dim myDataTable As New DataTable("MultiOrders")
        Dim stringType As Type = Type.GetType("System.String")


        ' neto Order output template
        If LCase(cboOrderDef.Text) = "neto" Then
            myDataTable.Columns.Add("OrderID", (stringType))
            myDataTable.Columns.Add("TransactionID", (stringType))

            myDataTable.Columns.Add("OrderCreatedDate", (stringType))
            myDataTable.Columns.Add("BuyerID", (stringType))
            myDataTable.Columns.Add("BuyerName", (stringType))
            myDataTable.Columns.Add("BuyerEmail", (stringType))

            myDataTable.Columns.Add("Address1", (stringType))
            myDataTable.Columns.Add("Address2", (stringType))
            myDataTable.Columns.Add("City", (stringType))
            myDataTable.Columns.Add("StateOrProvince", (stringType))
            myDataTable.Columns.Add("PostalCode", (stringType))
            myDataTable.Columns.Add("Country", (stringType))


            myDataTable.Columns.Add("DelAddress1", (stringType))
            myDataTable.Columns.Add("DelAddress2", (stringType))

            myDataTable.Columns.Add("DelCity", (stringType))
            myDataTable.Columns.Add("DelStateOrProvince", (stringType))
            myDataTable.Columns.Add("DelPostalCode", (stringType))
            myDataTable.Columns.Add("DelCountry", (stringType))

            myDataTable.Columns.Add("ItemId", (stringType))
            myDataTable.Columns.Add("ItemName", (stringType))
            myDataTable.Columns.Add("FreightCharge", (stringType))
            myDataTable.Columns.Add("Quantity", (stringType))
            myDataTable.Columns.Add("Price", (stringType))
            myDataTable.Columns.Add("Cost", (stringType))

            myDataTable.Columns.Add("PaymentMethod", (stringType))
            myDataTable.Columns.Add("Shipping", (stringType))

            myDataTable.Columns.Add("GSTEligible", (stringType))
        End If

        If LCase(cboOrderDef.Text) = "netoman" Then
            myDataTable.Columns.Add("Order ID", (stringType))
            myDataTable.Columns.Add("Ship First Name", (stringType))
            myDataTable.Columns.Add("Ship Last Name", (stringType))
            myDataTable.Columns.Add("Ship Company", (stringType))

            myDataTable.Columns.Add("Ship Address 1", (stringType))
            myDataTable.Columns.Add("Ship Address 2", (stringType))
            myDataTable.Columns.Add("Ship City", (stringType))
            myDataTable.Columns.Add("Ship State", (stringType))
            myDataTable.Columns.Add("Ship Postcode", (stringType))
            myDataTable.Columns.Add("Ship Country", (stringType))
            myDataTable.Columns.Add("Shipping Method", (stringType))

            myDataTable.Columns.Add("SKU", (stringType))
            myDataTable.Columns.Add("Quantity", (stringType))
            myDataTable.Columns.Add("Tax Inclusive", (stringType))
            myDataTable.Columns.Add("Item Unit Price", (stringType))
            myDataTable.Columns.Add("Total Shipping Cost", (stringType))
            myDataTable.Columns.Add("Payment Method", (stringType))
            myDataTable.Columns.Add("Amount Paid", (stringType))

            myDataTable.Columns.Add("Sales Channel", (stringType))
            myDataTable.Columns.Add("Delivery Instruction", (stringType))
            myDataTable.Columns.Add("Date Invoiced", (stringType))
            myDataTable.Columns.Add("Purchase Order ID", (stringType))

            myDataTable.Columns.Add("Username", (stringType))
            myDataTable.Columns.Add("Customer Email", (stringType))
            myDataTable.Columns.Add("Ship Phone", (stringType))


        End If

        Return myDataTable
    End Function
    ''' <summary>
    ''' Returns an empty MultiOrders table in the ChannelAdvisor layout, built whatever cboOrderDef
    ''' holds. It shares its table name with the eBay and Neto builders, so the layout can be told
    ''' apart only by its columns.
    ''' </summary>
    Private Function CreateMultiChannelAdvisorOrdersDT() As DataTable
        Dim myDataTable As New DataTable("MultiOrders")
        Dim stringType As Type = Type.GetType("System.String")


        ' Channel Advisor Order output template
        myDataTable.Columns.Add("ChannelAdvisor Order ID", (stringType))
        myDataTable.Columns.Add("Order Date", (stringType))
        myDataTable.Columns.Add("Site Name", (stringType))
        myDataTable.Columns.Add("Order Total", (stringType))
        myDataTable.Columns.Add("Total Tax Price", (stringType))
        myDataTable.Columns.Add("Site Order ID", (stringType))


        myDataTable.Columns.Add("Billing First Name", (stringType))
        myDataTable.Columns.Add("Billing Last Name", (stringType))

        myDataTable.Columns.Add("Billing Address Line 1", (stringType))
        myDataTable.Columns.Add("Billing Address Line 2", (stringType))
        myDataTable.Columns.Add("Billing City", (stringType))
        myDataTable.Columns.Add("Billing State or Province", (stringType))
        myDataTable.Columns.Add("Billing Postal Code", (stringType))
        myDataTable.Columns.Add("Billing Country", (stringType))

        myDataTable.Columns.Add("Billing Day Phone", (stringType))
        myDataTable.Columns.Add("Billing Evening Phone", (stringType))
        myDataTable.Columns.Add("Buyer", (stringType))

        myDataTable.Columns.Add("Shipping First Name", (stringType))
        myDataTable.Columns.Add("Shipping Last Name", (stringType))

        myDataTable.Columns.Add("Shipping Address Line 1", (stringType))
        myDataTable.Columns.Add("Shipping Address Line 2", (stringType))
        myDataTable.Columns.Add("Shipping City", (stringType))
        myDataTable.Columns.Add("Shipping State or Province", (stringType))
        myDataTable.Columns.Add("Shipping Postal Code", (stringType))

        myDataTable.Columns.Add("Shipping Day Phone", (stringType))
        myDataTable.Columns.Add("Shipping Evening Phone", (stringType))
        myDataTable.Columns.Add("Total Shipping Price", (stringType))
        myDataTable.Columns.Add("Total Shipping Tax", (stringType))

        myDataTable.Columns.Add("Title", (stringType))
        myDataTable.Columns.Add("SKU", (stringType))
        myDataTable.Columns.Add("Unit Price", (stringType))
        myDataTable.Columns.Add("Quantity", (stringType))
        myDataTable.Columns.Add("Item Promotion", (stringType))

        Return myDataTable
    End Function
    ''' <summary>
    ''' Each carrier builder returns an empty table named POSTAL with only String columns. This one
    ''' holds the AusPost layout of cnsgnee fields, and its column order is the order of the
    ''' returned table.
    ''' </summary>
    Private Function CreatePostalDT_AusPost() As DataTable
        Dim myDataTable As New DataTable("POSTAL")
        Dim stringType As Type = Type.GetType("System.String")

        myDataTable.Columns.Add("merchantCnsgneeCode", (stringType))
        myDataTable.Columns.Add("cnsgneeName", (stringType))
        myDataTable.Columns.Add("cnsgneeBusName", (stringType))
        myDataTable.Columns.Add("cnsgneeAddrLine1", (stringType))
        myDataTable.Columns.Add("cnsgneeAddrLine2", (stringType))
        myDataTable.Columns.Add("cnsgneeAddrLine3", (stringType))
        myDataTable.Columns.Add("cnsgneeAddrLine4", (stringType))
        myDataTable.Columns.Add("cnsgneeSuburb", (stringType))
        myDataTable.Columns.Add("cnsgneeStateCode", (stringType))
        myDataTable.Columns.Add("cnsgneePcode", (stringType))
        myDataTable.Columns.Add("cnsgneeCntryCode", (stringType))
        myDataTable.Columns.Add("cnsgneeFaxNbr", (stringType))
        myDataTable.Columns.Add("cnsgneePhoneNbr", (stringType))
        myDataTable.Columns.Add("cnsgneeMobile", (stringType))
        myDataTable.Columns.Add("cnsgneeEmail", (stringType))
        myDataTable.Columns.Add("cnsgneeDelivyInstrn", (stringType))
        myDataTable.Columns.Add("cnsgneeCmnts", (stringType))

        Return myDataTable
    End Function
    ''' <summary>
    ''' Fastways layout of the POSTAL table. Names such as City N/A are the actual column keys and
    ''' must be used exactly as written when rows are filled.
    ''' </summary>
    Private Function CreatePostalDT_Fastways() As DataTable
        Dim myDataTable As New DataTable("POSTAL")
        Dim stringType As Type = Type.GetType("System.String")

        myDataTable.Columns.Add("Account_Number", (stringType))
        myDataTable.Columns.Add("Company_Name", (stringType))
        myDataTable.Columns.Add("Contact_Name", (stringType))
        myDataTable.Columns.Add("Address_1", (stringType))
        myDataTable.Columns.Add("Address_2", (stringType))
        myDataTable.Columns.Add("Suburb", (stringType))
        myDataTable.Columns.Add("City N/A", (stringType))
        myDataTable.Columns.Add("Postcode", (stringType))
        myDataTable.Columns.Add("Phone", (stringType))
        myDataTable.Columns.Add("Mobile", (stringType))
        myDataTable.Columns.Add("Email_Address", (stringType))
        myDataTable.Columns.Add("Special_Instructions_1", (stringType))
        myDataTable.Columns.Add("Special_Instructions_2", (stringType))
        myDataTable.Columns.Add("Special_Instructions_3", (stringType))


        Return myDataTable
    End Function
    ''' <summary>
    ''' DHL layout of the POSTAL table. Names containing / or spaces are valid DataColumn names and
    ''' must be matched exactly when rows are filled.
    ''' </summary>
    Private Function CreatePostalDT_DHL() As DataTable
        Dim myDataTable As New DataTable("POSTAL")
        Dim stringType As Type = Type.GetType("System.String")

        myDataTable.Columns.Add("NickName", (stringType))
        myDataTable.Columns.Add("Contact", (stringType))
        myDataTable.Columns.Add("Company", (stringType))
        myDataTable.Columns.Add("City", (stringType))
        myDataTable.Columns.Add("State", (stringType))

        myDataTable.Columns.Add("Country", (stringType))
        myDataTable.Columns.Add("Shipper/Recipient", (stringType))
        myDataTable.Columns.Add("Address1", (stringType))
        myDataTable.Columns.Add("Address2", (stringType))
        myDataTable.Columns.Add("Address3", (stringType))

        myDataTable.Columns.Add("Postal Code", (stringType))
        myDataTable.Columns.Add("Phone", (stringType))
        myDataTable.Columns.Add("Fax", (stringType))
        myDataTable.Columns.Add("Email", (stringType))
        myDataTable.Columns.Add("Tax Id", (stringType))

        myDataTable.Columns.Add("Extension", (stringType))
        myDataTable.Columns.Add("Bill Account Number", (stringType))
        myDataTable.Columns.Add("Suburb", (stringType))
        myDataTable.Columns.Add("CNPJ/CPF Tax Type", (stringType))
        myDataTable.Columns.Add("CNPJ/CPF Tax Id", (stringType))

        Return myDataTable
    End Function
    ''' <summary>
    ''' Moves an order file into a folder chosen by a short code, or to destination taken as a
    ''' literal path when it matches no code. Codes #0, #1, #2, #3, #4 and #E map to History,
    ''' Error\Duplicate, Error\TooOld, Error\BadFormat, Error\Deleted and Original under
    ''' txtOrderImportLocation, each keeping the source file name. A file already at the target is
    ''' first renamed aside with a tick-count suffix, so the earlier copy is not overwritten.
    ''' </summary>
    Public Sub fileOrderAway(ByVal FullFileNamePath As String, ByVal destination As String)
        'Verify destination file exists if it does move it again with the date and time in name
        Dim finalName As String = System.IO.Path.GetFileName(FullFileNamePath)

        If destination = "#0" Then
            'History
            destination = Trim(txtOrderImportLocation.Text & "\History\" & finalName)
        End If
        If destination = "#1" Then
            'Duplicate
            destination = Trim(txtOrderImportLocation.Text & "\Error\Duplicate\" & finalName)
        End If
        ' For the neto definition a too-old file is left where it is, because the method returns
        ' before anything is moved.
        If destination = "#2" Then
            'Too Old
            If LCase(cboOrderDef.Text) = "neto" Then Exit Sub

            destination = Trim(txtOrderImportLocation.Text & "\Error\TooOld\" & finalName)
        End If

        If destination = "#3" Then
            'Bad Format
            destination = Trim(txtOrderImportLocation.Text & "\Error\BadFormat\" & finalName)
        End If

        If destination = "#4" Then
            'Deleted
            destination = Trim(txtOrderImportLocation.Text & "\Error\Deleted\" & finalName)
        End If


        ' Under Option Compare Text these code tests ignore case, so #e is handled the same as #E.
        If destination = "#E" Then
            'Original BackUp
            destination = Trim(txtOrderImportLocation.Text & "\Original\" & finalName)
        End If
        ' The whole path is lowercased, so the moved file lands with a lowercase name; for
        ' example, Order1.CSV becomes order1.csv. This also lets the .csv and .txt replacements
        ' below match whatever case the extension had.
        destination = LCase(destination)

        ' For example, if history\order1.csv already exists, it is first renamed to
        ' history\order1_<ticks>.csv, where <ticks> is Now.Ticks, which frees the name for the
        ' incoming file. A name ending in neither .csv nor .txt gets no suffix.
        If File.Exists(destination) = True Then
            File.Move(destination, destination.Replace(".csv", "_" & Now.Ticks & ".csv").Replace(".txt", "_" & Now.Ticks & ".txt"))
        End If

        'Move into new location

        File.Move(FullFileNamePath, destination)


    End Sub

    ''' <summary>
    ''' Process.Start with a folder path opens it through the shell's file browser.
    ''' </summary>
    Private Sub btnOpenProduct_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenProduct.Click
        Process.Start(txtProdExportLocation.Text)

    End Sub

    Private Sub btnOpenOrders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenOrders.Click
        ' The > "" test is true for any non-blank path, so an empty or all-space import location
        ' does nothing instead of being passed to Process.Start.
        If Trim(txtOrderImportLocation.Text & "") > "" Then

            Process.Start(txtOrderImportLocation.Text)

        End If
    End Sub

    Private Sub btnOpenCustomer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenCustomer.Click
        Process.Start(txtCustExportLocation.Text)
    End Sub


    Private Sub lblViewOrders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblViewOrders.Click

    End Sub

    ''' <summary>
    ''' Only raises the shared StopOrderProcess flag, and nothing is interrupted here; processing
    ''' stops wherever code reads that flag. DoEvents lets pending window messages run before the
    ''' handler returns.
    ''' </summary>
    Private Sub btnStopProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopProcess.Click
        StopOrderProcess = True
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns s trimmed of leading and trailing spaces as a String. Appending "" first makes a
    ''' Nothing argument come back as "" rather than failing.
    ''' </summary>
    Public Function xtrim(ByVal s As Object) As String

        s = Trim(s & "")
        Return (s)
    End Function

End Class
