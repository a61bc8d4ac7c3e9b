' Option Compare Text makes every label match with = in this class ignore case. The calc routines
' take one subtotal row at a time and match its Comments text against fixed total labels. For each
' column flagged in colTotal, they add or subtract SubTotalValue into class-level arrays.
' insertGLCalculations later reads those arrays to insert Gross Profit, Nett Profit, Working
' Capital, Nett Assets or Nett Balance rows, so every subtotal row must pass through the matching
' calc routine first. A separate export path fetches dangerous-goods data, renames its columns and
' adds a total row before passing the table to exportDStoXLS.
Option Compare Text
Imports GemBox.Spreadsheet
Imports System.Web
Partial Public Class GenerateXLReport

#Region "Trading Accounts"

#Region "Profit And Loss"

    ''' <summary>
    ''' Builds gross and net profit per column from one subtotal row and returns rwCnt unchanged.
    ''' Example for one column: income 1000, direct expenses 400 and overhead 250 give GPTotal 1000
    ''' − 400 = 600 and NPTotal 1000 − 400 − 250 = 350. A row with any other label changes nothing.
    ''' </summary>
    Function calcProfitLoss(ByVal rwCnt As Integer, ByVal dt As DataTable, ByVal dr As DataRow) As Integer

        Dim IG, DEG, OEG As Integer

        ' Case is ignored here, but the label must otherwise match exactly, so surrounding spaces
        ' prevent a match; tallyGLTotals compares the xTrim result instead.
        If dr.Item("Comments") = "T:Total Income" Then
            For IG = 0 To colCount - 1
                If colTotal(IG) Then
                    ' Appending "" turns an unset (Nothing) slot into an empty string, which Val
                    ' reads as 0, so the first subtotal starts the total from zero.
                    GPTotal(IG) = Val(GPTotal(IG) & "") + SubTotalValue(IG)
                    NPTotal(IG) = Val(NPTotal(IG) & "") + SubTotalValue(IG)
                End If
            Next
        End If

        If dr.Item("Comments") = "T:Total Direct Expenses" Then
            For DEG = 0 To colCount - 1
                If colTotal(DEG) Then
                    ' Direct expenses lower both totals, because gross profit is already net of
                    ' them.
                    GPTotal(DEG) = Val(GPTotal(DEG) & "") - SubTotalValue(DEG)
                    NPTotal(DEG) = Val(NPTotal(DEG) & "") - SubTotalValue(DEG)
                End If
            Next

        End If

        If dr.Item("Comments") = "T:Total Overhead Expenses" Then
            For OEG = 0 To colCount - 1
                If colTotal(OEG) Then
                    ' Overheads come off net profit only, so gross profit stays at income less
                    ' direct expenses.
                    NPTotal(OEG) = Val(NPTotal(OEG) & "") - SubTotalValue(OEG)
                End If
            Next
        End If

        Return rwCnt
    End Function

#End Region

#Region "Balance Sheet"

    ''' <summary>
    ''' Builds working capital and net assets per column from one subtotal row. Example: current
    ''' assets 500, current liabilities 200, non-current assets 800 and non-current liabilities 300
    ''' give WCTotal 500 − 200 = 300 and NATotal 500 − 200 + 800 − 300 = 800.
    ''' </summary>
    Function calcBalanceSheet(ByVal rwCnt As Integer, ByVal dt As DataTable, ByVal dr As DataRow) As Integer

        Dim CAG, CLG, NCAG, NCLG As Integer

        If dr.Item("Comments") = "T:Total Current Assets" Then
            For CAG = 0 To colCount - 1
                If colTotal(CAG) Then
                    ' Current assets count toward both working capital and net assets.
                    WCTotal(CAG) = Val(WCTotal(CAG) & "") + SubTotalValue(CAG)
                    NATotal(CAG) = Val(NATotal(CAG) & "") + SubTotalValue(CAG)
                End If
            Next
        End If

        If dr.Item("Comments") = "T:Total Current Liabilities" Then
            For CLG = 0 To colCount - 1
                If colTotal(CLG) Then
                    WCTotal(CLG) = Val(WCTotal(CLG) & "") - SubTotalValue(CLG)
                    NATotal(CLG) = Val(NATotal(CLG) & "") - SubTotalValue(CLG)
                End If
            Next
        End If

        ' Non-current items affect net assets only and leave working capital alone.
        If dr.Item("Comments") = "T:Total Non Current Assets" Then
            For NCAG = 0 To colCount - 1
                If colTotal(NCAG) Then
                    NATotal(NCAG) = Val(NATotal(NCAG) & "") + SubTotalValue(NCAG)
                End If
            Next
        End If

        If dr.Item("Comments") = "T:Total Non Current Liabilities" Then
            For NCLG = 0 To colCount - 1
                If colTotal(NCLG) Then
                    NATotal(NCLG) = Val(NATotal(NCLG) & "") - SubTotalValue(NCLG)
                End If
            Next
        End If

        Return rwCnt
    End Function

