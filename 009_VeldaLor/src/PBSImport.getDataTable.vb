' Builds an empty template table for the import type chosen in cboType, so the user can see and
' export the expected columns before loading a spreadsheet. The method first clears earlier import
' state (missHeaders, cellFlags, dtXLS, the grid and the totals). It then picks a column list for
' the type and sends it through NetObj to pbs.mdb or pbsref.mdb. The metadata rows that come back
' are turned into readable type labels, and the table is bound to dgData through dvData. Last, it
' sets currTable, currIndex1 and currIndex2 as the target table and key columns. Option Compare
' Text makes every string comparison and InStr against SelectedItem case-insensitive.
Option Compare Text
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.IO.Directory
Imports System.Data
Imports GemBox.Spreadsheet
Imports System.Security.Cryptography

Partial Public Class PBSImport
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns the bound template table, or an empty DataTable when the selected type has no column
    ''' list. In that empty case the grid has already been cleared.
    ''' </summary>
    Function getDataTable() As DataTable
        Dim returnDT As New DataTable
        Dim aRow As DataRow
        Dim sRow As DataRow
        Dim aCol As Object
        Dim sCmd As String
        Dim xfrString As String

        ' State from a previous load is cleared first, so flags and missing-header text from
        ' another import type cannot carry over.
        missHeaders = ""
        cellFlags.Clear()

        ' Unbinding and clearing the grid columns stops columns from the previously selected type
        ' from staying visible beside the new ones.
        dtXLS.Reset()
        dgData.Columns.Clear()
        dgData.DataSource = Nothing
        sCmd = ""
        pnlArea.Visible = False

        ' The counters are zeroed before displayNote runs, so whatever it shows reflects the reset
        ' state.
        totalNew = 0
        totalEdited = 0
        totalOver = 0
        displayNote()

        ' Each branch selects Top 1 with Where Uid = 0. What the code uses afterwards is the
        ' column layout and the type and size rows the transfer returns, not record data.
        If cboType.SelectedItem = "Customer" Then
            sCmd = "Select Top 1 CustCode, Name, Billto, Address1, Address2, Address3, Pcode, Delad1, Delad2, Delad3, Delpcode, "
            sCmd &= "Phone, Fax, Mobile, Contact1, Contact2, Salesman, Commrate, Area, Rptcode, Pricelvl, Priceas, "
            sCmd &= "Crdlmt, Terms, Bsbno, Acctno, Bank, Branch, Drawer, Frtrate, Courier, Notes, PromoAs, Budget,"
            sCmd &= "Cashdisc, Mktcode, Days, Rebate, Fee, Cycle, ABN, ID, Internet, Salesemail, Accountsemail, CustomerType, "
            sCmd &= "Active, BkOrd, ChkCredit, NoStatement, NoPromo, Financed, NoFreight, GSTExempt, EmailStmtYN, EmailInvoiceYN, Hidden, "
            sCmd &= "SpecFile, WebURL, OverRideF8, PriceDisk, PriceLastInvoiced, PrimarySupplierPriceF, EnforcePriceF, GLCode "
            sCmd &= "From Customer Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Supplier" Then
            sCmd = "Select Top 1 SuppCode, Name, Billto, Address1, Address2, Address3, Pcode, Delad1, Delad2, Delad3, Delpcode, "
            sCmd &= "Phone, Fax, Mobile, Contact1, Contact2, Rptcode, MinStk, MaxStk, Cycle, AcnNo, Acctno, Bank, Notes, Account, "
            sCmd &= "Method, MinSea, MaxSea, Discount, Days, GLCode, Payee, ABN, Email, Salesemail, Accountsemail,   "
            sCmd &= "Active, Import, KitMFG, TaxInc, BkOrd, TfrOnly, MarkupYN, NoGL, GSTEligible, EmailSupplierOrderYN, Hidden, SpecFile, WebURL  "
            sCmd &= "From Supplier Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Product" Then
            sCmd = "Select Top 1 Part, Descr, Barcode, GrpCode, SubGroup, PriceLvl, TaxCode, Price1, Price2, Price3, Price4, Price5, Price6, "
            sCmd &= "Promo1, Promo2, Promo3, Promo4, Promo5, Promo6, PricePc1, PricePc2, PricePc3, PricePc4, PricePc5, PricePc6, "
            sCmd &= "ProStDate, ProFinDate, Future1, Future2, Future3, Future4, Future5, Future6, FutStartDt, LastCost, CurrCost, FutCost, "
            sCmd &= "Duty, Weight, Location, OEM, MinLvlQty, MaxLvlQty, Notes, PrefSupp, PrefSupp2, Markup, CodeField, UnitQty, PackSize, UnitPurch, "
            sCmd &= "Volume, Deposit, LabLine1, LabLine2, LabLine3, LabLine4, Specs1, Specs2, Specs3, UnitSale, Category, Brand, DGCode, "
            sCmd &= "Active, LabPrint, LabPrice, LabRetail, FixPrice, KitYN, ZeroStock, Tag, PriceList, Romanual, Hidden, SpecFile, WebURL, PictureFile "
            sCmd &= ""
            ' InStkQty is added only when allowInStkQtyUpdateYN is set. The leading comma joins it
            ' to PictureFile, and the trailing space keeps it apart from From.
            If allowInStkQtyUpdateYN = True Then
                sCmd &= ",InStkQty "
            End If
            sCmd &= "From Product Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Product - Barcode/Part" Then
            ' Same columns as Product, but Barcode comes first, which matches currIndex1 = Barcode
            ' set further down.
            sCmd = "Select Top 1 Barcode, Part, Descr, GrpCode, SubGroup, PriceLvl, TaxCode, Price1, Price2, Price3, Price4, Price5, Price6, "
            sCmd &= "Promo1, Promo2, Promo3, Promo4, Promo5, Promo6, PricePc1, PricePc2, PricePc3, PricePc4, PricePc5, PricePc6, "
            sCmd &= "ProStDate, ProFinDate, Future1, Future2, Future3, Future4, Future5, Future6, FutStartDt, LastCost, CurrCost, FutCost, "
            sCmd &= "Duty, Weight, Location, OEM, MinLvlQty, MaxLvlQty, Notes, PrefSupp, PrefSupp2, Markup, CodeField, UnitQty, PackSize, UnitPurch, "
            sCmd &= "Volume, Deposit, LabLine1, LabLine2, LabLine3, LabLine4, Specs1, Specs2, Specs3, UnitSale, Category, Brand, DGCode, "
            sCmd &= "Active, LabPrint, LabPrice, LabRetail, FixPrice, KitYN, ZeroStock, Tag, PriceList, Romanual, Hidden, SpecFile, WebURL, PictureFile "
            sCmd &= ""
            If allowInStkQtyUpdateYN = True Then
                sCmd &= ",InStkQty "
            End If
            sCmd &= "From Product Where Uid = 0 "
        ElseIf cboType.SelectedItem = "ProdPack" Then
            sCmd = "Select Top 1 Part,UnitQty,UnitBarCode,UnitLength,UnitWidth,UnitHeight,UnitWeight,UnitVolume,UnitM2,UnitPack,"
            sCmd &= "InnerQty,InnerBarCode,InnerLength,InnerWidth,InnerHeight,InnerWeight,InnerVolume,InnerM2,InnerPack,"
            sCmd &= "OuterQty,OuterBarCode,OuterLength,OuterWidth,OuterHeight,OuterWeight,OuterVolume,OuterM2,OuterPack,"
            sCmd &= "LayerQty,LayerBarCode,LayerLength,LayerWidth,LayerHeight,LayerWeight,LayerVolume,LayerM2,LayerPack,"
            sCmd &= "PalletQty,PalletBarCode,PalletLength,PalletWidth,PalletHeight,PalletWeight,PalletVolume,PalletM2,PalletPack,PackingNote "
            sCmd &= "From ProdPack Where Uid = 0 "
        ElseIf cboType.SelectedItem = "ProdCsgn" Then
            ' The trailing space after MaxLvlQty keeps the optional InStkQty clause and From
            ' correctly separated.
            sCmd = "Select Top 1 Part, Area, Location, MinLvlQty, MaxLvlQty "
            If allowInStkQtyUpdateYN = True Then
                sCmd &= ",InStkQty "
            End If
            sCmd &= "From ProdCsgn Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Matrix - Part" Then
            ' All four Matrix variants and the promotion matrix read CustPrce, but each exposes a
            ' different column subset that fits its key columns.
            sCmd = "Select Top 1 CustCode, Part, Price, Disc, QtyPrice, CustPart, StartDate, EndDate, Note "
            sCmd &= "From CustPrce Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Matrix - Grp/Sub" Then
            sCmd = "Select Top 1 CustCode, Group, Subgroup, Disc, GrpPrice, StartDate, EndDate, Note "
            sCmd &= "From CustPrce Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Matrix - Brand" Then
            sCmd = "Select Top 1 CustCode, Brand, Disc, GrpPrice, QtyPrice, StartDate, EndDate, Note "
            sCmd &= "From CustPrce Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Matrix - Grp/Sub/Brand" Then
            sCmd = "Select Top 1 CustCode, Group, Subgroup, Brand, Disc, GrpPrice, QtyPrice, StartDate, EndDate, Note "
            sCmd &= "From CustPrce Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Customer Promotion Matrix" Then
            sCmd = "Select Top 1 PromoCode, Note, Part, Price, Group, Subgroup, Disc, GrpPrice, StartDate, EndDate "
            sCmd &= "From CustPrce Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Reference File - Mfg/Part" Then
            sCmd = "Select Top 1 MfgCode, Part, Desc, Group, Subgroup, PriceA, PriceB, PriceC, PriceD, PriceE, PriceF, Cost, "
            sCmd &= "AAPI, Barcode, OEM, PackSize, Taxrate, Brand, Markup "
            sCmd &= "From RefPart Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Reference File - Part/Brand" Then
            ' Same column list as Reference File - Mfg/Part; the two types differ only in the key
            ' columns assigned below.
            sCmd = "Select Top 1 MfgCode, Part, Desc, Group, Subgroup, PriceA, PriceB, PriceC, PriceD, PriceE, PriceF, Cost, "
            sCmd &= "AAPI, Barcode, OEM, PackSize, Taxrate, Brand, Markup "
            sCmd &= "From RefPart Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Alternates - Part/SuppPart" Then
            sCmd = "Select Top 1 SuppProd, SuppPart, SuppCode, SuppBCode, SuppCost, SuppFOB, SuppFutCost, SuppFutDate, Active "
            sCmd &= "From ProdAlt Where Uid = 0 "
        ElseIf cboType.SelectedItem = "Alternates - Part/SuppCode" Then
            sCmd = "Select Top 1 SuppProd, SuppPart, SuppCode, SuppBCode, SuppCost, SuppFOB, SuppFutCost, SuppFutDate, Active "
            sCmd &= "From ProdAlt Where Uid = 0 "
        ElseIf cboType.SelectedItem = "A1 Promotional Catalogue" Then
            sCmd = "Select Top 1 Part, Descr, Barcode, OEM, Promo1, ProStDate, ProFinDate, Promo2, Promo3, Promo4, Promo5, Promo6, "
            sCmd &= "LabLine1, LabLine2, LabLine3, LabLine4, Specs1, Specs2, Specs3, Category, Brand, GrpCode, SubGroup, PriceLvl, TaxCode "
            sCmd &= "From Product Where Uid = 0 "
            ' displayNote is called a second time here, after the reset call above, for this type
            ' only.
            displayNote()
        ElseIf cboType.SelectedItem = "PeachOnline Users" Then
            sCmd = "Select Top 1 Username,CustCode,CustomerName, Name, Warehouse,Password,AltPDFLocation,Area,AvailableIncludesBO,ChargeFreight,"
            sCmd &= "DisableAccess,EditPrices,EnforceBackorder,EnforcePacksize,Exclude,FlaggedNotes,InvoicingAccess,LoadForm,LockArea,LockSalesman,"
            sCmd &= "MaxOrderStock,OEMAccess,OrderAccess,RennezaStockedOnly,PriceListOnly,Rebate,SearchAlternates,SelectCourier,CheckAvailable,"
            sCmd &= "ShowCategory,ShowDiscount,ShowETADate,ShowProductNotes,ShowSpecials,SuppressRefPrice,TradeConnect,DefaultLayout,ClientStatus,"
            sCmd &= "ViewCost, ViewProfit, ViewSales, CatalogName, LocalServerIP, LocalServerDataPath, PeachSupplierCode, MobileAccess "
            sCmd &= "From POLUsers Where Uid = 0 "
        Else
            ' An unrecognised type shows a message and returns the empty table; lnkLoadXLS and
            ' lnkExport are left as they were.
            MsgBox(cboType.SelectedItem & " Table not available yet...")
            Return returnDT
        End If

        ' Guard for a branch that left the command empty.
        If sCmd = "" Then Return returnDT
        xfrString = ""

        ' Any type whose text contains "reference" is read from pbsref.mdb; every other type reads
        ' pbs.mdb.
        If InStr(LCase(cboType.SelectedItem), "reference") > 0 Then
            xfrString = NetObj.GetFieldsDX(sCmd, DBLocation, "pbsref.mdb", ServerIP)
        Else
            xfrString = NetObj.GetFieldsDX(sCmd, DBLocation, "pbs.mdb", ServerIP)
        End If
        returnDT = NetObj.CreateDataTableFromDX(xfrString)

        ' Conversion runs only when exactly three rows come back. The code reads row 0 as type
        ' codes and row 1 as sizes; any other row count leaves the table unchanged.
        If returnDT.Rows.Count = 3 Then
            aRow = returnDT.Rows(0)
            sRow = returnDT.Rows(1)

            ' The raw type code and size are kept on each column as ExtendedProperties before row
            ' 1 is overwritten. Codes map as follows: 1 becomes "Yes/No", 3 to 7 become "Num", 8
            ' becomes "dd/MM/yyyy", 10 becomes "Text (size)" and 12 becomes "Text (9999)".
            ' Example: a column with type 10 and size 50 displays "Text (50)". Any other code
            ' keeps the raw size value.
            For Each aCol In returnDT.Columns
                aCol.ExtendedProperties.Add("type", aRow(aCol))
                aCol.ExtendedProperties.Add("size", sRow(aCol))

                If aRow(aCol) = 1 Then
                    sRow(aCol) = "Yes/No"
                End If
                If aRow(aCol) = 3 Then
                    sRow(aCol) = "Num"
                End If
                If aRow(aCol) = 4 Then
                    sRow(aCol) = "Num"
                End If
                If aRow(aCol) = 5 Then
                    sRow(aCol) = "Num"
                End If
                If aRow(aCol) = 6 Then
                    sRow(aCol) = "Num"
                End If
                If aRow(aCol) = 7 Then
                    sRow(aCol) = "Num"
                End If
                If aRow(aCol) = 8 Then
                    sRow(aCol) = "dd/MM/yyyy"
                End If

                If aRow(aCol) = 10 Then
                    sRow(aCol) = "Text (" & sRow(aCol) & ")"
                End If

                If aRow(aCol) = 12 Then
                    sRow(aCol) = "Text (9999)"
                End If
            Next
            returnDT.Rows.RemoveAt(0) 'remove type settings from top of table (leaving size settings)
            ' After RemoveAt(0), the original row 1 shifts to index 0 and the original row 2 to
            ' index 1. This call therefore removes the third original row, leaving only the label
            ' row.
            returnDT.Rows.RemoveAt(1)
        End If

        ' Binding goes through dvData rather than the table directly. The single label row is
        ' shown in DimGray.
        dvData.Table = returnDT
        dgData.DataSource = dvData
        dgData.RowsDefaultCellStyle.ForeColor = Color.DimGray

        ' Both links are enabled only on this path, after a template has been built.
        lnkLoadXLS.Enabled = True
        lnkExport.Enabled = True

        ' Customer/CustCode with no second key are the defaults. Each If below overrides them for
        ' its own type, and Customer keeps the defaults.
        currTable = "Customer"
        currIndex1 = "CustCode"
        currIndex2 = ""
        If cboType.SelectedItem = "Product" Then
            currTable = "Product"
            currIndex1 = "Part"
        End If

        If cboType.SelectedItem = "Product - Barcode/Part" Then
            currTable = "Product"
            currIndex1 = "Barcode"
            currIndex2 = "Part"
        End If

        If cboType.SelectedItem = "ProdPack" Then
            currTable = "ProdPack"
            currIndex1 = "Part"
        End If
        If cboType.SelectedItem = "Supplier" Then
            currTable = "Supplier"
            currIndex1 = "SuppCode"
        End If
        If cboType.SelectedItem = "ProdCsgn" Then
            currTable = "ProdCsgn"
            currIndex1 = "Part"
            currIndex2 = "Area"
        End If
        ' InStr returns a position, and any nonzero value counts as True. "Customer Promotion
        ' Matrix" also contains "Matrix", so it passes through here first and is then overridden
        ' by the block below it; keep that order.
        If InStr(cboType.SelectedItem, "Matrix") Then
            currTable = "CustPrce"
            currIndex1 = "CustCode"

            If cboType.SelectedItem = "Matrix - Part" Then
                currIndex2 = "Part"
            End If

            If cboType.SelectedItem = "Matrix - Grp/Sub" Then
                ' Grp/Sub uses only Group as its second key, not Subgroup.
                currIndex2 = "Group"
            End If

            ' Grp/Sub/Brand also keys on Brand only.
            If cboType.SelectedItem = "Matrix - Brand" Or cboType.SelectedItem = "Matrix - Grp/Sub/Brand" Then
                currIndex2 = "Brand"
            End If
        End If

        If cboType.SelectedItem = "Customer Promotion Matrix" Then
            currTable = "CustPrce"
            currIndex1 = "PromoCode"
            currIndex2 = ""
        End If

        If cboType.SelectedItem = "Reference File - Mfg/Part" Then
            currTable = "RefPart"
            currIndex1 = "MfgCode"
            currIndex2 = "Part"
        End If
        If cboType.SelectedItem = "Reference File - Part/Brand" Then
            currTable = "RefPart"
            currIndex1 = "Part"
            currIndex2 = "Brand"
        End If
        If cboType.SelectedItem = "Alternates - Part/SuppPart" Then
            currTable = "ProdAlt"
            currIndex1 = "SuppProd"
            currIndex2 = ""
        End If
        If cboType.SelectedItem = "Alternates - Part/SuppCode" Then
            currTable = "ProdAlt"
            currIndex1 = "SuppProd"
            currIndex2 = "SuppCode"
        End If
        ' A1 uses Barcode then Part as keys, like Product - Barcode/Part, even though its column
        ' list starts with Part.
        If cboType.SelectedItem = "A1 Promotional Catalogue" Then
            currTable = "Product"
            currIndex1 = "Barcode"
            currIndex2 = "Part"
        End If
        ' Because comparisons are case-insensitive, UserName here matches the Username column
        ' selected above.
        If cboType.SelectedItem = "PeachOnline Users" Then
            currTable = "POLUsers"
            currIndex1 = "UserName"
            currIndex2 = ""
        End If
        ' resizeGrid runs after binding, so it works on the new columns.
        resizeGrid()

        ' The same table is both returned and bound to the grid through dvData.
        Return returnDT
    End Function

End Class
