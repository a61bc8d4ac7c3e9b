' Exports supplier records from the database as a tab-separated text file laid out for an
' accounting import, and Option Compare Text makes VB string comparisons in this file
' case-insensitive. ExportSuppliers gets its query text from buildSupplierSQL and runs it through
' NetObj.GetPBSDataDS. It then fills 100_TaxCode from the boolean GSTEligible column and drops
' that column. Finally it writes a header of column names and one tab-joined line per row to
' Suppliers.txt in the folder typed into txtExportFolder. Progress and outcome are shown through
' lblStatus, PictureBox2 and the cursor, with Application.DoEvents letting the form repaint during
' the long loops.
Option Compare Text

Imports System.IO

Partial Public Class GLMYOB
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Returns nothing and lets no exception escape: every failure is caught and shown in a message
    ''' box, so callers can only see the result on the status label and icon.
    ''' </summary>
    Public Sub ExportSuppliers()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim DBF As String = "pbs.mdb"

            lblStatus.Text = "Reading Supplier Table..."
            Application.DoEvents()

            Dim DS As New DataSet
            Dim SQL As String = ""
            SQL = Me.buildSupplierSQL
            DS = NetObj.GetPBSDataDS(SQL, DBLcn, DBF, 0, True, ServerIP, "", False, "")

            ' A result with no tables is reported as a database error, while a table with no rows
            ' is reported as nothing to export.
            If (DS.Tables.Count > 0) Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim i As Integer
                    For i = 0 To DS.Tables(0).Rows.Count - 1
                        Dim dr As DataRow
                        dr = DS.Tables(0).Rows(i)
                        lblStatus.Text = "Preparing for MYOB Format - (Line: " & i & ")"
                        Application.DoEvents()
                        ' The query returns 100_TaxCode as an empty literal so it exists here to
                        ' be filled, for example GSTEligible True gives "GST" and False gives
                        ' "FRE".
                        If dr("GSTEligible") = True Then
                            dr("100_TaxCode") = "GST"
                        Else
                            dr("100_TaxCode") = "FRE"
                        End If

                    Next
                    ' Removed only after the loop has read it for every row, so it appears in
                    ' neither the header nor the data lines.
                    DS.Tables(0).Columns.Remove("GSTEligible")

                    lblStatus.Text = "Writing Supplier Export File... "
                    Application.DoEvents()

                    ' The folder text is trimmed and joined with "/", and FileMode.Create
                    ' overwrites any existing Suppliers.txt.
                    Dim FN As String = Trim(Me.txtExportFolder.Text) & "/" & "Suppliers.txt"
                    Using fsNew As New FileStream(FN, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Using srTest As New System.IO.StreamWriter(fsNew)

                    Dim r As String = ""
                    Dim j, k As Integer
                    ' Column order comes from the query's select list, so the header names keep
                    ' their numeric prefixes, such as 1_CoLastName, and each is followed by a tab.
                    For j = 0 To DS.Tables(0).Columns.Count - 1
                        r = r & DS.Tables(0).Columns(j).ColumnName & vbTab
                    Next
                    srTest.WriteLine(r)

                    For j = 0 To DS.Tables(0).Rows.Count - 1
                        Dim dr As DataRow
                        dr = DS.Tables(0).Rows(j)
                        r = ""
                        ' The label updates for rows whose index is not a multiple of 10, so for
                        ' example rows 1 to 9 update it and rows 0 and 10 do not.
                        If j Mod 10 <> 0 Then
                            lblStatus.Text = "Writing Supplier.txt File - (Line: " & j & ")"
                            Application.DoEvents()
                        End If

                        For k = 0 To DS.Tables(0).Columns.Count - 1
                            ' Concatenating "" turns a DBNull field into an empty string before
                            ' trimming, so null database values become empty fields instead of
                            ' throwing.
                            r = r & Trim(DS.Tables(0).Rows(j).Item(k) & "") & vbTab
                        Next
                        ' WriteLine adds its own line break after the vbCrLf already appended, so
                        ' each record is followed by an empty line in the file.
                        srTest.WriteLine(Trim(r) & vbCrLf)
                        r = ""
                    Next

                    srTest.Close()
                    End Using
                    End Using

                Else
                    lblStatus.Text = "### No data required for export..."
                    PictureBox2.Image = My.Resources.information_24
                    ' Exit Try skips the success message and icon but still reaches the lines
                    ' after End Try that show the icon and restore the cursor.
                    Exit Try
                End If
            Else
                lblStatus.Text = "### Error accessing database..."
                PictureBox2.Image = My.Resources.delete2_24
                Exit Try
            End If

            lblStatus.Text = ">>> Supplier Export Completed"
            PictureBox2.Image = My.Resources.check3_24

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox2.Image = My.Resources.delete2_24
        End Try
        ' Reached on every path (success, no data, database error or caught exception), so the
        ' icon set on that path is always shown and the wait cursor always cleared.
        PictureBox2.Visible = True

        Me.Cursor = Cursors.Default
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds the select list in the exact column order of the output file, because ExportSuppliers
    ''' writes columns by index. The aliases carry the field numbers, and '' literals fill fields
    ''' that have no source column.
    ''' </summary>
    Function buildSupplierSQL() As String
        Dim SQL As String = ""

        SQL = "Select "
        SQL &= " Name as 1_CoLastName,"
        SQL &= " '' as 2_FirstName,"
        SQL &= " SuppCode as 3_CardID,"
        SQL &= " '' as 4_CardStatus,"
        SQL &= " Address1 as 5_Addr1Line1,"
        SQL &= " Address2 as 6_Line2,"
        SQL &= " Address3 as 7_Line3,"
        SQL &= " '' as 8_Line4,"
        SQL &= " '' as 9_City,"
        SQL &= " '' as 10_State,"
        SQL &= " Pcode as 11_Postcode,"
        SQL &= " '' as 12_Country,"
        SQL &= " Phone as 13_Phone1,"
        SQL &= " Mobile as 14_Phone2,"
        SQL &= " '' as 15_Phone3,"
        SQL &= " Fax as 16_Fax,"
        SQL &= " AccountsEmail as 17_Email,"
        SQL &= " '' as 18_WWW,"
        SQL &= " Contact1 as 19_ContactName,"
        SQL &= " '' as 20_Salutation,"
        SQL &= " Delad1 as 21_Addr2Line1,"
        SQL &= " Delad2 as 22_Line2,"
        SQL &= " Delad3 as 23_Line3,"
        SQL &= " DelPcode as 24_Line4,"
        SQL &= " '' as 25_City,"
        SQL &= " '' as 26_State,"
        SQL &= " '' as 27_Postcode,"
        SQL &= " '' as 28_Country,"
        SQL &= " '' as 29_Phone1,"
        SQL &= " '' as 30_Phone2,"
        SQL &= " '' as 31_Phone3,"
        SQL &= " '' as 32_Fax,"
        SQL &= " salesemail as 33_Email,"
        SQL &= " '' as 34_WWW,"
        SQL &= " '' as 35_ContactName,"
        SQL &= " '' as 36_Salutation,"
        SQL &= " '' as 37_Addr3Line1,"
        SQL &= " '' as 38_Line2,"
        SQL &= " '' as 39_Line3,"
        SQL &= " '' as 40_Line4,"
        SQL &= " '' as 41_City,"
        SQL &= " '' as 42_State,"
        SQL &= " '' as 43_Postcode,"
        SQL &= " '' as 44_Country,"
        SQL &= " '' as 45_Phone1,"
        SQL &= " '' as 46_Phone2,"
        SQL &= " '' as 47_Phone3,"
        SQL &= " '' as 48_Fax,"
        SQL &= " '' as 49_Email,"
        SQL &= " '' as 50_WWW,"
        SQL &= " '' as 51_ContactName,"
        SQL &= " '' as 52_Salutation,"
        SQL &= " '' as 53_Addr4Line1,"
        SQL &= " '' as 54_Line2,"
        SQL &= " '' as 55_Line3,"
        SQL &= " '' as 56_Line4,"
        SQL &= " '' as 57_City,"
        SQL &= " '' as 58_State,"
        SQL &= " '' as 59_Postcode,"
        SQL &= " '' as 60_Country,"
        SQL &= " '' as 61_Phone1,"
        SQL &= " '' as 62_Phone2,"
        SQL &= " '' as 63_Phone3,"
        SQL &= " '' as 64_Fax,"
        SQL &= " '' as 65_Email,"
        SQL &= " '' as 66_WWW,"
        SQL &= " '' as 67_ContactName,"
        SQL &= " '' as 68_Salutation,"
        SQL &= " '' as 69_Addr5Line1,"
        SQL &= " '' as 70_Line2,"
        SQL &= " '' as 71_Line3,"
        SQL &= " '' as 72_Line4,"
        SQL &= " '' as 73_City,"
        SQL &= " '' as 74_State,"
        SQL &= " '' as 75_Postcode,"
        SQL &= " '' as 76_Country,"
        SQL &= " '' as 77_Phone1,"
        SQL &= " '' as 78_Phone2,"
        SQL &= " '' as 79_Phone3,"
        SQL &= " '' as 80_Fax,"
        SQL &= " '' as 81_Email,"
        SQL &= " '' as 82_WWW,"
        SQL &= " '' as 83_ContactName,"
        SQL &= " '' as 84_Salutation,"
        SQL &= " '' as 85_Picture,"
        SQL &= " '' as 86_Notes,"
        SQL &= " '' as 87_Identifiers,"
        SQL &= " '' as 88_CustomList1,"
        SQL &= " '' as 89_CustomList2,"
        SQL &= " '' as 90_CustomList3,"
        SQL &= " '' as 91_CustomField1,"
        SQL &= " '' as 92_CustomField2,"
        SQL &= " '' as 93_CustomField3,"
        ' With radV19Prem checked, two extra empty columns 94 and 95 are added. Otherwise
        ' numbering jumps from 93 to 96 and every line has two fewer fields.
        If radV19Prem.Checked = True Then
            SQL &= " '' as 94_BillingRate,"
            SQL &= " '' as 95_CostPerHour,"
        End If
        SQL &= " Terms as 96_TermsPaymentisDue,"
        SQL &= " Days as 97_DiscountDays,"
        SQL &= " '' as 98_BalanceDueDays,"
        SQL &= " Discount as 99_Discount,"
        ' Selected without an alias only so ExportSuppliers can derive 100_TaxCode from it before
        ' removing it.
        SQL &= " GSTEligible,"
        SQL &= " '' as 100_TaxCode,"
        SQL &= " '' as 101_CreditLimit,"
        SQL &= " '' as 102_TaxIDNo,"
        SQL &= " '' as 103_PaymentMethod,"
        SQL &= " '' as 104_PaymentNotes,"
        SQL &= " '' as 105_NameonCard,"
        SQL &= " '' as 106_CardNumber,"
        SQL &= " '' as 107_ExpiryDate,"
        SQL &= " BsbNo as 108_BSB,"
        SQL &= " Acctno as 109_AccountNumber,"
        SQL &= " Name as 110_AccountName,"
        SQL &= " '' as 111_StatementText,"
        SQL &= " '' as 112_SendRemittance,"
        SQL &= " '' as 113_RemittanceMethod,"
        SQL &= " '' as 114_RemittanceAddress,"
        SQL &= " ABN as 115_ABN,"
        SQL &= " '' as 116_ABNBranch,"
        SQL &= " '' as 117_VolumeDiscount,"
        SQL &= " '' as 118_SalesPurchaseLayout,"
        SQL &= " '' as 119_Account,"
        SQL &= " '' as 120_Comment,"
        SQL &= " '' as 121_ShippingMethod,"
        SQL &= " '' as 122_PrintedForm,"
        SQL &= " '' as 123_FreightTaxCode,"
        SQL &= " '' as 124_UseSuppliersTaxCode,"
        SQL &= " '' as 125_PaymentMemo,"
        SQL &= " '' as 126_InvoicePurchaseOrderDelivery,"
        SQL &= " '' as 127_Invoice,"
        SQL &= " '' as 128_PurchandRecordID"

        ' Only suppliers with a code greater than the empty string and NOGL false are exported,
        ' sorted by name and then code, which fixes the line order in the file.
        SQL &= " from supplier where suppcode > '' and NOGL = false order by Name, suppcode"

        Return SQL
    End Function

End Class
