' Builds a stock reconciliation table by adding, to each row of the supplied product table,
' quantity or value totals from one month's stock transactions, then a variance per row. It reads
' the period date and last closed transaction UID, makes the key column unique so it can serve as
' primary key, fetches transactions from a UID boundary or the month start, and routes each one
' into columns by transaction type and date bucket. Every query goes through NetObj, either
' locally or through a server when serverIP is set. Progress is raised through the shared Args
' object. Text comparison makes every string test here ignore case.
Option Compare Text


Imports FentaZa.XLReportFunctions
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' The caller's dtProduct is changed in place, because a DataTable is a reference even when
    ''' passed ByVal: its columns are renamed, its keys suffixed and its totals written. It must
    ''' already hold the total, opening and in-stock columns used below, optionally prefixed
    ''' "formula_". The same instance is returned unless variance filtering makes a copy. Failures
    ''' are not thrown; they are reported by a table name that starts with "!".
    ''' </summary>
    Public Function ProductReconciliation(ByVal summaryOnly As Boolean _
        , ByVal grpbyfld As String, ByVal area As String _
        , ByVal rptName As String _
        , ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal formName As String, ByVal serverIP As String) As DataTable

        ' Receives every candidate transaction for the month in one query and is then scanned
        ' once, row by row.
        Dim dtstktrans As New DataTable
        Dim dtOutput As DataTable
        Dim dtinfo, dtBusInfo As DataTable
        Dim info, sql As String
        Dim infoReq As String
        ' Name of the product key column. It is used for the primary key and, in summary mode, to
        ' read the matching value from each transaction row.
        Dim grpField As String
        Dim isQty As Boolean = False
        Dim isVar As Boolean = False
        Dim dbl As Double
        Dim dateFrom, dateTo As DateTime

        '********************************************************************************
        If InStr(LCase(reportName), "qty") > 0 Then
            ' Both mode flags are read from reportName. A name containing "qty" fills the quantity
            ' columns and any other name fills the value columns. A name containing "var" later
            ' keeps only rows whose variance is not zero.
            isQty = True
        End If
        If InStr(LCase(reportName), "var") > 0 Then
            isVar = True
        End If

        ' Args is one shared object reused for every progress event, so each event sets all five
        ' fields before it is raised.
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0.0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)

        ' Any failure inside, including the missing-data exceptions below, goes to the Catch and
        ' comes back as an error-named table instead of propagating.
        Try
            'Get Last Month Date *****************************************************
            sql = "Select Name, PbsDate from Info"
            ' An empty serverIP means the database at dbLocation is queried directly. Otherwise
            ' the same SQL is wrapped in a request string naming the function, location and
            ' database and sent to the server. Every query in the method follows this pattern.
            If serverIP = "" Then
                dtinfo = NetObj.GetPBSData(sql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                info = "f=getpbsdatadx&sql=" & sql _
             & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtinfo = NetObj.GetServerData(serverIP, info).Tables(0)
            End If
            ' Only the first Info row is used; its PbsDate fixes the report month.
            If dtinfo.Rows.Count = 0 Then
                Throw (New ArgumentException("Info Data not found..."))
            End If

            'Last Month UID, accept from this point in time only **************************************************        
            sql = "Select LastMthUID from BusInfo"
            If serverIP = "" Then
                dtBusInfo = NetObj.GetPBSData(sql, "BusInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                info = "f=getpbsdatadx&sql=" & sql _
             & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtBusInfo = NetObj.GetServerData(serverIP, info).Tables(0)
            End If
            ' An empty BusInfo fails with the same message as Info. A row whose LastMthUID is zero
            ' or blank is allowed and starts the boundary search below.
            If dtBusInfo.Rows.Count = 0 Then
                Throw (New ArgumentException("Info Data not found..."))
            End If

            'Add a . after each duplicate part *****************************************************************************************************************
            Dim i As Integer
            Dim lastpartnumber, newpartnumber As String
            Dim pk(1) As DataColumn

            ' In summary mode rows are keyed by the grouping expression with its dots removed, so
            ' "tbl.fld" becomes "tblfld". That is the same alias the transaction query gives the
            ' expression. Otherwise rows are keyed by ProductPart.
            If summaryOnly = True Then 'group by field 
                grpField = grpbyfld.Replace(".", "")
            Else
                grpField = "ProductPart"
            End If

            ' Strips the "formula_" prefix from column names so computed columns can be reached by
            ' the plain names the accumulation code writes, such as iegenqty or varianceval.
            For i = 0 To dtProduct.Columns.Count - 1
                dtProduct.Columns(i).ColumnName = dtProduct.Columns(i).ColumnName.Replace("formula_", "")
            Next

            Dim iCount As Integer = dtProduct.Rows.Count
            lastpartnumber = ""
            ' Grows by one dot for each repeat in a run of equal keys and is cleared when the key
            ' changes.
            Dim dotSuffix As String = ""
            ' Makes the key column unique by appending dots to repeats that follow one another:
            ' keys A, A, A, B become A, A., A.., B. The comparison trims both sides and ignores
            ' case, and lastpartnumber keeps the unsuffixed value so the whole run keeps matching.
            ' Repeats that are not adjacent get no suffix, so rows must arrive ordered by this
            ' field or setting the primary key throws.
            For i = 0 To iCount - 1

                ' Raises progress every 1000 product rows, starting at row 0.
                If i Mod 1000 = 0 Then

                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Initialising ..."
                    Else
                        Args.DataFunction = "Initialising: " & Str(i)
                    End If
                    Args.DataDuration = 0.0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

                newpartnumber = dtProduct.Rows(i)(grpField) & ""
                If Trim(lastpartnumber) = Trim(newpartnumber) Then '14feb20
                    dotSuffix = dotSuffix & "."
                    dtProduct.Rows(i)(grpField) = newpartnumber & dotSuffix
                Else
                    dotSuffix = ""
                End If

                lastpartnumber = newpartnumber
            Next

            ' The primary key lets Rows.Find locate a product row by key in the transaction scan.
            ' Transactions carry the unsuffixed key, so in a run of duplicates only the first row,
            ' the one without dots, receives totals.
            pk(0) = dtProduct.Columns(grpField)
            dtProduct.PrimaryKey = pk
            ' dbl holds the UID boundary: transactions with a UID at or above it count as
            ' generated this period. If no boundary is found it stays 0, and then every UID
            ' qualifies.
            dbl = 0

            'Determine Date Range 
            dateFrom = Format(dtinfo.Rows(0)("PbsDate"), "01/MMM/yyyy")
            ' dateFrom is PbsDate forced to the first of its month by formatting it through a
            ' string. info keeps that day as text for the # date literals in the later queries.
            info = dateFrom.ToString("dd/MMM/yyyy")
            dateTo = dtinfo.Rows(0)("PbsDate")
            ' dateTo is one month after dateFrom, minus one day, which is the month's last day.
            ' For example, a PbsDate on the 15th of a 30-day month gives a range from the 1st to
            ' the 30th.
            dateTo = DateAdd(DateInterval.Month, 1, dateFrom)
            dateTo = DateAdd(DateInterval.Day, -1, dateTo)
            sql = dateTo.ToString("dd/MMM/yyyy")
            'Date Range for report determined 
            'if LastMthUID is found then do not proceed to validation and simply accept 
            If Val(dtBusInfo.Rows(0)("LastMthUID") & "") > 0 Then
                ' A positive LastMthUID, the last transaction of the closed period, is taken as
                ' the boundary directly and no search runs.
                dbl = Val(dtBusInfo.Rows(0)("LastMthUID") & "")
            Else
                'Implement a determination going backwards from the Month Startdate 
                'Take the first UID of the transactions from the start date of the month. 
                Dim sqlStkTrans, sqlBust As String
                Dim dtMthTrans, dtBuStkTrans As DataTable
                ' With no stored UID, the boundary is the smaller of two candidates. The first is
                ' the earliest transaction joined to pbstrans dated on or after the month start,
                ' ordered by date then UID. The second is the earliest ST transaction due on or
                ' after that day. For example, candidates 5200 and 5150 give 5150; if only one
                ' query returns a row its UID is used, and if neither does dbl stays 0.
                sqlStkTrans = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate" _
                & " from pbs.pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id" _
                & " where date >= #" & info & "#" _
                & " order by date asc ,stktrans.uid asc"
                If serverIP = "" Then
                    dtMthTrans = NetObj.GetPBSData(sqlStkTrans, "Stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                Else
                    infoReq = "f=getpbsdatadx&sql=" & sqlStkTrans _
                    & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtMthTrans = NetObj.GetServerData(serverIP, infoReq).Tables(0)
                End If
                sqlBust = "SELECT  top 1 duedate, uid as stktransuid" _
                & " from pbs.stktrans" _
                & " where duedate>= #" & info & "#" _
                & " and trntype='ST'" _
                & " order by duedate asc ,stktrans.uid asc"
                If serverIP = "" Then
                    dtBuStkTrans = NetObj.GetPBSData(sqlBust, "Stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                Else
                    infoReq = "f=getpbsdatadx&sql=" & sqlBust _
                    & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtBuStkTrans = NetObj.GetServerData(serverIP, infoReq).Tables(0)
                End If
                If dtMthTrans.Rows.Count > 0 Then
                    dbl = dtMthTrans.Rows(0)("stktransuid")
                End If
                If dtBuStkTrans.Rows.Count > 0 Then
                    ' Here dbl = 0 means the first query found nothing, so the ST candidate is
                    ' taken outright.
                    If dbl = 0 OrElse dtBuStkTrans.Rows(0)("stktransuid") < dbl Then
                        dbl = dtBuStkTrans.Rows(0)("stktransuid")
                    End If
                End If
            End If

            ' Fetches each transaction with its pbstrans suspended flag and, through the product
            ' join, the optional grouping expression.
            sql = "Select stktrans.uid,stktrans.part, stktrans.duedate,stktrans.supppart,stktrans.trntype,stktrans.fromarea,stktrans.toarea,stktrans.shipdate"

            sql = sql & ",stktrans.orderno,stktrans.enteredfrom,stktrans.supp,stktrans.cost,stktrans.price,stktrans.nett,stktrans.status,pbstrans.suspended"

            If grpbyfld > "" Then
                ' The alias drops the dots so that, in summary mode, the fetched column name
                ' equals grpField.
                sql = sql & "  ," & grpbyfld & " as " & grpbyfld.Replace(".", "")
            End If
            sql = sql & " from (Pbs.Stktrans left join Pbs.Pbstrans on pbstrans.id=stktrans.id) left join pbs.product on product.part = stktrans.part"
            ' LastMthUID is the closed period's last transaction; a boundary found above is this month's.
            sql = sql & " where (stktrans.UID " & If(Val(dtBusInfo.Rows(0)("LastMthUID") & "") > 0, ">", ">=") & " " & dbl & " Or stktrans.DueDate >= #" & info & "#) "
            ' Rows due on or after the month start are fetched whatever their UID, so items with
            ' low UIDs still reach the dated, prior and forward buckets. The part test drops blank
            ' parts and any part sorting at or below a dot.
            sql = sql & " And stktrans.part > '.' "

            ' Only these ten transaction types are fetched. Each is routed by the type checks in
            ' the scan, and a type no check matches adds nothing.
            sql = sql & " and (stktrans.trntype='IE' or stktrans.trntype = 'TI' or stktrans.trntype = 'GI' or stktrans.trntype ='KM'"
            sql = sql & " or stktrans.trntype = 'ST' or stktrans.trntype ='CT' or stktrans.trntype ='CG' or stktrans.trntype ='BT' or stktrans.trntype = 'BF' or stktrans.trntype = 'SC')"
            If area > "" Then
                ' The area filter matches either side of a movement, with single quotes doubled so
                ' the area name stays one SQL literal. Arrivals come in through ToArea and
                ' departures through FromArea.
                sql = sql & " and (stktrans.fromarea ='" & area.Replace("'", "''") & "' or stktrans.toarea ='" & area.Replace("'", "''") & "')"
            End If
            sql = sql & " order by stktrans.uid"

            If serverIP = "" Then
                dtstktrans = NetObj.GetPBSData(sql, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                infoReq = "f=getpbsdatadx&sql=" & sql _
             & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtstktrans = NetObj.GetServerData(serverIP, infoReq).Tables(0)
            End If

            For i = 0 To dtstktrans.Rows.Count - 1
                ' Raises progress every 100 transactions.
                If i Mod 100 = 0 Then

                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(i)
                    End If
                    Args.DataDuration = 0.0
                    Args.DataSuccess = True
                    Args.FormName = formName

                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

                ' Detail mode matches on the trimmed part number. Summary mode matches on the
                ' grouping value, and an empty or blank value is replaced by Chr(31).
                If summaryOnly = False Then 'part number
                    newpartnumber = Trim(dtstktrans.Rows(i)("part") & "")
                Else
                    If xTrim(dtstktrans.Rows(i)(grpField)) > "" Then
                        newpartnumber = dtstktrans.Rows(i)(grpField)
                    Else
                        newpartnumber = Chr(31)
                    End If
                End If
                ' An empty key becomes a space. A key whose first character has a code below 31,
                ' or is a space, collapses to a single space, so " AB" and a tab-led key both look
                ' up " ". Chr(31) passes unchanged, because 31 is neither below 31 nor 32.
                If newpartnumber.Length = 0 Then newpartnumber = " "
                If Asc(newpartnumber) < 31 Or Asc(newpartnumber) = 32 Then
                    newpartnumber = " "
                End If

                'Identity the dtrow for the current partnumber ********************************************************************************            
                If newpartnumber > Chr(30) Then 'space ok ?
                    Dim dtr As DataRow
                    If summaryOnly = False Then
                        dtr = dtProduct.Rows.Find(newpartnumber)
                    Else
                        dtr = dtProduct.Rows.Find(newpartnumber)
                    End If

                    ' Both branches above search the same table by the same key. Find returns
                    ' Nothing when no product row has this key, and such transactions are skipped
                    ' without error.
                    If Not IsNothing(dtr) Then
                        'IE
                        'the reporting date range change now uid = x onwards rather than > x. meaning to accept previously uploaded data.. so summarise all records prior to start date. 
                        'no need for a stktrans query and existence check -- simply go for it. 
                        'PRIOR accept only records less than x(uid) from <btrans when duedate between the range
                        'The accept less ones after the start of the final month? can't happen. If not uploaded - don't accept - and those uploaded are part of x so will have been summarised.  
                        If dtstktrans.Rows(i).Item("Trntype") = "IE" Or dtstktrans.Rows(i).Item("Trntype") = "TI" Or dtstktrans.Rows(i).Item("Trntype") = "CC" Then
                            ' IE, TI and CC share this block. With an area set, only transactions
                            ' leaving that area by FromArea count, compared ignoring case; an
                            ' empty area takes every row. Value mode adds supp times cost.
                            If area = "" Or UCase(dtstktrans.Rows(i).Item("FromArea") & "") = UCase(area & "") Then

                                ' Generated total: counts only transactions at or above the UID
                                ' boundary, whatever their due date.
                                If dtstktrans.Rows(i).Item("UID") >= dbl Then

                                    If isQty = True Then
                                        dtr.Item("iegenqty") = Val(dtr.Item("iegenqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("iegenval") = Val(dtr.Item("iegenval") & "") + Val(dtstktrans.Rows(i).Item("supp") & "") * Val(dtstktrans.Rows(i).Item("cost") & "")
                                    End If

                                End If

                                ' Dated total: counts transactions due from dateFrom to dateTo
                                ' inclusive, whatever their UID.
                                If dtstktrans.Rows(i).Item("DueDate") >= dateFrom And dtstktrans.Rows(i).Item("DueDate") <= dateTo Then

                                    If isQty = True Then
                                        dtr.Item("iedatedqty") = Val(dtr.Item("iedatedqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("iedatedval") = Val(dtr.Item("iedatedval") & "") + Val(dtstktrans.Rows(i).Item("supp") & "") * Val(dtstktrans.Rows(i).Item("cost") & "")
                                    End If

                                End If

                                ' The prior total is built in two steps. Everything due before the
                                ' month is added, then items due inside the month with a UID under
                                ' the boundary are subtracted. For example, supp 2 due before the
                                ' month adds 2; supp 3 due in the month under dbl adds 3 to dated
                                ' and subtracts 3 from prior, leaving prior at -1.
                                If dtstktrans.Rows(i).Item("DueDate") < dateFrom Then
                                    If isQty = True Then
                                        dtr.Item("iepriorqty") = Val(dtr.Item("iepriorqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("iepriorval") = Val(dtr.Item("iepriorval") & "") + Val(dtstktrans.Rows(i).Item("supp") & "") * Val(dtstktrans.Rows(i).Item("cost") & "")
                                    End If
                                End If

                                If dtstktrans.Rows(i).Item("DueDate") >= dateFrom And dtstktrans.Rows(i).Item("DueDate") <= dateTo _
                                    And dtstktrans.Rows(i).Item("UID") < dbl Then
                                    If isQty = True Then
                                        dtr.Item("iepriorqty") = Val(dtr.Item("iepriorqty") & "") - Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("iepriorval") = Val(dtr.Item("iepriorval") & "") - Val(dtstktrans.Rows(i).Item("supp") & "") * Val(dtstktrans.Rows(i).Item("cost") & "")
                                    End If
                                End If

                                ' Forward total: counts transactions due after the month's last
                                ' day.
                                If dtstktrans.Rows(i).Item("DueDate") > dateTo Then
                                    If isQty = True Then
                                        dtr.Item("iefwdqty") = Val(dtr.Item("iefwdqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("iefwdval") = Val(dtr.Item("iefwdval") & "") + Val(dtstktrans.Rows(i).Item("supp") & "") * Val(dtstktrans.Rows(i).Item("cost") & "")
                                    End If
                                End If

                                'IE Zero. 
                                If dtstktrans.Rows(i).Item("UID") >= dbl And (dtr.Item("productzerostock") = True Or Trim(dtstktrans.Rows(i).Item("orderno") & "") = "No Stock Adj") Then
                                    ' Zero total: generated transactions for a product flagged
                                    ' productzerostock, or whose order number is "No Stock Adj".
                                    ' The variance adds this total back.
                                    If isQty = True Then
                                        dtr.Item("iezeroqty") = Val(dtr.Item("iezeroqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("iezeroval") = Val(dtr.Item("iezeroval") & "") + Val(dtstktrans.Rows(i).Item("supp") & "") * Val(dtstktrans.Rows(i).Item("cost") & "")
                                    End If
                                End If

                            End If
                        End If 'IE/IP

                        'GI
                        If dtstktrans.Rows(i).Item("Trntype") = "GI" Then
                            ' GI uses the same area rule, but value mode takes the nett column
                            ' rather than supp times cost. Several GI totals are rounded to two
                            ' decimals after each addition.
                            If area = "" Or UCase(dtstktrans.Rows(i).Item("FromArea") & "") = UCase(area & "") Then

                                If dtstktrans.Rows(i).Item("UID") >= dbl Then
                                    If isQty = True Then
                                        ' Generated GI is split by the pbstrans suspended flag
                                        ' into a normal total and a suspended total.
                                        If dtstktrans.Rows(i).Item("suspended") = False Then
                                            dtr.Item("gigenqty") = Val(dtr.Item("gigenqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                        End If
                                        If dtstktrans.Rows(i).Item("suspended") = True Then
                                            dtr.Item("gisuspendedqty") = Val(dtr.Item("gisuspendedqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                        End If
                                    Else
                                        If dtstktrans.Rows(i).Item("suspended") = False Then
                                            dtr.Item("gigenval") = Val(dtr.Item("gigenval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                            dtr.Item("gigenval") = Math.Round(Val(dtr.Item("gigenval") & ""), 2)
                                        End If
                                        If dtstktrans.Rows(i).Item("suspended") = True Then
                                            dtr.Item("gisuspendedval") = Val(dtr.Item("gisuspendedval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                        End If
                                    End If
                                    ' IsDate guards against null or non-date ship dates. A
                                    ' generated GI shipped before the month start, in a year after
                                    ' 2010, is added to the zero total.
                                    If IsDate(dtstktrans.Rows(i).Item("ShipDate")) Then
                                        If dtstktrans.Rows(i).Item("ShipDate") < dateFrom And Year(dtstktrans.Rows(i).Item("ShipDate")) > 2010 Then
                                            If isQty = True Then
                                                dtr.Item("gizeroqty") = Val(dtr.Item("gizeroqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                            Else
                                                dtr.Item("gizeroval") = Val(dtr.Item("gizeroval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                                dtr.Item("gizeroval") = Math.Round(Val(dtr.Item("gizeroval") & ""), 2)
                                            End If
                                        End If
                                    End If
                                End If

                                ' The dated, prior and forward GI buckets follow the IE date rules
                                ' but leave out suspended transactions.
                                If dtstktrans.Rows(i).Item("DueDate") >= dateFrom And dtstktrans.Rows(i).Item("DueDate") <= dateTo Then
                                    If dtstktrans.Rows(i).Item("suspended") = False Then
                                        If isQty = True Then
                                            dtr.Item("gidatedqty") = Val(dtr.Item("gidatedqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                        Else
                                            dtr.Item("gidatedval") = Val(dtr.Item("gidatedval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                            dtr.Item("gidatedval") = Math.Round(Val(dtr.Item("gidatedval") & ""), 2)
                                        End If
                                    End If
                                End If
                                If dtstktrans.Rows(i).Item("DueDate") < dateFrom Then
                                    If dtstktrans.Rows(i).Item("suspended") = False Then
                                        If isQty = True Then
                                            dtr.Item("gipriorqty") = Val(dtr.Item("gipriorqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                        Else
                                            dtr.Item("gipriorval") = Val(dtr.Item("gipriorval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                            dtr.Item("gipriorval") = Math.Round(Val(dtr.Item("gipriorval") & ""), 2)
                                        End If
                                    End If
                                End If

                                If dtstktrans.Rows(i).Item("DueDate") >= dateFrom And dtstktrans.Rows(i).Item("DueDate") <= dateTo _
                                And dtstktrans.Rows(i).Item("UID") < dbl Then
                                    If dtstktrans.Rows(i).Item("suspended") = False Then
                                        If isQty = True Then
                                            dtr.Item("gipriorqty") = Val(dtr.Item("gipriorqty") & "") - Val(dtstktrans.Rows(i).Item("supp") & "")
                                        Else
                                            dtr.Item("gipriorval") = Val(dtr.Item("gipriorval") & "") - Val(dtstktrans.Rows(i).Item("nett") & "")
                                            dtr.Item("gipriorval") = Math.Round(Val(dtr.Item("gipriorval") & ""), 2)
                                        End If
                                    End If
                                End If

                                If dtstktrans.Rows(i).Item("DueDate") > dateTo Then
                                    If dtstktrans.Rows(i).Item("suspended") = False Then
                                        If isQty = True Then
                                            dtr.Item("gifwdqty") = Val(dtr.Item("gifwdqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                        Else
                                            dtr.Item("gifwdval") = Val(dtr.Item("gifwdval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                            dtr.Item("gifwdval") = Math.Round(Val(dtr.Item("gifwdval") & ""), 2)
                                        End If
                                    End If
                                End If

                                If dtstktrans.Rows(i).Item("UID") >= dbl And (dtr.Item("productzerostock") = True Or Trim(dtstktrans.Rows(i).Item("orderno") & "") = "No Stock Adj") Then
                                    If isQty = True Then
                                        dtr.Item("gizeroqty") = Val(dtr.Item("gizeroqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("gizeroval") = Val(dtr.Item("gizeroval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                        dtr.Item("gizeroval") = Math.Round(Val(dtr.Item("gizeroval") & ""), 2)
                                    End If
                                End If

                            End If
                        End If 'GI

                        'ST
                        If dtstktrans.Rows(i).Item("Trntype") = "ST" Then
                            ' ST is totalled from every fetched row of its type, with no UID or
                            ' date test, so the fetch filter alone decides its range. Value mode
                            ' uses nett.
                            If area = "" Or UCase(dtstktrans.Rows(i).Item("FromArea") & "") = UCase(area & "") Then
                                If isQty = True Then
                                    dtr.Item("stgenqty") = Val(dtr.Item("stgenqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                Else
                                    dtr.Item("stgenval") = Val(dtr.Item("stgenval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                End If
                            End If
                        End If 'ST

                        'SC
                        If dtstktrans.Rows(i).Item("Trntype") = "SC" Then
                            ' SC follows the same rule as ST: every fetched row counts, and value
                            ' mode uses nett.
                            If area = "" Or UCase(dtstktrans.Rows(i).Item("FromArea") & "") = UCase(area & "") Then
                                If isQty = True Then
                                    dtr.Item("scgenqty") = Val(dtr.Item("scgenqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                Else
                                    dtr.Item("scgenval") = Val(dtr.Item("scgenval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                End If
                            End If
                        End If 'SC

                        'KM
                        If dtstktrans.Rows(i).Item("Trntype") = "KM" Then
                            ' KM counts only generated rows, those at or above the UID boundary.
                            ' Value mode uses supp times cost, as IE does.
                            If area = "" Or UCase(dtstktrans.Rows(i).Item("FromArea") & "") = UCase(area & "") Then
                                If dtstktrans.Rows(i).Item("UID") >= dbl Then

                                    If isQty = True Then
                                        dtr.Item("kmgenqty") = Val(dtr.Item("kmgenqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("kmgenval") = Val(dtr.Item("kmgenval") & "") + Val(dtstktrans.Rows(i).Item("supp") & "") * Val(dtstktrans.Rows(i).Item("cost") & "")
                                    End If

                                End If
                            End If
                        End If 'KM

                        ' Transfer types only count when one area is being reported. Without an
                        ' area they are still fetched but add nothing.
                        If area > "" Then
                            'CG 06aug20
                            If dtstktrans.Rows(i).Item("Trntype") = "CG" Then
                                ' A CG leaving the area is subtracted from the transfer total. One
                                ' arriving is added unless it was entered from GI. For example, a
                                ' CG with both sides equal to the area and supp 4 gives -4 then
                                ' +4, so it nets 0.
                                If UCase(dtstktrans.Rows(i).Item("FromArea") & "") = UCase(area & "") Then
                                    If isQty = True Then
                                        dtr.Item("btgenqty") = Val(dtr.Item("btgenqty") & "") - Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("btval") = Val(dtr.Item("btval") & "") - Val(dtstktrans.Rows(i).Item("nett") & "")
                                    End If
                                End If

                                If UCase(dtstktrans.Rows(i).Item("ToArea") & "") = UCase(area & "") _
                                    And Not (Trim(dtstktrans.Rows(i).Item("EnteredFrom") & "") = "GI") Then
                                    If isQty = True Then
                                        dtr.Item("btgenqty") = Val(dtr.Item("btgenqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("btval") = Val(dtr.Item("btval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                    End If
                                End If

                            End If

                            ' CT counts only arrivals into the area.
                            If dtstktrans.Rows(i).Item("Trntype") = "CT" Then
                                If UCase(dtstktrans.Rows(i).Item("ToArea") & "") = UCase(area & "") Then
                                    If isQty = True Then
                                        dtr.Item("btgenqty") = Val(dtr.Item("btgenqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("btval") = Val(dtr.Item("btval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                    End If
                                End If
                            End If

                            ' BT departures from the area are subtracted unless the trimmed Status
                            ' starts with R. A blank status gives an empty first character, so it
                            ' is subtracted.
                            If dtstktrans.Rows(i).Item("Trntype") = "BT" And Not (Mid(Trim(dtstktrans.Rows(i).Item("Status") & ""), 1, 1) = "R") Then
                                If UCase(dtstktrans.Rows(i).Item("FromArea") & "") = UCase(area & "") Then
                                    If isQty = True Then
                                        dtr.Item("btgenqty") = Val(dtr.Item("btgenqty") & "") - Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("btval") = Val(dtr.Item("btval") & "") - Val(dtstktrans.Rows(i).Item("nett") & "")
                                    End If
                                End If
                            End If

                            ' In quantity mode, BF arrivals go to producttiqty rather than
                            ' btgenqty, which keeps them out of the quantity variance. In value
                            ' mode they are added to btval like other arrivals.
                            If dtstktrans.Rows(i).Item("Trntype") = "BF" Then '23oct20
                                If UCase(dtstktrans.Rows(i).Item("ToArea") & "") = UCase(area & "") Then
                                    If isQty = True Then
                                        dtr.Item("producttiqty") = Val(dtr.Item("producttiqty") & "") + Val(dtstktrans.Rows(i).Item("supp") & "")
                                    Else
                                        dtr.Item("btval") = Val(dtr.Item("btval") & "") + Val(dtstktrans.Rows(i).Item("nett") & "")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' A second pass works out each row's variance from the totals just accumulated and
            ' from the opening and in-stock columns already in the table. Missing or null totals
            ' read as 0 through Val(x & "").
            For i = 0 To dtProduct.Rows.Count - 1
                Dim dtr As DataRow
                dtr = dtProduct.Rows(i)
                'product only exists to have a valid record created so it can be updated. 
                'PRIOR cannot be properly determined when there has been a backeap before the transaction dataset is loaded. 


                '***********************************product total qty variance not zero, and last col amt ne zero
                If area > "" Then
                    ' With an area, the consignment opening and in-stock columns replace the
                    ' product-level ones. For example, opening 10, IE generated 4, GI generated 3,
                    ' in stock 9 and all other totals 0 give 10 - 4 + 3 - 9 = 0.
                    If isQty = True Then
                        dtr.Item("varianceqty") = Val(dtr.Item("prodcsgnopenqty") & "") _
                            - Val(dtr.Item("iegenqty") & "") + Val(dtr.Item("iezeroqty") & "") _
                        + Val(dtr.Item("gigenqty") & "") + Val(dtr.Item("gisuspendedqty") & "") - Val(dtr.Item("gizeroqty") & "") _
                        + Val(dtr.Item("kmgenqty") & "") _
                        + Val(dtr.Item("stgenqty") & "") + Val(dtr.Item("scgenqty") & "") _
                        + Val(dtr.Item("btgenqty") & "") - Val(dtr.Item("prodcsgninstkqty") & "")
                    Else
                        dtr.Item("varianceval") = Val(dtr.Item("prodcsgnopenval") & "") _
                            - Val(dtr.Item("iegenval") & "") + Val(dtr.Item("iezeroval") & "") _
                            + Val(dtr.Item("gigenval") & "") + Val(dtr.Item("gisuspendedval") & "") - Val(dtr.Item("gizeroval") & "") _
                            + Val(dtr.Item("kmgenval") & "") _
                            + Val(dtr.Item("stgenval") & "") + Val(dtr.Item("scgenval") & "") _
                            + Val(dtr.Item("btval") & "") - Val(dtr.Item("prodcsgninstkval") & "")
                    End If
                Else
                    If isQty = True Then
                        ' Without an area, the product-level opening and in-stock columns are
                        ' used. Transfer totals are only filled when an area is set, so here they
                        ' add zero.
                        dtr.Item("varianceqty") = Val(dtr.Item("productopenqty") & "") _
                            - Val(dtr.Item("iegenqty") & "") + Val(dtr.Item("iezeroqty") & "") _
                        + Val(dtr.Item("gigenqty") & "") + Val(dtr.Item("gisuspendedqty") & "") - Val(dtr.Item("gizeroqty") & "") _
                        + Val(dtr.Item("kmgenqty") & "") _
                        + Val(dtr.Item("stgenqty") & "") + Val(dtr.Item("scgenqty") & "") _
                        + Val(dtr.Item("btgenqty") & "") - Val(dtr.Item("productinstkqty") & "")

                        'BF not used for Area variance, I'm not sure of account for it.. Besides that - and area generally equal to branch variance.. question area variance.. just subtract the token?. yes if a return to Branch without DC Wdrawn or anyother account
                        ' in area its positive so no impact on variance.. and besides... The variance isn't of 'the items' really.. 
                        '        the i/p variance.. should be i/p history is also smudged if cc not acted by the customer.. 
                        'perhaps as an area manager one doesn't pickup or use variances - just individual 
                    Else
                        dtr.Item("varianceval") = Val(dtr.Item("productopenval") & "") _
                            - Val(dtr.Item("iegenval") & "") + Val(dtr.Item("iezeroval") & "") _
                            + Val(dtr.Item("gigenval") & "") + Val(dtr.Item("gisuspendedval") & "") - Val(dtr.Item("gizeroval") & "") _
                            + Val(dtr.Item("kmgenval") & "") _
                            + Val(dtr.Item("stgenval") & "") + Val(dtr.Item("scgenval") & "") _
                            + Val(dtr.Item("btgenval") & "") - Val(dtr.Item("productinstkval") & "")
                        'remove small differences, usually small number of cents
                        If Val(dtr.Item("varianceval") & "") > -0.01 And Val(dtr.Item("varianceval") & "") < 0.01 Then
                            ' Only values strictly between -0.01 and 0.01 are cleared: 0.004
                            ' becomes 0, but 0.01 stays. This applies only in this branch; the
                            ' other three keep any tiny residue.
                            dtr.Item("varianceval") = 0
                        End If
                    End If
                End If

            Next

            ' The key is dropped so the returned table carries no uniqueness constraint.
            ' AllowDBNull is reset because setting a primary key had made the column non-nullable.
            dtProduct.PrimaryKey = Nothing
            dtProduct.Columns(grpField).AllowDBNull = True

            If isVar = True Then
                ' Only the variance column for the current mode was written, so the filter tests
                ' that one. ToTable copies the matching rows into a new table, and the caller's
                ' dtProduct keeps all its rows.
                Dim dv As New DataView
                dv.Table = dtProduct
                If isQty = True Then
                    dv.RowFilter = "varianceqty<>0 "
                Else
                    dv.RowFilter = "varianceval<>0 "
                End If
                dtProduct = dv.ToTable
            End If

            dtOutput = dtProduct

        Catch ex As Exception
            ' Returns the product table, possibly part-updated, named "!" followed by the
            ' exception message. Callers can tell a failure by the first character of the name.
            dtProduct.TableName = "!" & ex.Message()
            dtOutput = dtProduct
        End Try

        Return dtOutput

    End Function


End Class
