' Loads a customer's transactions of type 'IE' for a date range into a grid, lets the user tick
' them, and posts each ticked one to the web service client cws in three steps: PreAuthCall, then
' AuthRequestCall, which ends by calling PostDocCall. Load splits the constructor's "~" string
' into the database location, split flag and server address, and LoadConfig then reads the service
' URL and supplier ID from a config file on that server. getInvoices points cws at that URL, fills
' dvInv and resets isSplitDB, so it must run before btnSubmit_Click has any rows to walk. Across
' these methods a leading "!" marks a failed result, and a returned auth text is stored in the
' transaction's JobDescription, which the unprocessed filter excludes. Option Compare Text makes
' every string comparison in the class case-insensitive.
Option Compare Text

Public Class CapricornPostPanel

    Public Event CPEvents(Status As String)
    ''' <summary>
    ''' Web service client for the PreAuth, AuthRequest and PostDoc calls; connectParams replaces
    ''' its Url only when the URL box is not blank.
    ''' </summary>
    Dim cws As New WeldarenWS1.WeldaRenViaWS
    Dim dbLcn As String = ""
    Dim ServerIP As String = ""
    ''' <summary>
    ''' View over the table getInvoices loads; btnSubmit_Click relies on row r of this view matching
    ''' row r of dgInv.
    ''' </summary>
    Dim dvInv As New DataView
    Dim configFle As String = "pbs2cap.ini"
    ''' <summary>
    ''' Chooses PBO.mdb instead of PBS.mdb as the target of JobDescription updates; set from the
    ''' parameter string at load and overwritten by getInvoices from businfo.
    ''' </summary>
    Dim isSplitDB As Boolean = False
    ''' <summary>
    ''' Passed unchanged to every cws call; nothing in this class sets it True.
    ''' </summary>
    Dim blnStandAloneTesting As Boolean = False
    Dim suppID As String = ""
    Dim capURL As String = ""
    ''' <summary>
    ''' Keeps chkUnProcessed_CheckedChanged from refreshing while the designer sets up controls,
    ''' before Load has read the parameters and config.
    ''' </summary>
    Dim formLoaded As Boolean = False
    Private parentParams As String = ""

    ''' <summary>
    ''' The en-AU culture is set before InitializeComponent so date text such as the "01/month/year"
    ''' string in Load is read day first, and number and month formatting use that culture.
    ''' </summary>
    Public Sub New(Optional ByVal params As String = "")
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        parentParams = params

    End Sub

    ''' <summary>
    ''' Example: params "x~D1~True~SRV~C100" gives dbLcn "D1", isSplitDB True, ServerIP "SRV" and
    ''' customer code "C100"; element 0 is ignored, and fewer than four pieces leave all three
    ''' fields empty before LoadConfig runs.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim parents() As String = parentParams.Split("~")
        Dim parentCustCode As String = ""

        If parents.Length >= 4 Then
            dbLcn = xTrim(parents(1))
            ' The text is converted implicitly to Boolean, so it must read as True, False or a
            ' number, or the conversion throws.
            isSplitDB = xTrim(parents(2))
            ServerIP = xTrim(parents(3))
            If parents.Length >= 5 Then parentCustCode = xTrim(parents(4))
        End If

        LoadConfig()

        dgInv.AutoGenerateColumns = False
        ' Builds the first of the current month as day/month/year text, e.g. month 3 gives "01/3/"
        ' plus the year, which the en-AU culture parses day first.
        dateFrom.Value = "01/" & Month(Today) & "/" & Year(Today)
        dateTo.Value = Today
        lblTotalLines.Text = "Total Lines: 0"

        formLoaded = True

        'give time for parent to trigger
        If txtCapCustCode.Text = "" Or parentCustCode > "" Then
            txtCapCustCode.Text = parentCustCode
            Timer1.Interval = 200
            Timer1.Enabled = True
        End If


    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabling first makes the timer one-shot, so getInvoices runs once.
        Timer1.Enabled = False
        btnRefresh.PerformClick()

    End Sub

    ''' <summary>
    ''' Expects the config file to hold at least two lines, the service URL then the supplier ID. An
    ''' empty reply or a single line returns False with both boxes cleared and suppID and capURL
    ''' left as they were.
    ''' </summary>
    Public Function LoadConfig() As Boolean
        txtWSUrl.Clear()
        txtCapSuppID.Clear()

        Dim getStr As String
        Dim outStr As String = ""

        getStr = "f=getFileData&db=" & dbLcn & "&fle=" & configFle
        outStr = NetObj.GetServerDataDX(ServerIP, GlobalSettings.fnKey(getStr))

        If outStr > "" Then
            ' The Replace calls below strip any CR or LF left on each piece, so the values come
            ' out clean whether the split cuts on the whole CRLF pair or on its first character.
            Dim parts() As String = outStr.Split(vbCrLf)
            If parts.Length < 2 Then Return False

            txtWSUrl.Text = Trim(parts(0).Replace(vbLf, "").Replace(vbCr, ""))
            txtCapSuppID.Text = Trim(parts(1).Replace(vbLf, "").Replace(vbCr, ""))

            suppID = txtCapSuppID.Text
            capURL = txtWSUrl.Text
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes the two values back as CRLF-joined lines, the layout LoadConfig reads; a server reply
    ''' starting with "!" is shown as a failure.
    ''' </summary>
    Public Sub StoreConfig()

        txtWSUrl.Text = Trim(txtWSUrl.Text.Replace(vbLf, "").Replace(vbCr, ""))
        txtCapSuppID.Text = Trim(txtCapSuppID.Text.Replace(vbLf, "").Replace(vbCr, ""))

        If txtWSUrl.Text = "" Or txtCapSuppID.Text = "" Then
            MsgBox("Enter both, Web Address and CAP SupplierID...", vbExclamation)
            Exit Sub
        End If

        Dim getStr As String
        Dim outStr As String = ""
        Dim storeStr As String = ""

        storeStr = txtWSUrl.Text & vbCrLf & txtCapSuppID.Text

        getStr = "f=updateFileData&db=" & dbLcn & "&fle=" & configFle & "&str=" & storeStr
        outStr = NetObj.GetServerDataDX(ServerIP, GlobalSettings.fnKey(getStr))

        If Mid(outStr, 1, 1) = "!" Then
            MsgBox("Could not save settings: " & outStr, vbExclamation)
        Else
            MsgBox("Settings Stored", vbInformation)
        End If

    End Sub

    ''' <summary>
    ''' Walks every ticked row of dvInv in order. Each outcome is written to the row's Status, and
    ''' rows that succeed or were already sent are unticked, so a second click skips them. The final
    ''' count compares sent rows with all ticked rows, including those skipped for an empty IDCode.
    ''' </summary>
    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
        Me.Cursor = Cursors.WaitCursor
        Dim cntProc As Integer = 0
        Dim cntSent As Integer = 0
        Dim memCode As String = ""
        Dim InvNo As String = ""
        Dim RetStr As String = ""
        Dim RetArray() As String
        Dim transUID As Integer = 0

        For r As Integer = 0 To dvInv.Count - 1
            If dvInv(r).Item("Send") = True Then
                cntProc += 1

                ' Moving the current cell scrolls the grid to the row being processed.
                dgInv.CurrentCell = dgInv.Rows(r).Cells(0)

                memCode = xTrim(dvInv(r).Item("IDCode"))
                InvNo = xTrim(dvInv(r).Item("ID"))
                ' Appending "" turns a DBNull UID into "", so Val returns 0.
                transUID = Val(dvInv(r).Item("UID") & "")
                If memCode > "" Then
                    RetStr = PreAuthCall(memCode)
                    If Mid(RetStr, 1, 1) = "!" Then
                        dvInv(r).Item("Status") = RetStr
                    Else
                        RetStr = xTrim(AuthRequestCall(InvNo))

                        If Mid(RetStr, 1, 1) = "!" Then
                            ' A duplicate refusal is treated as done: the row is unticked and its
                            ' JobDescription is set to a marker, so the unprocessed filter hides
                            ' it next time.
                            If InStr(RetStr, "There is already a processing or processed") > 0 Then
                                dvInv(r).Item("Status") = "Already Sent.."
                                dvInv(r).Item("Send") = False

                                ' Layout is column names joined by "~_", then "~|", then their
                                ' values joined by "~_"; UID 123 gives
                                ' "UID~_JobDescription~|123~_CAP POSTED".
                                Dim updStr As String = "UID~_JobDescription~|" & transUID & "~_CAP POSTED"
                                Dim updDB As String = "PBS.mdb"
                                If isSplitDB Then updDB = "PBO.mdb"
                                RetStr = NetObj.UpdatePbsDataDX(updStr, "PBSTRANS", dbLcn, updDB, ServerIP, False, "")

                            Else
                                dvInv(r).Item("Status") = RetStr
                            End If
                        Else
                            ' A failed PostDocCall makes the combined string start with "!" and is
                            ' handled above, so the reply part here begins with "1". The part
                            ' before "_" is the post reply and the part after is the auth text.
                            RetArray = RetStr.Split("_")
                            Dim authNo As String = RetArray(1)
                            Dim respCode As String = RetArray(0)
                            ' Only these two exact replies count as sent; any other reply becomes
                            ' the status and the row stays ticked.
                            If respCode = "1: Document Sent." Or respCode = "1: 1 out of 1 Document(s) Exported from WELDAREN" Then
                                dvInv(r).Item("Status") = "Sent.."
                                ' The auth text is shown in the grid; AuthRequestCall has already
                                ' written it to the database.
                                dvInv(r).Item("JobDescription") = authNo
                                dvInv(r).Item("Send") = False
                                cntSent += 1
                            Else
                                dvInv(r).Item("Status") = respCode
                            End If

                        End If
                    End If
                    ' Lets the grid repaint each row's status while the loop runs.
                    Application.DoEvents()

                End If

            End If
        Next
        Me.Cursor = Cursors.Default
        MsgBox("Completed... " & cntSent & " of  " & cntProc, vbInformation)

    End Sub

    ''' <summary>
    ''' Sends a fixed check for the member, with document number "17" and amount 1, so only the
    ''' member ID varies. Returns the service XML on success, "!" plus the XML when the call reports
    ''' False, or "!" plus the message on an exception.
    ''' </summary>
    Public Function PreAuthCall(ByVal idCode As String) As String
        Try

            Dim RetStr As String = ""
            Dim params(3) As String
            params(0) = xTrim(txtCapSuppID.Text)
            params(1) = xTrim(idCode)
            params(2) = "17"
            ' The Integer 1 is stored as the string "1".
            params(3) = 1
            Dim PreAuthS As String = "<AuthRes>"
            PreAuthS = PreAuthS & "<SupplierID>" & params(0) & "</SupplierID>"
            PreAuthS = PreAuthS & "<MemberID>" & params(1) & "</MemberID>"
            PreAuthS = PreAuthS & "<BSDocNum >" & params(2) & "</BSDocNum>"
            PreAuthS = PreAuthS & "<AuthAmt>" & params(3) & "</AuthAmt>"
            PreAuthS = PreAuthS & "</AuthRes>"

            Dim PreAuthReq As String = PreAuthS

            Dim ReturnStatus As Boolean
            Dim outXML As String = ""


            ReturnStatus = cws.PreAuth(PreAuthReq, blnStandAloneTesting, outXML)

            If ReturnStatus Then RetStr = outXML Else RetStr = "!" & outXML

            Return RetStr

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Loads the transaction header and stock lines, requests an authorisation, extracts the auth
    ''' text and stores it in JobDescription, then posts the document through PostDocCall using the
    ''' same dataset. Success returns "&lt;post reply&gt;_&lt;auth text&gt;"; failures return text
    ''' starting with "!".
    ''' </summary>
    Public Function AuthRequestCall(ByVal transID As String) As String

        Dim count As Integer = 0
        Dim outXML As String = ""
        Dim RetStr As String = ""
        Dim ds As New DataSet
        Dim sqlStr As String = ""

        Try

            sqlStr = ""
            sqlStr = "Select p.uid, p.ID, p.Custcode, p.total, p.duedate, p.salesman, p.freight, p.orderno, p.name, "
            sqlStr = sqlStr & "c.id as idcode, s.part, s.desc, s.supp, s.taxprice "
            ' The left join keeps a header that has no stock lines as a single row with null stock
            ' fields; PostDocCall then sends that row with part "MSG".
            sqlStr = sqlStr & "from ((pbstrans as p left join stktrans as s on p.id = s.id) "
            sqlStr = sqlStr & "left join customer as c on p.custcode = c.custcode) "
            sqlStr = sqlStr & "where p.id = '" & Replace(transID, "'", "''") & "' and p.total <> 0"

            ds = NetObj.GetPBSDataDS(sqlStr, dbLcn, "Pbs.mdb", 0, True, ServerIP, "", False, "")

            ' A DataSetName starting with "!" is how this data layer reports a failed query.
            If Mid(ds.DataSetName, 1, 1) = "!" Then Return "!No Inv Details"

            If ds.Tables.Count = 0 Then Return "!Cannot Connect"
            If ds.Tables(0).Rows.Count = 0 Then Return "!No Inv Details"

            Dim dr As DataRow = ds.Tables(0).Rows(0)

            Dim params(3) As String
            params(0) = xTrim(txtCapSuppID.Text)
            params(1) = xTrim(dr.Item("idcode"))
            ' Every "IE" is removed from the uppercased number, e.g. "ie1234" becomes "1234".
            params(2) = Replace(UCase(transID), "IE", "")
            params(3) = Val(dr.Item("Total") & "")

            Dim bsDoc As String = "17"
            Dim amt As Double = Val(dr.Item("Total") & "")
            ' A negative total switches the document type from "17" to "18" and sends the
            ' magnitude: -45.5 has its "-" removed as text and converts back to 45.5.
            If Val(amt) < 0 Then
                bsDoc = "18"
                amt = Replace(amt, "-", "")
            End If
            Dim authReq As String = "<AuthReq RefID='" & params(2) & "'>"
            authReq = authReq & "<SupplierID>" & params(0) & "</SupplierID>"
            authReq = authReq & "<MemberID>" & params(1) & "</MemberID>"
            authReq = authReq & "<BSDocNum Type='" & bsDoc & "'>" & params(2) & "</BSDocNum>"
            authReq = authReq & "<AuthAmt>" & amt & "</AuthAmt>"
            authReq = authReq & "</AuthReq>"


            Dim authReqXml As String = authReq

            ' A positive count means success. An exception shows a message box and leaves count at
            ' 0, so the failure branch below reports outXML as it stands.
            count = cws.AuthRequest(authReqXml, blnStandAloneTesting, outXML)


        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
        End Try

        If count > 0 Then
            Dim dummyStr As String = ""
            Dim AuthCode As String = outXML.Split("<")(1)

            ' The result starts at "Global=" and is then cut so it ends just before
            ' "</AuthCode". After that, "Global" is renamed to "WeldaRenAuth".
            AuthCode = Mid(outXML, InStr(outXML, "Global="), InStr(outXML, "</AuthCode"))
            ' The length passed to Mid above is a position in the whole reply, so the text can run
            ' past the tag; this cut ends it there. For "<R><AuthCode>Global=AB12</AuthCode></R>"
            ' it gives "Global=AB12", which the next line renames.
            AuthCode = Mid(AuthCode, 1, InStr(AuthCode, "</AuthCode") - 1)
            Dim returnStr As String = AuthCode.Replace("Global", "WeldaRenAuth")

            'store  capricorn auth no as job no.

            Dim transUID As Integer = Val(ds.Tables(0).Rows(0).Item("UID") & "")

            If transUID = 0 Then Return "!Header Trans UID not valid..."

            ' Example: UID 123 with auth text "X=AB12" gives "UID~_JobDescription~|123~_X=AB12".
            Dim updStr As String = "UID~_JobDescription~|" & transUID & "~_" & returnStr

            Dim updDB As String = "PBS.mdb"
            If isSplitDB Then updDB = "PBO.mdb"
            dummyStr = NetObj.UpdatePbsDataDX(updStr, "PBSTRANS", dbLcn, updDB, ServerIP, False, "")

            ' The reply already begins with "!", so the result starts with "!!"; either way
            ' btnSubmit_Click sees a failure.
            If Mid(dummyStr, 1, 1) = "!" Then Return "!" & dummyStr

            ' Reusing ds means the posted document is built from the same rows the auth request
            ' used.
            RetStr = PostDocCall(ds)
            Return RetStr & "_" & returnStr


        Else
            ' When the reply splits into more than ten pieces on "<", piece 10 is returned as the
            ' error text; otherwise the whole reply is returned after "!Failed ".
            If InStr(outXML, "<") > 0 AndAlso outXML.Split("<").Length > 10 Then
                Return "!" & outXML.Split("<")(10)
            Else
                Return "!Failed " & outXML
            End If

        End If


    End Function

    ''' <summary>
    ''' Header fields come from row 0 and one Line element from every row. A total of zero or more
    ''' builds an Inv document; a negative total builds a CN with all signs removed. Any reply, or
    ''' exception message, that does not start with "1" is returned with "!" in front.
    ''' </summary>
    Public Function PostDocCall(ByVal ds As DataSet) As String

        Dim params() As String
        Dim RetStr As String = ""
        Dim dr As DataRow = ds.Tables(0).Rows(0)

        ReDim params(3)
        params(0) = xTrim(txtCapSuppID.Text)
        params(1) = xTrim(dr.Item("IDCode"))
        params(2) = Replace(UCase(xTrim(dr.Item("ID"))), "IE", "")
        params(3) = Val(dr.Item("Total") & "")


        Dim storeStr As String = ""
        'if negative total... doCN else doInv
        If Val(dr.Item("Total") & "") >= 0 Then

            'Inv
            'This is a sale (Inv)... so G/L should be a sales (or cost of sales) account
            storeStr = ""
            storeStr = storeStr & "<Invs>"

            storeStr = storeStr & "<Inv>"
            storeStr = storeStr & "<InvID>" & params(2) & "</InvID>"
            storeStr = storeStr & "<BSID>" & remChr(xTrim(dr.Item("CustCode"))) & "</BSID>"
            storeStr = storeStr & "<B2BAccID>" & xTrim(dr.Item("idcode")) & "</B2BAccID>"
            storeStr = storeStr & "<TransRefNum>" & params(2) & "</TransRefNum>"
            storeStr = storeStr & "<TransAmt>" & Val(dr.Item("Total") & "") & "</TransAmt>"
            storeStr = storeStr & "<SupplierID>" & params(0) & "</SupplierID>"
            ' The custom format takes month abbreviations from the current culture, which the
            ' constructor sets to en-AU.
            storeStr = storeStr & "<Date>" & Format(dr.Item("DueDate"), "dd/MMM/yyyy") & "</Date>"
            storeStr = storeStr & "<StaffID>" & xTrim(dr.Item("Salesman")) & "</StaffID>"

            Dim freightAmt As Double = Val(dr.Item("Freight") & "")
            ' Tax is a tenth of the freight: 20 gives 22 - 20, about 2, which the "0.#0" format
            ' writes as "2.00".
            Dim freightTax As Double = freightAmt * 1.1 - freightAmt

            storeStr = storeStr & "<FreightAmt GSTin='N'>" & Format(freightAmt, "0.#0") & "</FreightAmt>"
            storeStr = storeStr & "<FreightTax>" & Format(freightTax, "0.#0") & "</FreightTax>"
            storeStr = storeStr & "<PONum>" & remChr(xTrim(dr.Item("OrderNo"))) & "</PONum>"

            For d As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Dim row As DataRow = ds.Tables(0).Rows(d)
                ' A part with no characters kept by fnCompressPart, including an empty or null
                ' part, is sent as "MSG"; the dataset row itself is changed.
                If fnCompressPart(Trim(row.Item("Part") & "")) = "" Then row.Item("Part") = "MSG"
                storeStr = storeStr & "<Line>"
                storeStr = storeStr & "<BSPID>" & remChr(row.Item("Part") & "") & "</BSPID>"
                storeStr = storeStr & "<Qty>" & (row.Item("Supp")) & "</Qty>"
                storeStr = storeStr & "<LDesc>" & remChr(row.Item("Desc") & "") & "</LDesc>"

                ' Line value is quantity times TaxPrice, e.g. 3 × 12.5 = 37.5, written as "37.50".
                Dim calTSellP As Double = Val(Val(row.Item("Supp") & "") * Val(row.Item("TaxPrice") & "") & "")
                storeStr = storeStr & "<TSellP GSTin='Y'>" & Format(calTSellP, "0.#0") & "</TSellP>"
                storeStr = storeStr & "</Line>"
            Next

            storeStr = storeStr & "</Inv>"
            storeStr = storeStr & "</Invs>"
        Else
            'CN
            'This is a Customer Return or Discount (CN)... so G/L should be an expense (or cost of sales) account (not a trade receivable subledger)
            storeStr = ""
            storeStr = storeStr & "<CNs>"

            storeStr = storeStr & "<CN>"
            storeStr = storeStr & "<CNID>" & params(2) & "</CNID>"
            storeStr = storeStr & "<BSID>" & remChr(xTrim(dr.Item("CustCode"))) & "</BSID>"
            storeStr = storeStr & "<B2BAccID>" & xTrim(dr.Item("idcode")) & "</B2BAccID>"
            storeStr = storeStr & "<TransRefNum>" & params(2) & "</TransRefNum>"
            Dim transAmt As Double = Val(dr.Item("Total") & "")
            ' Removing "-" from the number's text and converting back gives the magnitude: -45.5
            ' becomes 45.5.
            transAmt = Replace(transAmt, "-", "")
            storeStr = storeStr & "<TransAmt>" & transAmt & "</TransAmt>"
            storeStr = storeStr & "<SupplierID>" & params(0) & "</SupplierID>"
            storeStr = storeStr & "<Date>" & Format(dr.Item("DueDate"), "dd/MMM/yyyy") & "</Date>"
            storeStr = storeStr & "<StaffID>" & xTrim(dr.Item("Salesman")) & "</StaffID>"

            Dim freightAmt As Double = Val(dr.Item("Freight") & "")
            ' Tax is computed while freight is still negative and then both lose their sign: -20
            ' gives -2, so the values sent are 20.00 and 2.00. Unlike the Inv branch, no PONum is
            ' written.
            Dim freightTax As Double = freightAmt * 1.1 - freightAmt
            freightAmt = Replace(freightAmt, "-", "")
            freightTax = Replace(freightTax, "-", "")

            storeStr = storeStr & "<FreightAmt GSTin='N'>" & Format(freightAmt, "0.#0") & "</FreightAmt>"
            storeStr = storeStr & "<FreightTax>" & Format(freightTax, "0.#0") & "</FreightTax>"

            For d As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Dim row As DataRow = ds.Tables(0).Rows(d)
                If fnCompressPart(Trim(row.Item("Part") & "")) = "" Then row.Item("Part") = "MSG"
                storeStr = storeStr & "<Line>"
                storeStr = storeStr & "<BSPID>" & remChr(row.Item("Part") & "") & "</BSPID>"

                Dim suppQty As Double = Val(row.Item("Supp") & "")
                ' Quantity and line value are both made positive, so a negative TaxPrice still
                ' gives a positive TSellP.
                suppQty = Replace(suppQty, "-", "")

                storeStr = storeStr & "<Qty>" & suppQty & "</Qty>"
                storeStr = storeStr & "<LDesc>" & remChr(row.Item("Desc") & "") & "</LDesc>"

                Dim calTSellP As Double = Val(suppQty * Val(row.Item("TaxPrice") & "") & "")
                calTSellP = Replace(calTSellP, "-", "")
                storeStr = storeStr & "<TSellP GSTin='Y'>" & Format(calTSellP, "0.#0") & "</TSellP>"
                storeStr = storeStr & "</Line>"
            Next

            storeStr = storeStr & "</CN>"
            storeStr = storeStr & "</CNs>"

        End If

        Dim xmlStr As String = storeStr

        Try
            RetStr = cws.PostDoc(xmlStr, blnStandAloneTesting)
        Catch ex As Exception
            RetStr = ex.Message
        End Try


        ' Success is judged only by a leading "1"; an empty reply also becomes "!".
        If Mid(RetStr, 1, 1) <> "1" Then RetStr = "!" & RetStr

        Return RetStr

    End Function

    Sub connectParams()
        ' A blank URL box leaves cws on whatever Url it already has.
        If xTrim(txtWSUrl.Text) > "" Then cws.Url = xTrim(txtWSUrl.Text)
    End Sub

    ''' <summary>
    ''' Requires a bill-to code. Shows transactions of type 'IE' in the date range with non-zero
    ''' totals, optionally only those whose JobDescription is null; adds Status and Send columns,
    ''' binds the result to the grid and shows the summed total.
    ''' </summary>
    Public Sub getInvoices()

        Dim memCode As String = xTrim(txtCapCustCode.Text)

        If memCode = "" Then
            MsgBox("Enter Cap BillTo First..", vbInformation)
            txtCapCustCode.Focus()
            txtCapCustCode.SelectAll()
            Exit Sub
        End If

        connectParams()


        Me.Cursor = Cursors.WaitCursor

        Dim ds As New DataSet
        Dim dfrom As String
        Dim dto As String
        Dim sqlstr As String = ""
        dgInv.DataSource = Nothing

        lblTotalLines.Text = "Total Lines: 0"
        Application.DoEvents()

        ' Dates are written with a month name inside the # delimiters, so the database cannot read
        ' day and month the wrong way round.
        dfrom = dateFrom.Value.ToString("dd/MMM/yyyy")
        dto = dateTo.Value.ToString("dd/MMM/yyyy")

        sqlstr = "Select P.UID, p.duedate, p.ID, p.Custcode, p.billto, p.total, p.salesman, p.delnme as name, "
        sqlstr = sqlstr & "c.id as idcode, p.jobdescription "
        sqlstr = sqlstr & "from (pbstrans as p inner join customer as c on p.custcode = c.custcode) "
        ' Doubling apostrophes keeps a code containing one inside the quoted literal.
        sqlstr = sqlstr & "where p.billto = '" & Replace(memCode, "'", "''") & "' "
        sqlstr = sqlstr & "and  (duedate >= #" & dfrom & "# and duedate <=#" & dto & "#) "
        sqlstr = sqlstr & "and p.trntype = 'IE' "
        sqlstr = sqlstr & "and p.total <> 0 "
        If chkUnProcessed.Checked Then
            sqlstr = sqlstr & "and isnull(p.jobdescription) = true "
        End If
        sqlstr = sqlstr & "order by p.duedate, p.id"

        ds = NetObj.GetPBSDataDS(sqlstr, dbLcn, "Pbs.mdb", 0, True, ServerIP, "", False, "")

        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then

                ' Reset first, so if businfo cannot be read, updates go to PBS.mdb.
                isSplitDB = False
                sqlstr = "select Activated999 from businfo"
                Dim ST As New DataSet

                ST = NetObj.GetPBSDataDS(sqlstr, dbLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

                Dim tst As String = ST.DataSetName

                ' A DataSetName starting with "!" leaves isSplitDB False.
                If Mid(tst, 1, 1) = "!" And tst <> "NewDataSet" Then
                Else
                    If ST.Tables.Count > 0 Then
                        If ST.Tables(0).Rows.Count > 0 Then
                            isSplitDB = ST.Tables(0).Rows(0).Item("Activated999")
                        End If
                    End If
                End If

                ds.Tables(0).Columns.Add("Status", Type.GetType("System.String"))
                ds.Tables(0).Columns.Add("Send", Type.GetType("System.Boolean"))

                lblTotalLines.Text = "Total Lines: " & ds.Tables(0).Rows.Count

                Dim TotAmt As Double = 0
                For r As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    ' Rows are pre-ticked only in unprocessed mode, the only mode in which
                    ' btnSubmit is enabled.
                    ds.Tables(0).Rows(r).Item("Send") = chkUnProcessed.Checked

                    TotAmt = TotAmt + Val(ds.Tables(0).Rows(r).Item("Total") & "")
                Next

                ' The grid is bound to the same table, so Send boxes ticked in the grid are what
                ' btnSubmit_Click reads through dvInv.
                dvInv.Table = ds.Tables(0)
                dvInv.RowFilter = ""

                dgInv.DataSource = dvInv.Table
                ' Example: totals 100 and -25.5 give "$ 74.50".
                txtTotalAmt.Text = "$ " & Format(TotAmt, "0.#0")

                Application.DoEvents()

            Else
                If chkUnProcessed.Checked Then
                    MsgBox("No UnProcessed Transactions for this date range", vbInformation)
                Else
                    MsgBox("No Transactions for this date range", vbInformation)
                End If
            End If

        Else
            MsgBox("Cannont connect to database..", vbExclamation)
        End If

        Me.Cursor = Cursors.Default


    End Sub

    ''' <summary>
    ''' Unlike AuthRequestCall's query, the stock join is inner and zero-quantity lines are
    ''' excluded, so a header with no lines gets the "!Nothing to send" name. The customer id column
    ''' is not aliased as idcode.
    ''' </summary>
    Function getInvData(ByVal InvNo As String) As DataSet
        Dim ds As New DataSet
        Dim sqlstr As String = ""

        sqlstr = "Select p.ID, p.Custcode, p.total, p.duedate, p.salesman, p.freight, p.orderno, p.name, "
        sqlstr = sqlstr & "c.id, s.part, s.desc, s.supp, s.taxprice "
        sqlstr = sqlstr & "from ((pbstrans as p inner join stktrans as s on p.id = s.id) "
        sqlstr = sqlstr & "left join customer as c on p.custcode = c.custcode) "
        sqlstr = sqlstr & "where p.id = '" & Replace(InvNo, "'", "''") & "' and p.total <> 0 and s.supp <> 0"

        ds = NetObj.GetPBSDataDS(sqlstr, dbLcn, "Pbs.mdb", 0, True, ServerIP, "", False, "")

        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds
            Else
                ds.DataSetName = "!Nothing to send.. (" & InvNo & ")"
                Return ds
            End If

        Else
            ds.DataSetName = "!Error connecting to database (pbstrans)"
            Return ds
        End If

    End Function


    Private Sub btnStore_Click(sender As Object, e As EventArgs) Handles btnStore.Click
        StoreConfig()
    End Sub

    ''' <summary>
    ''' Trims, then escapes text for an XML element; null or empty input returns "". Example:
    ''' "A&amp;B &lt;1&gt;" becomes "A&amp;amp;B &amp;lt;1&amp;gt;".
    ''' </summary>
    Function remChr(ByVal s As String) As String
        s = xTrim(s)
        If s = "" Then Return s
        ' "&" is escaped first so the later entities are not escaped twice: "<" becomes "&lt;",
        ' not "&amp;lt;".
        s = s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        Return s
    End Function

    Function xTrim(ByVal s) As String
        ' Appending "" turns Nothing or DBNull into "", so database values can be passed in
        ' directly.
        s = Trim(s & "")
        Return s
    End Function

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        getInvoices()
    End Sub

    Private Sub chkUnProcessed_CheckedChanged(sender As Object, e As EventArgs) Handles chkUnProcessed.CheckedChanged
        ' Submitting is allowed only in unprocessed mode; each change reloads the grid once Load
        ' has finished.
        btnSubmit.Enabled = chkUnProcessed.Checked
        If formLoaded Then btnRefresh.PerformClick()

    End Sub

    ''' <summary>
    ''' Uppercases each character and keeps those in the "0" to "Z" range under text comparison,
    ''' e.g. "ab12" gives "AB12"; callers use only whether the result is empty.
    ''' </summary>
    Function fnCompressPart(ByVal FullPart As String) As String
        Dim CompressedPart As String = ""
        Dim tmpStr As String = ""
        Dim i As Integer = 0

        For i = 1 To Len(FullPart)
            tmpStr = UCase(Mid(FullPart, i, 1))
            If tmpStr >= "0" And tmpStr <= "Z" Then
                CompressedPart = CompressedPart & tmpStr
            End If
        Next

        Return CompressedPart

    End Function


End Class
