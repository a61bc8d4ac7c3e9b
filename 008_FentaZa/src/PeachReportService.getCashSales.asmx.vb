' Pulls unexported cash-sale transactions for one cash customer from a PBS database through
' NetObj.GetPBSDataDS and returns them as a DataSet. infoFields supplies an activation flag, which
' picks the transaction table, and a lock date, which is used when no date range is given. params
' supplies the customer code, the date range, the connection details and the export bypass. The
' customer row is fetched first, and its name, code and link value are stamped onto every
' transaction row. Failures surface as exceptions whose message starts with "!" and names the
' section.
Option Compare Text
Imports System.Web.Services
Imports System.Web.Services.Protocols


Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports Microsoft.Reporting.WebForms


Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports GemBox.Spreadsheet
Imports Models
Imports GemBox
Imports System.Print

Imports System.Drawing.Printing
Imports System.Management

Imports System.Data.OleDb


Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    Private Function getCashSales(params As Models.XeroPBSParams, controlCodes As DataSet, infoFields As DataSet) As DataSet
        Dim thisSection As String = "getCashSales"
        Try
            Dim sess As String

            Dim qry As String
            Dim ds As DataSet
            Dim dp As DataSet
            Dim dss As DataSet
            Dim dt2 As DataRow

            Dim tempstr As String
            Dim at As Boolean = False
            Dim headDT As DateTime

            Dim customerName As String
            Dim customerCode As String
            Dim billto As String
            Dim invName As String

            ' The activated999 flag decides whether the query reads pbo.pbstrans instead of
            ' pbstrans.
            If infoFields.Tables.Count > 0 And infoFields.Tables(0).Rows.Count > 0 Then
                at = xTrue(infoFields.Tables(0).Rows(0).Item("activated999"))
            End If

            ' The lock date becomes the lower bound of the due-date filter when no from/to range
            ' is supplied.
            headDT = DateTime.Parse(xTrim(infoFields.Tables(0).Rows(0).Item("DateLocked")))

            tempstr = headDT.ToString("dd/MMM/yyyy")

            Dim pyFromDate As String = ""
            Dim pyToDate As String = ""

            ' Both bounds must be non-empty to use the range; if only one is set, the lock date
            ' alone is used. Month-name formatting keeps the # date literals unambiguous between
            ' day-first and month-first order.
            If params.fromDate > "" And params.toDate > "" Then
                Dim thisDate As DateTime = DateTime.Parse(xTrim(params.fromDate))
                pyFromDate = thisDate.ToString("dd/MMM/yyyy")
                thisDate = DateTime.Parse(xTrim(params.toDate))
                pyToDate = thisDate.ToString("dd/MMM/yyyy")
            End If

            sess = ""
            ' Single quotes in the customer code are doubled so the value stays inside the SQL
            ' string literal.
            sess = sess & "select uid, name, custcode, billto, " & linkCode & " from pbs.customer where custcode = '" & Replace(params.cashCust, "'", "''") & "'"
            dss = New DataSet
            dss = NetObj.GetPBSDataDS(sess, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            ' GetPBSDataDS reports errors by returning a DataSet whose name starts with "!", so
            ' that name becomes the exception message.
            If dss.DataSetName.StartsWith("!") Then
                Throw New Exception(dss.DataSetName)
            End If

            qry = ""
            ' Switch returns the first matching branch. Any non-null total is either negative or
            ' not, so Deposit and Receipt are reached only when total is null. val(x & '') turns
            ' null amounts into 0.
            qry = qry & "select p.uid,  p.duedate, p.glcode, p.id, p.invno, switch(p.name = 'cash out',  'CashOut', p.total < 0, 'Credit', p.total >= 0, 'Invoice', (p.enteredfrom = 'pos' and p.trntype = 'cr'), 'Deposit', (p.enteredfrom = 'cr'), 'Receipt') as type, "
            qry = qry & "p.status, p.enteredfrom, p.trntype, "
            qry = qry & "p.pmtmethod, val(p.total & '') as tot, val(p.received & '') as rec, val(p.priorpayments & '') as pri, "
            qry = qry & "val(p.tendered & '') - val(p.change & '') as ten, "
            qry = qry & "val(p.subtotal & '') as subtotal, val(p.freight & '') as freight, val(p.labour & '') as labour, " & _
               " val(p.gst & '') as gst,  val(p.taxg & '') as taxg, "
            qry = qry & " val(p.taxf & '') as taxf,  val(p.parts & '') as parts, "
            ' witen carries tendered minus change only for WI rows with no source; every other row
            ' gets 0.
            qry = qry & "iif(p.enteredFrom = 'WI' and p.source is null, val(p.tendered &'') - val(p.change & '') , 0) as witen "
            qry = qry & "from "
            If at = True Then
                qry = qry & "pbo.pbstrans "
            Else
                qry = qry & "pbstrans "
            End If
            qry = qry & "as p "
            qry = qry & "where "
            If pyFromDate > "" And pyToDate > "" Then
                qry = qry & " (p.duedate >=#" & pyFromDate & "# and p.duedate <=#" & pyToDate & "#) "
            Else
                qry = qry & " (p.duedate >=#" & tempstr & "#) "
            End If
            qry = qry & "and (p.trntype = 'IE' ) "
            qry = qry & "and (p.pmtmethod <> '9') "
            ' Unless the bypass is set, rows already exported are excluded.
            If params.bypassExportFlag = False Then
                qry = qry & "and (p.exported = false) "
            End If
            qry = qry & "Order by p.duedate"
            dp = New DataSet
            dp = NetObj.GetPBSDataDS(qry, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            If dp.DataSetName.StartsWith("!") Then
                Throw New Exception(dp.DataSetName)
            End If
            ' The added columns are filled from the cash customer's first row. billto falls back
            ' to the customer code, so a blank billto yields a name like "Cash Sales (CASH)". If
            ' any transactions exist but the customer lookup returned no row, the Rows(0) access
            ' throws.
            dp.Tables(0).Columns.Add("customeruid")
            dp.Tables(0).Columns.Add("custcode")
            dp.Tables(0).Columns.Add("name")
            dp.Tables(0).Columns.Add(linkCode)
            For Each dt2 In dp.Tables(0).Rows
                customerName = xTrim(dss.Tables(0).Rows(0).Item("name"))
                customerCode = xTrim(dss.Tables(0).Rows(0).Item("custcode"))
                billto = xTrim(dss.Tables(0).Rows(0).Item("billto"))
                If billto = "" Then billto = customerCode
                invName = customerName & " (" & billto & ")"
                dt2("customeruid") = xTrim(dss.Tables(0).Rows(0).Item("uid"))
                dt2("custcode") = xTrim(dss.Tables(0).Rows(0).Item("custcode"))
                dt2("name") = invName
                dt2(linkCode) = xTrim(dss.Tables(0).Rows(0).Item(linkCode))
            Next
            getCashSales = dp

        Catch ex As Exception
            Dim msg As String = ex.Message
            ' Messages that are already prefixed keep their original section, so nested failures
            ' are not prefixed twice.
            If Not msg.StartsWith("!") Then
                msg = "!" & thisSection & " : " & msg
            End If
            Throw New Exception(msg)
        End Try
    End Function


End Class