#End Region

#Region "Trial Balance Calc"
    ''' <summary>
    ''' Builds one signed balance per column in NBTotal. Income, capital and reserves, and current
    ''' and non-current liabilities are subtracted; expenses and current and non-current assets are
    ''' added. Example: income 1000, expenses 700, assets 900, capital 400 and current liabilities
    ''' 200 give −1000 + 700 + 900 − 400 − 200 = 0.
    ''' </summary>
    Function calcTrialBalance(ByVal rwCnt As Integer, ByVal dt As DataTable, ByVal dr As DataRow) As Integer

        Dim IG, CLTG, CATG, DEG, OEG As Integer

        If dr.Item("Comments") = "T:Total Income" Then
            For IG = 0 To colCount - 1
                If colTotal(IG) Then
                    NBTotal(IG) = Val(NBTotal(IG) & "") - SubTotalValue(IG)
                End If
            Next
        End If

        ' Both expense groups share one branch because they are added the same way.
        If dr.Item("Comments") = "T:Total Direct Expenses" Or dr.Item("Comments") = "T:Total Overhead Expenses" Then
            For DEG = 0 To colCount - 1
                If colTotal(DEG) Then
                    NBTotal(DEG) = Val(NBTotal(DEG) & "") + SubTotalValue(DEG)
                End If
            Next
        End If

        ' ignore other totals for liability and asses
        If dr.Item("Comments") = "T:Total Capital & Reserves" Or dr.Item("Comments") = "T:Total Current Liabilities" Then
            For CLTG = 0 To colCount - 1
                If colTotal(CLTG) Then
                    NBTotal(CLTG) = Val(NBTotal(CLTG) & "") - SubTotalValue(CLTG)
                End If
            Next
        End If

        If dr.Item("Comments") = "T:Total Current Assets" Or dr.Item("Comments") = "T:Total Non Current Assets" Then
            For CATG = 0 To colCount - 1
                If colTotal(CATG) Then
                    NBTotal(CATG) = Val(NBTotal(CATG) & "") + SubTotalValue(CATG)
                End If
            Next
        End If

        If dr.Item("Comments") = "T:Total Non Current Liabilities" Then
            For OEG = 0 To colCount - 1
                If colTotal(OEG) Then
                    NBTotal(OEG) = Val(NBTotal(OEG) & "") - SubTotalValue(OEG)
                End If
            Next
        End If

        Return rwCnt
    End Function

#End Region

