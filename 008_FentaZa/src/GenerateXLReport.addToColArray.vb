' Builds a product ranking table and keeps a list of column descriptions in step with it.
' addToColArray inserts entries into the shared colArray, and checkColExists searches it.
' generateRankingAUReport changes the caller's product table in place. It adds non-revenue
' products, six prior months of sales from the graph table, and open supplier orders in transit.
' It then numbers the lines and works out the stock-to-sales ratios. Option Compare Text makes
' every string comparison here case-insensitive, including the "> ''" checks and the title-row
' match. Font_Style is a plain holder for font settings.
Option Compare Text

Imports GemBox.Spreadsheet
Imports System.Web

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Describes one report column as held in colArray. addToColArray sets every field except
    ''' Display, which stays at its default False, and it always leaves OrgFormula blank.
    ''' </summary>
    Private Structure colDetails
        Public Display As Boolean
        Public Field As String
        Public Text As String
        Public Format As String
        Public Width As Integer
        Public Total As Boolean
        Public Border As Boolean
        Public Formula As String
        Public RowNumber As Integer
        Public OrgFormula As String
    End Structure

    ''' <summary>
    ''' Position rules: 0 appends after the last entry, -1 inserts at the front, and any other value
    ''' is used as the index. With 5 entries, 0 inserts at index 5. A position greater than the
    ''' count makes Insert throw, and the Catch then drops the entry without any signal to the
    ''' caller.
    ''' </summary>
    Private Sub addToColArray(ByVal cPosition As Integer, ByVal cField As String, ByVal cText As String, Optional ByVal cFormat As String = "", Optional ByVal cWidth As Integer = 0, Optional ByVal cTotal As Boolean = False, Optional ByVal cBorder As Boolean = False, Optional ByVal cFormula As String = "", Optional ByVal cRowNumber As Integer = 0)
        Dim holdIt As colDetails
        Try
            holdIt.Field = cField
            holdIt.Text = cText
            holdIt.Format = cFormat
            holdIt.Width = cWidth
            holdIt.Total = cTotal
            holdIt.Border = cBorder
            holdIt.Formula = cFormula
            holdIt.RowNumber = cRowNumber
            holdIt.OrgFormula = ""
            If cPosition = 0 Then
                cPosition = colArray.Count
            End If
            ' Because 0 already means append, index 0 can only be asked for as -1.
            If cPosition = -1 Then
                cPosition = 0
            End If
            colArray.Insert(cPosition, holdIt)
        Catch ex As Exception
            Dim errStr As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Does a case-insensitive substring match, so "Qty" finds "Total Sales Qty". An empty cField
    ''' makes InStr return 1, so it matches any entry. If an exception occurs, Exit Function returns
    ''' the default False.
    ''' </summary>
    Private Function checkColExists(ByVal cField As String) As Boolean
        Try
            For Cnt As Integer = 0 To colArray.Count - 1
                If InStr(LCase(colArray.Item(Cnt).field), LCase(cField)) > 0 Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' r refers to the same table object as dtProd, so the caller's table is changed directly. Each
    ''' stage relies on columns added by earlier stages. If any step fails, the partly built table
    ''' is returned with "!" and the error text as its TableName.
    ''' </summary>
    Friend Function generateRankingAUReport(ByVal dtProd As DataTable, ByVal SrchSQL As String, ByVal pbsdate As String, ByVal DBLocation As String, ByVal GroupBy1 As String, ByVal GroupBy2 As String, ByVal serverIP As String) As DataTable
        ' An empty input comes back unchanged, with no columns added and no queries run.
        If dtProd.Rows.Count = 0 Then
            Return dtProd
        End If
        Dim dt, grph, ordStock As DataSet
        Dim dr, drCsg, drOrd As DataRow
        Dim aX, Pos As Integer
        Dim loopMonth, loopYear, byMonth, byYear As Integer
        Dim monthName() As String
        Dim dispDate As Date
        Dim monthArray As List(Of String)
        Dim stopwatch As New Stopwatch
        Dim DiffSegments As New List(Of String)
        Dim SubSegments As New List(Of String)
        Dim areaUsed As String

        Args.Data = ""
        Args.DataFunction = "Scanning Prior Months Sales..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = ""

        RaiseEvent Report_Progress("FentaZa", Args)
        Dim r As DataTable = New DataTable
        Try
            r = dtProd
            stopwatch.Start()

            '-----------------------------Get Non Rev ------------------------------
            Dim SrchFor As String = Mid(SrchSQL, 1, InStr(LCase(SrchSQL), " where "))
            SrchFor = SrchFor & " where Product.brand = 'NON' order by product.part"
            dt = New DataSet
            If serverIP = "" Then
                dt = NetObj.GetPBSData(SrchFor, "NonRev", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                ' The SQL travels inside an &-separated command string, so "&" and "<" are swapped
                ' for "^" and "`" before sending.
                SrchFor = SrchFor.Replace("<", "`").Replace("&", "^")
                Dim sql As String = "f=getpbsdatadx&sql=" & SrchFor & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, sql)
            End If

            ' The title row is added only when at least one non-revenue product exists, and it
            ' sits just above those products.
            Dim grpTitle As String = "#### NON REVENUE ####"
            For aX = 0 To dt.Tables(0).Rows.Count - 1
                If aX = 0 Then
                    r.Rows.Add(r.NewRow())
                    r.Rows(r.Rows.Count - 1)("ProductPart") = grpTitle
                End If
                r.ImportRow(dt.Tables(0).Rows(aX))
            Next
            ' The stopwatch is stopped and restarted but never reset, so each DiffSegments time is
            ' a running total since the first Start.
            stopwatch.Stop()
            DiffSegments.Add("Getting NonRev Prod: " & stopwatch.ElapsedMilliseconds)

            stopwatch.Start()
            ' The three columns are placed relative to formula_closingstockvalue at index aX: HLM
            ' at aX+1, Month LO at aX+4 and Month LI at aX+5. The same indexes are passed to
            ' addToColArray. If that column is absent, none of them are added, and the later
            ' dr("HLM") write throws into the Catch.
            For aX = 0 To r.Columns.Count - 1
                If LCase(r.Columns(aX).ColumnName) = "formula_closingstockvalue" Then
                    r.Columns.Add("HLM", GetType(System.Double)).SetOrdinal(aX + 1)
                    addToColArray(aX + 1, "HLM", "HLM", "#.###", 10)
                    r.Columns.Add("Month LO", GetType(System.Double)).SetOrdinal(aX + 4)
                    addToColArray(aX + 4, "Month LO", "Month LO", "#", 10)
                    r.Columns.Add("Month LI", GetType(System.Double)).SetOrdinal(aX + 5)
                    addToColArray(aX + 5, "Month LI", "Month LI", "#", 10)
                    Exit For
                End If
            Next

            areaUsed = ""
            ' Takes the text from "(prodcsgn.area" to the first ")" found within 100 characters,
            ' then keeps what lies between the first and last quote. For example, "(prodcsgn.area
            ' = 'SYD')" gives SYD. If no ")" is found, areaUsed stays empty.
            If InStr(LCase(SrchSQL), "(prodcsgn.area", CompareMethod.Text) > 0 Then
                Dim pst As Integer = InStr(SrchSQL, "(prodcsgn.area", CompareMethod.Text)
                Dim findout As String = Mid(SrchSQL, pst, 100)
                Dim fnd As Integer = InStr(findout, ")", CompareMethod.Text)
                areaUsed = Mid(SrchSQL, pst, fnd)
                areaUsed = areaUsed.Replace("prodcsgn.", "csgngrph.")
                Dim q1 As Integer = InStr(areaUsed, "'")
                Dim q2 As Integer = InStrRev(areaUsed, "'")
                If q2 > q1 Then areaUsed = Mid(areaUsed, q1 + 1, q2 - q1 - 1)
            End If

            'Get the starting dates
            dispDate = pbsdate
            ' The window starts six months before pbsdate. Year*12+Month turns a year and month
            ' into one count, so Mar 2024 becomes 24291 and the range test is a plain comparison.
            ' The query also returns pbsdate's own month, but no column exists for it.
            loopYear = Year(DateAdd(DateInterval.Month, -6, dispDate))
            loopMonth = Month(DateAdd(DateInterval.Month, -6, dispDate))

            byYear = Year(dispDate)
            byMonth = Month(dispDate)

            'get the graph stats -------------------------------
            SrchFor = "select part, year, month, salesqty, salesval "
            ' With an area filter the consignment graph for that area is used; otherwise the
            ' whole-product graph is used.
            If areaUsed > "" Then
                SrchFor = SrchFor & "from csgnGrph as grph where area = '" & areaUsed & "' and "
            Else
                SrchFor = SrchFor & "from prodGrph as grph where "
            End If
            SrchFor = SrchFor & "  ((grph.Year*12) + grph.Month) >=((" & Str(loopYear) & "*12)+" & Str(loopMonth) & ") and "
            SrchFor = SrchFor & "  ((grph.Year*12) + grph.Month) <=((" & Str(byYear) & "*12)+" & Str(byMonth) & ") "
            SrchFor = SrchFor & " and grph.salesqty <> 0"
            SrchFor = SrchFor & " order by grph.Part,grph.Year,grph.Month"

            grph = New DataSet
            If serverIP = "" Then
                grph = NetObj.GetPBSData(SrchFor, "Graph", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                SrchFor = SrchFor.Replace("<", "`").Replace("&", "^")
                Dim sql As String = "f=getpbsdatadx&sql=" & SrchFor & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                grph = NetObj.GetServerData(serverIP, sql)
            End If

            stopwatch.Stop()
            DiffSegments.Add("Getting Graph stats: " & stopwatch.ElapsedMilliseconds)

            stopwatch.Start()
            'Create columns
            Pos = 4
            r.Columns.Add("Average Sales Value", GetType(System.Double)).SetOrdinal(Pos)
            addToColArray(Pos, "Average Sales Value", "Average Sales Value", "#.##", 15)
            r.Columns.Add("Average Sales Qty", GetType(System.Double)).SetOrdinal(Pos)
            addToColArray(Pos, "Average Sales Qty", "Average Sales Qty", "#.##", 15)
            r.Columns.Add("Total Sales Value", GetType(System.Double)).SetOrdinal(Pos)
            addToColArray(Pos, "Total Sales Value", "Total Sales Value", "#.##", 15)
            r.Columns.Add("Total Sales Qty", GetType(System.Double)).SetOrdinal(Pos)
            addToColArray(Pos, "Total Sales Qty", "Total Sales Qty", "#.##", 15)
            'Create Actual months
            monthName = "January,February,March,April,May,June,July,August,September,October,November,December".Split(",")
            monthArray = New List(Of String)
            For monCnt As Integer = 1 To 6
                loopYear = Year(DateAdd(DateInterval.Month, (0 - monCnt), dispDate))
                loopMonth = Month(DateAdd(DateInterval.Month, (0 - monCnt), dispDate))
                ' For March 2024 this gives "March 2024, 24", because Str adds a leading space
                ' before Right takes two characters. The lookup further down must build exactly
                ' the same text.
                Dim colField As String = monthName(loopMonth - 1) & " " & loopYear & ", " & Right(Str(loopYear), 2)
                r.Columns.Add(colField & " Value", GetType(System.Double)).SetOrdinal(Pos)
                r.Columns.Add(colField & " Qty", GetType(System.Double)).SetOrdinal(Pos)
                addToColArray(Pos, colField & " Value", colField & " Value", "#.##", 15)
                addToColArray(Pos, colField & " Qty", colField & " Qty", "#.##", 15)
                monthArray.Insert(0, monthName(loopMonth - 1) & " " & loopYear)
            Next
            Dim parts(0) As Object
            ' Find needs this key. Setting it throws into the Catch if ProductPart holds
            ' duplicates or nulls, for example a non-revenue part that is already listed.
            r.PrimaryKey = {r.Columns.Item("ProductPart")}
            For aX = 0 To grph.Tables(0).Rows.Count - 1
                drCsg = grph.Tables(0).Rows(aX)
                parts(0) = xTrim(drCsg.Item("Part")) & ""
                dr = r.Rows.Find(parts)
                If Not IsNothing(dr) Then
                    Dim fieldName As String
                    fieldName = monthName(Val(drCsg.Item("month")) - 1) & " " & Val(drCsg.Item("year")) & ", " & Right(Str(Val(drCsg.Item("year"))), 2)
                    ' Rows for pbsdate's own month, or for parts not in r, are skipped. The
                    ' average always divides by 6, whatever the number of months with sales: sales
                    ' of 12 spread over two months give an average of 2.
                    If r.Columns.Contains(fieldName & " Qty") Then
                        dr.Item(fieldName & " Qty") = Val(drCsg.Item("salesqty") & "")
                        dr.Item(fieldName & " Value") = Val(drCsg.Item("salesval") & "")
                        dr.Item("Total Sales Qty") = Val(dr.Item("Total Sales Qty") & "") + Val(drCsg.Item("salesqty") & "")
                        dr.Item("Total Sales Value") = Val(dr.Item("Total Sales Value") & "") + Val(drCsg.Item("salesval") & "")
                        dr.Item("Average Sales Qty") = Val(dr.Item("Total Sales Qty") & "") / 6
                        dr.Item("Average Sales Value") = Val(dr.Item("Total Sales Value") & "") / 6
                    End If
                End If
            Next
            stopwatch.Stop()
            DiffSegments.Add("Add Graph stats: " & stopwatch.ElapsedMilliseconds)

            '--------------------------------------------------------------------
            stopwatch.Start()
            'get the supp ord for trans stock -------------------------------
            SrchFor = "select invno, part, transitqty, price from pbo.stktrans where "

            If areaUsed > "" Then
                SrchFor = SrchFor & " fromarea = '" & areaUsed & "' and "
            End If
            ' Uses the * wildcard of the Access-style Like to select ids beginning with SO.
            SrchFor = SrchFor & " id like 'SO*' and invno is not null"
            SrchFor = SrchFor & " order by id, shipdate"

            ordStock = New DataSet
            If serverIP = "" Then
                ordStock = NetObj.GetPBSData(SrchFor, "SuppOrd", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                SrchFor = SrchFor.Replace("<", "`").Replace("&", "^")
                Dim sql As String = "f=getpbsdatadx&sql=" & SrchFor & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                ordStock = NetObj.GetServerData(serverIP, sql)
            End If
            stopwatch.Stop()
            DiffSegments.Add("Getting SO Trans: " & stopwatch.ElapsedMilliseconds)
            '--------------------------------------------------------------------

            r.Columns.Add("Total On Shipment Qty", GetType(System.Double))
            addToColArray(0, "Total On Shipment Qty", "Total On Shipment Qty", "#", 15)
            r.Columns.Add("Total On Shipment Value", GetType(System.Double))
            addToColArray(0, "Total On Shipment Value", "Total On Shipment Value", "#.##", 15)
            r.Columns.Add("SOH II Qty", GetType(System.Double))
            addToColArray(0, "SOH II Qty", "SOH II Qty", "#", 10)
            r.Columns.Add("SOH II Value", GetType(System.Double))
            addToColArray(0, "SOH II Value", "SOH II Value", "#.##", 10)
            r.Columns.Add("HLM II", GetType(System.Double))
            addToColArray(0, "HLM II", "HLM II", "#.##", 10)

            ' Each new invoice pair is inserted at index 30, so later invoices appear to the left
            ' of earlier ones, each shown as Value then Qty.
            Pos = 30

            For aX = 0 To ordStock.Tables(0).Rows.Count - 1
                drOrd = ordStock.Tables(0).Rows(aX)
                parts(0) = xTrim(drOrd.Item("Part")) & ""
                dr = r.Rows.Find(parts)
                If Not IsNothing(dr) Then
                    Dim fieldName As String = "Inv No " & xTrim(drOrd.Item("invno"))
                    If Not r.Columns.Contains(fieldName & " Qty") Then
                        r.Columns.Add(fieldName & " Qty", GetType(System.Double)).SetOrdinal(Pos)
                        r.Columns.Add(fieldName & " Value", GetType(System.Double)).SetOrdinal(Pos)
                        addToColArray(Pos, fieldName & " Qty", fieldName & " Qty", "#.##", 15)
                        addToColArray(Pos, fieldName & " Value", fieldName & " Value", "#.##", 15)
                    End If
                    ' If the same part and invoice appear twice, the per-invoice cells are
                    ' overwritten while the shipment totals keep adding up. For example, 5 in
                    ' transit at price 12.5 gives 62.5.
                    dr.Item(fieldName & " Qty") = Val(drOrd.Item("transitqty") & "")
                    dr.Item(fieldName & " Value") = Val(drOrd.Item("transitqty") & "") * Val(drOrd.Item("price") & "")
                    dr.Item("Total On Shipment Qty") = Val(dr.Item("Total On Shipment Qty") & "") + Val(drOrd.Item("transitqty") & "")
                    dr.Item("Total On Shipment Value") = Val(dr.Item("Total On Shipment Value") & "") + Val(drOrd.Item("transitqty") & "") * Val(drOrd.Item("price") & "")
                End If
            Next

            'turn off primary key
            r.PrimaryKey = Nothing
            ' Setting the key had turned off AllowDBNull, so it is turned back on once the key is
            ' dropped.
            r.Columns.Item("ProductPart").AllowDBNull = True

            ' Moves dispDate to the month end, so 17 Mar becomes 31 Mar. Month LI and Month LO
            ' measure from that date.
            dispDate = DateSerial(Year(dispDate), Month(dispDate), 1)
            dispDate = DateAdd(DateInterval.Month, 1, dispDate)
            dispDate = DateAdd(DateInterval.Day, -1, dispDate)

            r.Columns.Add("Line No", GetType(System.Int32)).SetOrdinal(0)
            addToColArray(-1, "Line No", "Line No")
            Dim ln As Integer = 0
            For aX = 0 To r.Rows.Count - 1
                dr = r.Rows(aX)
                ln = ln + 1
                dr("Line No") = ln

                If Trim(dr.Item("ProductPart") & "") = grpTitle Then
                    'Set Title Flg
                    ln = 0
                    dr("Line No") = ln
                    dr("ProductPart") = ""
                End If

                ' Both values are Doubles, so a zero average gives Infinity, or NaN for 0/0,
                ' instead of an exception. For example, 30 in stock over an average of 2.5 gives
                ' 12.
                dr("HLM") = Val(dr.Item("formula_closingstockqty") & "") / Val(dr.Item("Average Sales Qty") & "")
                If IsDate(dr.Item("productlpurdate")) Then
                    ' Days to the month end are divided by 30, and CInt rounds halves to even, so
                    ' 75 days gives 2.5 and becomes 2.
                    dr("Month LI") = CInt(DateDiff(DateInterval.Day, dr.Item("productlpurdate"), dispDate) / 30)
                End If
                If IsDate(dr.Item("productlsaledate")) Then
                    dr("Month LO") = CInt(DateDiff(DateInterval.Day, dr.Item("productlsaledate"), dispDate) / 30)
                End If

                ' SOH II adds stock in transit to closing stock, and HLM II applies the same
                ' average-sales ratio to that total.
                dr("SOH II Qty") = Val(dr.Item("formula_closingstockqty") & "") + Val(dr.Item("Total On Shipment Qty") & "")
                dr("SOH II Value") = Val(dr.Item("formula_closingstockvalue") & "") + Val(dr.Item("Total On Shipment Value") & "")
                dr("HLM II") = Val(dr.Item("SOH II Qty") & "") / Val(dr.Item("Average Sales Qty") & "")

            Next

        Catch ex As Exception
            r.TableName = "!" & ex.Message
        End Try

        DiffSegments.Add("End---hover to see times")
        Return r
    End Function

    ''' <summary>
    ''' Returns dtProd exactly as given, with no columns or rows added.
    ''' </summary>
    Friend Function generateSalesByItem(ByVal dtProd As DataTable, ByVal SrchSQL As String, ByVal pbsdate As String, ByVal DBLocation As String, ByVal GroupBy1 As String, ByVal GroupBy2 As String, ByVal serverIP As String) As DataTable
        Return dtProd
    End Function

End Class

''' <summary>
''' Stores a font's name, size, weight, italic and underline settings, and the setters accept any
''' value.
''' </summary>
Public Class Font_Style
    Private _size As Single
    Private _name As String
    Private _weight As Integer
    Private _italic As Boolean
    Private _underline As Boolean

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property size() As Single
        Get
            Return _size
        End Get
        Set(ByVal value As Single)
            _size = value
        End Set
    End Property

    Public Property weight() As Integer
        Get
            Return _weight
        End Get
        Set(ByVal value As Integer)
            _weight = value
        End Set
    End Property

    Public Property italic() As Boolean
        Get
            Return _italic
        End Get
        Set(ByVal value As Boolean)
            _italic = value
        End Set
    End Property

    Public Property underline() As Boolean
        Get
            Return _underline
        End Get
        Set(ByVal value As Boolean)
            _underline = value
        End Set
    End Property
End Class