#End Region


    ''' <summary>
    ''' Builds the dangerous-goods workbook from DGSql. Any exception, including a missing column or
    ''' an empty dtInfo, is caught. In that case it returns an Xitem holding a new ExcelFile and an
    ''' xResult of "!" followed by the message. On success the result of exportDStoXLS is returned.
    ''' </summary>
    Function exportDGReport(ByVal DGSql As String, ByVal dtInfo As DataTable,
                            ByVal DBLocation As String, ByVal serverIP As String, ByVal reportText As String, ByVal RptFormat As Integer) As Xitem
        Dim xi As New Xitem
        Try

            ' Each Replace removes one exact select-list fragment, which drops those columns from
            ' the query. String.Replace is ordinal and is not affected by Option Compare Text, so
            ' a fragment that differs in case or spacing stays in the query.
            DGSql = DGSql.Replace("product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(product.part) as productpart,first(product.dgcode) as productdgcode,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.dgcode) as productdgcode,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,first(product.dgcode) as productdgcode,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,first(product.dgcode) as productdgcode,", "")

            DGSql = DGSql.Replace("first(dnggoods.description) as dnggoodsdescription,first(product.part) as productpart,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,", "")


            Dim ds As DataSet
            ' With no serverIP the query runs through GetPBSData; otherwise it is sent to the
            ' server inside a request string.
            If serverIP = "" Then
                ds = NetObj.GetPBSData(DGSql, "DGN", DBLocation, "", 0, False, "", "", False, "")
            Else
                ' The < and & characters are swapped for ` and ^ before the SQL goes into the
                ' request, because a raw & would end the sql parameter at that point.
                DGSql = DGSql.Replace("<", "`").Replace("&", "^")
                Dim sget As String = "f=getpbsdatadx&sql=" & DGSql & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(serverIP, sget)
            End If
            ' A DataSet with no tables counts as a failed connection and is reported through the
            ' Catch block.
            If ds.Tables.Count = 0 Then Throw New ArgumentException("Error Connecting...")

            Dim GridData As New DataTable
            GridData = ds.Tables(0)

            ' Each raw field name becomes a display heading, and absent columns are skipped. Both
            ' productinstkqty and prodcsgninstkqty map to In Stk, so the table should carry only
            ' one of them; the second rename would clash with the first.
            If GridData.Columns.Contains("productdgcode") Then GridData.Columns("productdgcode").ColumnName = "UN Code"
            If GridData.Columns.Contains("dnggoodsdescription") Then GridData.Columns("dnggoodsdescription").ColumnName = "DG Description"
            If GridData.Columns.Contains("dnggoodsdgclass") Then GridData.Columns("dnggoodsdgclass").ColumnName = "DG Class"
            If GridData.Columns.Contains("dnggoodspackinggroup") Then GridData.Columns("dnggoodspackinggroup").ColumnName = "Packing Group"
            If GridData.Columns.Contains("dnggoodshazchemcode") Then GridData.Columns("dnggoodshazchemcode").ColumnName = "Hazchem Code"
            If GridData.Columns.Contains("productunitsale") Then GridData.Columns("productunitsale").ColumnName = "Type of Package"
            If GridData.Columns.Contains("productinstkqty") Then GridData.Columns("productinstkqty").ColumnName = "In Stk"
            If GridData.Columns.Contains("prodcsgninstkqty") Then GridData.Columns("prodcsgninstkqty").ColumnName = "In Stk"
            If GridData.Columns.Contains("prodcsgnarea") Then GridData.Columns("prodcsgnarea").ColumnName = "Area"

            ' The total row built below puts "G:" in this new XLSDEF column.
            GridData.Columns.Add("XLSDEF")
            ' UN Code is converted to String so the total row can hold the text "Report Total"
            ' there.
            ChangeDataTableColumnDataType(GridData, "UN Code", GetType(String))

            ' The total row is added only after the loop, so only data rows are summed. The row
            ' keeps its running sums in its own weight, volume and In Stk cells. All three columns
            ' must exist, or the item lookups throw.
            Dim ndr As DataRow
            ndr = GridData.NewRow
            ndr.Item("UN Code") = "Report Total"
            ndr.Item("XLSDEF") = "G:"
            For td = 0 To GridData.Rows.Count - 1
                ndr.Item("weight") = xVal(ndr.Item("weight")) + xVal(GridData.Rows(td).Item("weight"))
                ndr.Item("volume") = xVal(ndr.Item("volume")) + xVal(GridData.Rows(td).Item("volume"))
                ndr.Item("In Stk") = xVal(ndr.Item("In Stk")) + xVal(GridData.Rows(td).Item("In Stk"))
            Next
            ' The renames come after the loop so that the lookups above still find the original
            ' names.
            GridData.Columns("weight").ColumnName = "Total Weight (KG)"
            GridData.Columns("volume").ColumnName = "Total Volume (L)"
            GridData.Rows.Add(ndr)

            ' Every column, including XLSDEF, gets the same ExcelBorder extended property set to
            ' BorderRight.
            For cl = 0 To GridData.Columns.Count - 1
                GridData.Columns(cl).ExtendedProperties.Add("ExcelBorder", "BorderRight")
            Next

            ' The sheet title is fixed; Name and PbsDate come from the first dtInfo row, so dtInfo
            ' needs at least one row.
            Return exportDStoXLS(GridData, "Dangerous Goods", dtInfo.Rows(0).Item("Name"), dtInfo.Rows(0).Item("PbsDate"), reportText, 2)

        Catch ex As Exception
            xi.xEF = New ExcelFile
            xi.xResult = "!" & ex.Message
            Return xi
        End Try

    End Function

    ''' <summary>
    ''' Returns True on every call.
    ''' </summary>
    Function IsFieldExcludedFromSumming() As Boolean
        Return True

    End Function

    ''' <summary>
    ''' An empty field gives False. For a qualified name only the part after the first dot is kept,
    ''' so "product.instkqty" becomes "instkqty" and "a.b.c" becomes "b". The final return of 0
    ''' converts to False.
    ''' </summary>
    Function IsFieldExcludedFromTotals(ByVal field As String) As Boolean
        If field = "" Then Return False

        If InStr(field, ".", CompareMethod.Text) > 0 Then
            field = field.Split(".")(1)
        End If
        Dim cols() As String
        Const flist As String = "instkqty|minlvlqty|maxlvlqty"
        cols = flist.Split("|")

        Return 0

    End Function

    ''' <summary>
    ''' Works like the calc routines but gives each category its own array. Every subtotal is added,
    ''' never subtracted, so signs and combinations are left to the code that reads these arrays.
    ''' </summary>
    Private Sub tallyGLTotals(ByVal dt As DataTable, ByVal dr As DataRow)

        Dim IG, DEG, OEG, CRG, CATG, CLTG, NCAG, NCLG As Integer
        Dim rowComment As String = ""

        rowComment = xTrim(dr.Item("Comments"))

        If rowComment = "T:Total Income" Then
            For IG = 0 To colCount - 1
                If colTotal(IG) Then
                    GLINTotal(IG) = Val(GLINTotal(IG) & "") + SubTotalValue(IG)
                End If
            Next
        End If

        If rowComment = "T:Total Direct Expenses" Then
            For DEG = 0 To colCount - 1
                If colTotal(DEG) Then
                    GLDETotal(DEG) = Val(GLDETotal(DEG) & "") + SubTotalValue(DEG)
                End If
            Next
        End If

        If rowComment = "T:Total Overhead Expenses" Then
            For OEG = 0 To colCount - 1
                If colTotal(OEG) Then
                    GLOETotal(OEG) = Val(GLOETotal(OEG) & "") + SubTotalValue(OEG)
                End If
            Next
        End If

        ' ignore other totals for liability and asses
        If rowComment = "T:Total Capital & Reserves" Then
            For CRG = 0 To colCount - 1
                If colTotal(CRG) Then
                    GLCRTotal(CRG) = Val(GLCRTotal(CRG) & "") + SubTotalValue(CRG)
                End If
            Next
        End If

        If rowComment = "T:Total Current Assets" Then
            For CATG = 0 To colCount - 1
                If colTotal(CATG) Then
                    GLCATotal(CATG) = Val(GLCATotal(CATG) & "") + SubTotalValue(CATG)
                End If
            Next
        End If

        If rowComment = "T:Total Current Liabilities" Then
            For CLTG = 0 To colCount - 1
                If colTotal(CLTG) Then
                    GLCLTotal(CLTG) = Val(GLCLTotal(CLTG) & "") + SubTotalValue(CLTG)
                End If
            Next
        End If

        If rowComment = "T:Total Non Current Assets" Then
            For NCAG = 0 To colCount - 1
                If colTotal(NCAG) Then
                    GLNCATotal(NCAG) = Val(GLNCATotal(NCAG) & "") + SubTotalValue(NCAG)
                End If
            Next
        End If

        If rowComment = "T:Total Non Current Liabilities" Then
            For NCLG = 0 To colCount - 1
                If colTotal(NCLG) Then
                    GLNCLTotal(NCLG) = Val(GLNCLTotal(NCLG) & "") + SubTotalValue(NCLG)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Inserts derived rows using totals that were accumulated earlier, and returns the new row
    ''' count. Each derived row has a blank row from NewRow above it. Values are written by column
    ''' ordinal G, so each column position in dt must match its index in colTotal and in the total
    ''' arrays.
    ''' </summary>
    Function insertGLCalculations(ByVal dt As DataTable) As Integer
        Dim nRow As DataRow
        Dim foundGP, foundNP, foundWC, foundNA As Boolean
        Dim rowComment As String = ""
        foundWC = False
        foundNA = False
        foundNP = False
        foundGP = False
        rowComment = ""

        Dim r, IL, IG, DEL, DEG, OEL, OEG, CRL, CRG, CAL, CAG, CLL, CLG, NCAL, NCAG, NCLL, NCLG As Integer

        r = 0
        ' r is not reset after this block, so if isBalanceSheet is also set, its loop starts where
        ' this one stopped.
        If isProfitLoss Or is12MonthGLRpt Then

            While r < dt.Rows.Count
                nRow = dt.Rows(r)
                rowComment = xTrim(nRow.Item("Comments"))
                ' A blank row and Gross Profit go straight after the direct-expenses total, and r
                ' moves past both so they are not scanned again. Example: a total at row 8 puts
                ' the blank at 9 and Gross Profit at 10; r ends the pass at 11.
                If rowComment = "T:Total Direct Expenses" Then
                    nRow = dt.NewRow
                    dt.Rows.InsertAt(nRow, r + 1)
                    r = r + 1
                    nRow = dt.NewRow
                    nRow.Item("Comments") = "T:Gross Profit"
                    For G = 0 To colCount - 1
                        If colTotal(G) Then
                            nRow.Item(G) = GPTotal(G)
                        End If
                    Next
                    dt.Rows.InsertAt(nRow, r + 1)
                    r = r + 1
                    foundGP = True
                End If

                If Not foundGP Then

                    ' If no direct-expenses total came first, the blank row and Gross Profit go
                    ' above the row that precedes the overhead total. Trace: with the total at 10,
                    ' the blank lands at 9, Gross Profit at 10, the old row 9 at 11 and the total
                    ' at 12; r becomes 12 and then 13.
                    If rowComment = "T:Total Overhead Expenses" Then
                        nRow = dt.NewRow
                        dt.Rows.InsertAt(nRow, r - 1)
                        r = r + 1
                        nRow = dt.NewRow
                        nRow.Item("Comments") = "T:Gross Profit"
                        For G = 0 To colCount - 1
                            If colTotal(G) Then
                                nRow.Item(G) = GPTotal(G)
                            End If
                        Next
                        dt.Rows.InsertAt(nRow, r - 1)
                        r = r + 1
                        foundGP = True
                    End If
                End If

                ' Runs only on the first pass and appends a blank row and Nett Profit at the end
                ' of the table as it stands then. Gross Profit rows inserted later land above
                ' them.
                If Not foundNP Then
                    nRow = dt.NewRow
                    dt.Rows.InsertAt(nRow, dt.Rows.Count)
                    r = r + 1
                    nRow = dt.NewRow
                    nRow.Item("Comments") = "T:Nett Profit"
                    For G = 0 To colCount - 1
                        If colTotal(G) Then
                            nRow.Item(G) = NPTotal(G)
                        End If
                    Next
                    dt.Rows.InsertAt(nRow, dt.Rows.Count)
                    r = r + 1
                    foundNP = True
                End If
                r = r + 1
            End While
        End If

        If isBalanceSheet Then

            While r < dt.Rows.Count
                nRow = dt.Rows(r)
                rowComment = xTrim(nRow.Item("Comments"))
                ' Same placement as Gross Profit, keyed on the current-liabilities total.
                If rowComment = "T:Total Current Liabilities" Then
                    nRow = dt.NewRow
                    dt.Rows.InsertAt(nRow, r + 1)
                    r = r + 1
                    nRow = dt.NewRow
                    nRow.Item("Comments") = "T:Working Capital"
                    For G = 0 To colCount - 1
                        If colTotal(G) Then
                            nRow.Item(G) = WCTotal(G)
                        End If
                    Next
                    dt.Rows.InsertAt(nRow, r + 1)
                    r = r + 1
                    foundWC = True
                End If

                If Not foundWC Then
                    ' If no current-liabilities total came first, Working Capital goes above the
                    ' row that precedes the first non-current total.
                    If rowComment = "T:Total Non Current Assets" Or rowComment = "T:Total Non Current Liabilities" Then
                        nRow = dt.NewRow
                        dt.Rows.InsertAt(nRow, r - 1)
                        r = r + 1
                        nRow = dt.NewRow
                        nRow.Item("Comments") = "T:Working Capital"
                        For G = 0 To colCount - 1
                            If colTotal(G) Then
                                nRow.Item(G) = WCTotal(G)
                            End If
                        Next
                        dt.Rows.InsertAt(nRow, r - 1)
                        r = r + 1
                        foundWC = True
                    End If

                End If

                ' Nett Assets is appended once, on the first pass, at the table's end as it stands
                ' then.
                If Not foundNA Then
                    nRow = dt.NewRow
                    dt.Rows.InsertAt(nRow, dt.Rows.Count)
                    r = r + 1
                    nRow = dt.NewRow
                    nRow.Item("Comments") = "T:Nett Assets"
                    For G = 0 To colCount - 1
                        If colTotal(G) Then
                            nRow.Item(G) = NATotal(G)
                        End If
                    Next
                    dt.Rows.InsertAt(nRow, dt.Rows.Count)
                    r = r + 1
                    foundNA = True
                End If
                r = r + 1
            End While
        End If

        ' No scan happens here. Reading dt.Rows(r) needs r to index an existing row, so when r is
        ' still 0 the table must not be empty; a blank row and Nett Balance are then appended.
        If isTrialBalance Then
            nRow = dt.Rows(r)
            nRow = dt.NewRow
            dt.Rows.InsertAt(nRow, dt.Rows.Count)
            nRow = dt.NewRow
            nRow.Item("Comments") = "T:Nett Balance"
            For G = 0 To colCount - 1
                If colTotal(G) Then
                    nRow.Item(G) = NBTotal(G)
                End If
            Next
            dt.Rows.InsertAt(nRow, dt.Rows.Count)
        End If

        ' The count includes every inserted blank and derived row.
        Return dt.Rows.Count

    End Function

End Class
