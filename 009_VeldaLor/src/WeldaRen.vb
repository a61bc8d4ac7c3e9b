' Runs one card-authorisation web-service exchange for the host, driven by a "~"-separated
' parameter string given to the constructor and parsed when the control loads. Load fetches the
' service address and supplier ID from a config file on the server, or opens the setup tab (call
' type 99 or a failed load) where StoreConfig writes them back. Otherwise Timer1's first tick
' starts either PreAuthCall (type 0) or AuthRequestCall (type 1); on success the latter saves the
' returned auth text to the transaction and then calls PostDocCall to send the invoice or credit
' note. Each call's outcome goes to displayMsg, which on approval re-arms Timer1 at one second for
' a countdown that ends in SaveExitFile. The host hears "resize" whenever the height changes, and
' "close:" plus the status text when SaveExitFile runs.
Option Compare Text
Public Class WeldaRen
    ''' <summary>
    ''' Proxy for the remote service; Timer1_Tick sets its Url from capURL just before the first
    ''' call.
    ''' </summary>
    Dim cws As New WeldarenWS1.WeldaRenViaWS   '' The webservice!!

    Dim dbLcn As String = ""
    Dim ServerIP As String = ""
    Dim dsInfo As New DataSet
    Dim dsCust As New DataSet
    Public capResult As String = ""
    ''' <summary>
    ''' Read by LoadConfig and rewritten by StoreConfig on the server, under the dbLcn location.
    ''' </summary>
    Dim configFle As String = "pbs2cap.ini"
    ''' <summary>
    ''' Set on the first timer tick so the web call starts once, even though displayMsg re-enables
    ''' the same timer for the countdown.
    ''' </summary>
    Dim webcallStarted As Boolean = False
    ''' <summary>
    ''' Countdown seconds, set by displayMsg and decremented on each later tick.
    ''' </summary>
    Dim cnt As Integer = 0
    Dim suppID As String = "", capURL As String = ""       'loaded from config file
    Dim RefCode As String = ""  '' Currently InvNo
    Dim FreightIncGst As Boolean = False
    Dim readyToWebCall As Boolean = False
    ''' <summary>
    ''' When not blank it replaces suppID as SupplierID in every request; it comes from parameter 7
    ''' or from the transaction's weldarenid column.
    ''' </summary>
    Dim alternateSuppID As String = ""
    ''' <summary>
    ''' 0 runs the pre-authorisation, 1 the authorisation plus document post, 99 only opens setup;
    ''' any other value makes the first tick start no call.
    ''' </summary>
    Dim wsCallType As Integer = 0
    Dim isSplitDB As Boolean = False
    Dim blnStandAloneTesting As Boolean = False
    Public Event CPEvents(ByVal Status As String)
    ''' <summary>
    ''' Reduced height shows the status area only; fullHeight also exposes the setup tab and the
    ''' response box.
    ''' </summary>
    Dim reducedHeight As Integer = 270
    Dim fullHeight As Integer = 379
    Dim parentParams As String = ""

    ''' <summary>
    ''' The parameter string is only stored here and is parsed in Form1_Load; the culture is set
    ''' first so that Format and CDate later follow Australian conventions.
    ''' </summary>
    Public Sub New(Optional ByVal params As String = "")

        ' This call is required by the designer.
        ' Force Australian culture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        parentParams = params
    End Sub

    ''' <summary>
    ''' The "[Setup Mode]" text set here is what StoreConfig checks to decide whether saving should
    ''' close the control or just return to the first tab.
    ''' </summary>
    Sub select2ndTab()
        Me.Height = fullHeight
        lblProcess.Text = "[Setup Mode]"
        RaiseEvent CPEvents("resize")
        Application.DoEvents()
        TabControl1.SelectTab(1)
        btnStore.Select()
        btnCancel.Enabled = True
    End Sub
    ''' <summary>
    ''' Returns False for an empty reply or one starting with "!", leaving the two fields empty; on
    ''' success the first line of the file becomes the URL and the second the supplier ID, the
    ''' layout StoreConfig writes.
    ''' </summary>
    Function LoadConfig() As Boolean
        txtWSUrl.Clear()
        txtCapSuppID.Clear()
        suppID = ""
        Dim fullCallStr As String
        Dim remStr As String = ""
        fullCallStr = "f=getFileData&db=" & dbLcn & "&fle=" & configFle
        remStr = NetObj.GetServerDataDX(ServerIP, fnKey(fullCallStr))  ' Connect to pbs.exe and get data
        ' Under Option Compare Text this "> ''" test simply means the reply is not empty.
        If remStr > "" And Mid(remStr, 1, 1) <> "!" Then
            '' Insert In TextBoxes
            readyToWebCall = True
            ' Splitting on CR and then stripping LF turns a CRLF-separated file into clean lines.
            Dim arr() = remStr.Split(Chr(13))
            txtWSUrl.Text = Trim(arr(0).Replace(Chr(10), "").Replace(Chr(13), ""))
            txtCapSuppID.Text = Trim(arr(1).Replace(Chr(10), "").Replace(Chr(13), ""))
            suppID = txtCapSuppID.Text
            capURL = txtWSUrl.Text
        Else ' Error, Or cannot find file
            Return False
        End If
        Return True
    End Function
    Sub StoreConfig()
        '' Validate Info first
        txtWSUrl.Text = Trim(txtWSUrl.Text.Replace(Chr(10), "").Replace(Chr(13), ""))
        txtCapSuppID.Text = Trim(txtCapSuppID.Text.Replace(Chr(10), "").Replace(Chr(13), ""))
        If txtWSUrl.Text = "" Or txtCapSuppID.Text = "" Then
            MsgBox("Enter both, Web Address and CAP SupplierID...", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim fullCallStr As String
        Dim remStr As String = ""
        Dim SearchStr As String
        SearchStr = ""
        SearchStr = txtWSUrl.Text & Chr(13) & Chr(10) & txtCapSuppID.Text
        fullCallStr = "f=updateFileData&db=" & dbLcn & "&fle=" & configFle & "&str=" & SearchStr
        remStr = NetObj.GetServerDataDX(ServerIP, fnKey(fullCallStr))  ' Connect to pbs.exe and get data
        ' Only a reply beginning with "!" is treated as failure; anything else counts as saved.
        If Mid(remStr, 1, 1) = "!" Then
            MsgBox("Could not save settings: " & remStr, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        MsgBox("Settings Stored", MsgBoxStyle.Information)
        ' Setup mode was entered from Load, so saving ends the session; capResult was cleared by
        ' Load, so the host receives "close:" with no status unless SaveExitFile ran earlier.
        If lblProcess.Text = "[Setup Mode]" Then
            '' First time in, Close Control
            RaiseEvent CPEvents("close:" & capResult)
        Else
            TabControl1.SelectTab(0)
        End If
    End Sub
    ''' <summary>
    ''' Every exit path comes here: it stops the timer so no further countdown tick fires, and
    ''' passes the status label to the host, e.g. "close:Approved", "close:Declined" or "close:Error
    ''' PreAuthCall".
    ''' </summary>
    Sub SaveExitFile()
        Try
            Timer1.Enabled = False
            capResult = lblStatus.Text
            RaiseEvent CPEvents("close:" & capResult)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Height = reducedHeight  ' slimmed down
        RaiseEvent CPEvents("resize")
        '' Initial Setup  ----------------------------------------------------
        lblCustCode.Text = "...."
        lblCustName.Text = "...."
        lblCustID.Text = "...."
        lblAmount.Text = "$ - "
        picDelete.Visible = False
        picTick.Visible = False
        lblStatus.Text = "Processing.."
        pnlCntDown.Visible = False
        btnCancel.Enabled = False

        dbLcn = ""
        isSplitDB = False
        ServerIP = ""
        RefCode = ""
        wsCallType = 0

        lblTest.Visible = False
        lblTest2.Visible = False
        TabPage1.BackColor = Color.FromArgb(255, 255, 128)

        Application.DoEvents()


        '------------------ CAP WEB SERVICES ---------------------------------------
        '' STEP1: LOAD LINK CONFIG FROM FILE 
        lblCustCode.Text = "...."
        lblCustName.Text = "...."
        lblCustID.Text = "...."
        lblAmount.Text = "$ - "
        lblAltSuppID.Text = ""
        Application.DoEvents()
        txtWSUrl.Clear()
        txtCapSuppID.Clear()
        suppID = ""
        capResult = ""
        webcallStarted = False
        capURL = ""
        alternateSuppID = ""
        readyToWebCall = False
        blnStandAloneTesting = False
        ' Expected layout: part 1 db location, 2 split-DB flag, 3 server, 4 reference number, 5
        ' call type, 6 mode text, optional 7 alternate supplier ID; part 0 is not read. For
        ' "a~db~True~srv~IE1001~1~live~ALT", wsCallType is 1 and alternateSuppID is "ALT".
        Dim sparams() = parentParams.Split("~")
        If sparams.Length >= 7 Then
            dbLcn = xTrim(sparams(1))
            ' The text is converted to Boolean implicitly, so this part must be Boolean text such
            ' as True or False.
            isSplitDB = xTrim(sparams(2))
            ServerIP = xTrim(sparams(3))  'f(FT_Srv)
            RefCode = xTrim(sparams(4))   'InvNo/OrderNo
            wsCallType = xTrim(sparams(5))
            Dim remStr = xTrim(sparams(6))
            If sparams.Length > 7 Then alternateSuppID = xTrim(sparams(7))
            'Test
            If LCase(remStr) = "test system" Then
                blnStandAloneTesting = True
                suppID = "SUPPLIER_ID"
                capURL = "https://weldarenviaws-test.example/weldarenviaws.asmx"
                TabPage1.BackColor = Color.DarkOrange
                txtResp.BackColor = Color.DarkOrange
                lblTest.Visible = True
                lblTest2.Visible = True
                Application.DoEvents()
                If wsCallType = 99 Then
                    '' Special Setup
                    btnCancel.Enabled = True
                    select2ndTab()
                Else
                    ' A short interval lets Load finish and the form appear before the first tick
                    ' starts the blocking web call.
                    Timer1.Interval = 200   '' Loop it quickly for linear reading code
                    Timer1.Enabled = True '' START!!
                End If
            ElseIf LoadConfig() Then
                If wsCallType = 99 Then
                    '' Special Setup
                    btnCancel.Enabled = True
                    select2ndTab()
                Else
                    Timer1.Interval = 200
                    Timer1.Enabled = True '' START!!
                End If
            Else  '' something wrong
                ' Same setup tab as call type 99, but reached because the config could not be
                ' read.
                select2ndTab()
                MsgBox("Enter both, Web Address and CAP SupplierID...", MsgBoxStyle.Exclamation)
            End If
        Else
            ' Fewer than seven parts ends the session at once, reporting "close:" with the
            ' Processing.. status.
            MsgBox("Not enough info..." & vbCrLf & "Program closing...", MsgBoxStyle.Exclamation)
            SaveExitFile()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' One timer, two roles: the first tick starts the web call synchronously, and later ticks run
    ''' the countdown. When approval comes during that first tick, displayMsg sets cnt to 4 and the
    ''' check below immediately makes it 3, so ticks at 2, 1 and 0 follow and the control closes
    ''' about three seconds later.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If webcallStarted = False Then
            Timer1.Enabled = False  '' Don't run again
            webcallStarted = True
            cws.Url = xTrim(capURL)
            If wsCallType = 0 Then
                PreAuthCall() '' Start the Web call
            ElseIf wsCallType = 1 Then
                AuthRequestCall() '' Start the Web call
            End If
        End If


        If lblStatus.Text = "Approved" Then    '' leave it on cntDown if declined
            cnt = cnt - 1
            If cnt < 0 Then cnt = 0
            lblCntDown.Text = cnt
            Application.DoEvents()
            If cnt <= 0 Then
                ' The countdown only exits while the first tab is showing; on the setup tab cnt
                ' stays at 0 and the next tick after returning closes.
                If TabControl1.SelectedIndex = 0 Then
                    SaveExitFile() '' Terminate sub and EXIT
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' RefCode is used as a customer code here; the customer's ID becomes MemberID in an AuthRes
    ''' request with document number "17" and amount 1, and the service's result and remark go to
    ''' displayMsg.
    ''' </summary>
    Sub PreAuthCall()
        Cursor = Cursors.WaitCursor
        Try
            lblProcess.Text = "Pre-Authorisation"
            lblCustCode.Text = RefCode
            lblCustName.Text = "...."
            lblCustID.Text = "...."
            lblAmount.Text = "...."
            If xTrim(alternateSuppID) > "" Then lblAltSuppID.Text = "ID: " & xTrim(alternateSuppID)
            Application.DoEvents()
            If getCustomerInfo(lblCustCode.Text) = False Then
                MsgBox("Customer Not found...", MsgBoxStyle.Exclamation)
                SaveExitFile() '' Terminate sub and EXIT
                Exit Sub
            End If

            Dim R As DataRow
            ' Row 0 exists because getCustomerInfo returns True only when the Customer query
            ' returned rows.
            R = dsCust.Tables(0).Rows(0)
            lblCustName.Text = StrConv(xTrim(R("Name")), VbStrConv.ProperCase)   '' Use proper case
            lblCustID.Text = xTrim(R("ID"))

            Application.DoEvents()
            Const docID As String = "17"
            Dim arr(3) As String
            arr(0) = xTrim(suppID)
            If xTrim(alternateSuppID) > "" Then
                arr(0) = xTrim(alternateSuppID)
            End If
            arr(1) = xTrim(lblCustID.Text)
            arr(2) = docID
            arr(3) = 1  '' if Zero testing. WS chokes up

            Dim ErrRemark As String = ""
            Dim paramStr As String = "<AuthRes>"
            paramStr = paramStr & "<SupplierID>" & arr(0) & "</SupplierID>"
            paramStr = paramStr & "<MemberID>" & arr(1) & "</MemberID>"
            paramStr = paramStr & "<BSDocNum >" & arr(2) & "</BSDocNum>"
            paramStr = paramStr & "<AuthAmt>" & arr(3) & "</AuthAmt>"
            paramStr = paramStr & "</AuthRes>"


            displayMsg(cws.PreAuth(paramStr, blnStandAloneTesting, ErrRemark), ErrRemark)

        Catch ex As Exception
            ' Any failure in the lookup or call ends the session with this status; the cursor
            ' reset after the Try still runs.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            lblStatus.Text = "Error PreAuthCall"
            SaveExitFile() '' Terminate sub and EXIT
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Loads the transaction rows for RefCode and sends an AuthReq. A total of -45.5 gives document
    ''' type 18 and amount 45.5; a RefCode of "ie12" becomes "IE12" and then document number "12",
    ''' since every "IE" is removed.
    ''' </summary>
    Sub AuthRequestCall()
        Cursor = Cursors.WaitCursor
        Dim RetCode As Integer = 0
        Dim ErrRemark As String = ""
        Dim ds As New DataSet
        Try
            lblProcess.Text = "Authorisation Request"
            Application.DoEvents()
            ds = getInvData(RefCode)
            ' "!Nothing to send.." means no row with a non-zero total, which is treated as
            ' approved; other "!" names are shown and end the session with the status unchanged.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                If InStr(ds.DataSetName, "!Nothing to send..", CompareMethod.Text) > 0 Then
                    lblStatus.Text = "Approved"
                Else
                    MsgBox(ds.DataSetName, MsgBoxStyle.Exclamation)
                End If
                SaveExitFile() '' Terminate sub and EXIT
                Exit Sub
            End If
            Dim R As DataRow
            R = ds.Tables(0).Rows(0)
            lblCustCode.Text = xTrim(R("CustCode"))
            lblCustName.Text = xTrim(R("Name"))
            lblCustID.Text = xTrim(R("c.ID"))
            ' "0.#0" keeps at least one integer digit and two decimals, so 12.5 shows as 12.50.
            lblAmount.Text = "$ " & Format(Val(R("Total") & ""), "0.#0")
            ' A supplier ID stored against the transaction's area overrides the one from the
            ' parameters.
            If xTrim(R("weldarenid")) > "" Then
                alternateSuppID = xTrim(R("weldarenid"))
                lblAltSuppID.Text = "ID: " & xTrim(alternateSuppID)
            End If
            Application.DoEvents()
            Const docID As String = "17"
            Dim arr(3) As String
            arr(0) = xTrim(suppID)
            If xTrim(alternateSuppID) > "" Then
                arr(0) = xTrim(alternateSuppID)
            End If
            arr(1) = xTrim(lblCustID.Text)
            arr(2) = Replace(UCase(RefCode), "IE", "")  '' INV/CN
            arr(3) = Val(R("Total") & "")

            Dim docType As String = "17"  '' 17 Invoice, 18 CreditNote
            Dim AuthAmt As Double = Val(R("Total") & "")
            If Val(AuthAmt) < 0 Then
                docType = "18"  '' 17 Invoice, 18 CreditNote
                ' Assigning the Replace result back converts the Double to text without its minus
                ' sign and back, giving the absolute value.
                AuthAmt = Replace(AuthAmt, "-", "")
            End If


            Dim paramStr As String = "<AuthReq RefID='" & arr(2) & "'>"
            paramStr = paramStr & "<SupplierID>" & arr(0) & "</SupplierID>"
            paramStr = paramStr & "<MemberID>" & arr(1) & "</MemberID>"
            paramStr = paramStr & "<BSDocNum Type='" & docType & "'>" & arr(2) & "</BSDocNum>"
            paramStr = paramStr & "<AuthAmt>" & AuthAmt & "</AuthAmt>"
            paramStr = paramStr & "</AuthReq>"

            RetCode = cws.AuthRequest(paramStr, blnStandAloneTesting, ErrRemark)

        Catch ex As Exception
            ' getInvData throws when the query layer reports "!", so that error lands here and
            ' RetCode stays 0, taking the decline path below.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

        If RetCode > 0 Then  '' Authorisation has taken place...SEND data\doc
            Dim arr As String = ErrRemark.Split("<")(1)
            ' The auth text runs from "Global=" up to just before "</AuthCode"; for a remark
            ' containing "<AuthCode>Global=ABC</AuthCode>" the next line leaves "Global=ABC".
            arr = Mid(ErrRemark, InStr(ErrRemark, "Global=", CompareMethod.Text), InStr(ErrRemark, "</AuthCode", CompareMethod.Text))
            arr = Mid(arr, 1, InStr(arr, "</AuthCode", CompareMethod.Text) - 1)
            ' UID identifies the header record to update; 0, from a missing or non-numeric value,
            ' stops here without posting the document or closing, leaving the status as it was.
            Dim posNo As Integer = Val(ds.Tables(0).Rows(0)("UID") & "")   ' TransPOSNumber to save auth code to

            ' The auth text goes to the host as "WeldaRenAuth=..." in place of "Global=...".
            Dim sStr As String = arr.Replace("Global", "WeldaRenAuth")
            If posNo = 0 Then
                MsgBox("!Header Trans UID not valid...", MsgBoxStyle.Exclamation)
                Cursor = Cursors.Default
                Exit Sub
            End If

            Dim remStr As String = ""
            ' Pairs UID with posNo and _JobDescription with the auth text in the request for
            ' UpdatePbsDataDX.
            Dim fullCallStr As String = "UID~_JobDescription~|" & posNo & "~_" & sStr
            Dim fle As String = "PBS.mdb"
            ' Split databases keep transactions in PBO.mdb, matching the pbo. prefix used in
            ' getInvData.
            If isSplitDB Then fle = "PBO.mdb"
            remStr = NetObj.UpdatePbsDataDX(fullCallStr, "PBSTRANS", dbLcn, fle, ServerIP, False, "")
            ' If storing the auth text fails, the document is not posted and the control stays
            ' open.
            If Mid(remStr, 1, 1) = "!" Then
                MsgBox(remStr, MsgBoxStyle.Exclamation)
            Else
                PostDocCall(ds) '' Start the Web call
            End If
        Else
            ' The decline shows the eleventh "<"-separated piece of the remark when there are more
            ' than ten pieces, otherwise the whole remark.
            displayMsg(False, If(ErrRemark.Split("<").Length > 10, ErrRemark.Split("<")(10), ErrRemark))
            lblStatus.Text = "Error AuthRequestCall"
            SaveExitFile() '' Terminate sub and EXIT
        End If
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Header fields come from row 0 and one Line element is written per row in ds, so every stock
    ''' line is sent; a non-negative total builds an invoice, a negative one a credit note with
    ''' every amount made positive. A zero total cannot arrive, because getInvData filters it out.
    ''' </summary>
    Sub PostDocCall(ByVal ds As DataSet)
        Dim R As DataRow
        R = ds.Tables(0).Rows(0)
        Const docID As String = "17"
        Dim arr(3) As String
        arr(0) = xTrim(suppID)
        If xTrim(alternateSuppID) > "" Then
            arr(0) = xTrim(alternateSuppID)
        End If
        arr(1) = xTrim(lblCustID.Text)
        arr(2) = Replace(UCase(RefCode), "IE", "")  '' INV/CN
        arr(3) = Val(R("Total") & "")

        Dim paramStr As String = ""
        Dim Auth As Boolean  '' My true/false replacement
        If Val(R("Total") & "") >= 0 Then
            '' INVOICE
            lblProcess.Text = "Sending Invoice"
            Application.DoEvents()
            paramStr = "<Invs>"
            paramStr = paramStr & "<Inv>"
            paramStr = paramStr & "<InvID>" & arr(2) & "</InvID>"
            paramStr = paramStr & "<BSID>" & remChr(xTrim(R("CustCode"))) & "</BSID>"
            paramStr = paramStr & "<B2BAccID>" & xTrim(R("c.ID")) & "</B2BAccID>"
            paramStr = paramStr & "<TransRefNum>" & arr(2) & "</TransRefNum>"
            paramStr = paramStr & "<TransAmt>" & Val(R("Total") & "") & "</TransAmt>"
            paramStr = paramStr & "<SupplierID>" & arr(0) & "</SupplierID>"
            paramStr = paramStr & "<Date>" & Format(CDate((R("DueDate"))), "dd/MMM/yyyy") & "</Date>"
            paramStr = paramStr & "<StaffID>" & xTrim(R("Salesman")) & "</StaffID>"

            Dim tax As Double = 0
            Dim price As Double = Val(R("Freight") & "")
            ' GST is 10% of GST-exclusive freight (GSTin='N'): freight 20 gives tax 2.00 after
            ' formatting.
            tax = (price * 1.1) - price
            paramStr = paramStr & "<FreightAmt GSTin='N'>" & Format(price, "0.#0") & "</FreightAmt>"
            paramStr = paramStr & "<FreightTax>" & Format(tax, "0.#0") & "</FreightTax>"
            paramStr = paramStr & "<PONum>" & remChr(xTrim(R("OrderNo"))) & "</PONum>"
            Dim j As Integer
            For j = 0 To ds.Tables(0).Rows.Count - 1
                Dim r1 As DataRow = ds.Tables(0).Rows(j)
                ' A part with no characters left after fnCompressPart is renamed "MSG"; this
                ' changes the row in ds itself. A transaction with no stock lines still has one
                ' joined row, whose empty part becomes "MSG".
                If fnCompressPart(Trim(r1("Part") & "")) = "" Then
                    r1("Part") = "MSG"
                End If
                paramStr = paramStr & "<Line>"
                paramStr = paramStr & "<BSPID>" & remChr(r1("Part") & "") & "</BSPID>"
                paramStr = paramStr & "<Qty>" & r1("Supp") & "</Qty>"
                paramStr = paramStr & "<LDesc>" & remChr(r1("Desc") & "") & "</LDesc>"
                ' The line total is quantity times the tax-inclusive unit price, sent with
                ' GSTin='Y': 3 × 11.5 gives 34.50.
                Dim SellPrice As Double = Val(Val(r1("Supp") & "") * Val(r1("TaxPrice") & "") & "")
                paramStr = paramStr & "<TSellP GSTin='Y'>" & Format(SellPrice, "0.#0") & "</TSellP>"
                paramStr = paramStr & "</Line>"
            Next
            paramStr = paramStr & "</Inv>"
            paramStr = paramStr & "</Invs>"
        Else
            '' CREDIT NOTE
            lblProcess.Text = "Sending Credit Note"
            Application.DoEvents()
            paramStr = "<CNs>"
            paramStr = paramStr & "<CN>"
            paramStr = paramStr & "<CNID>" & arr(2) & "</CNID>"
            paramStr = paramStr & "<BSID>" & remChr(xTrim(R("CustCode"))) & "</BSID>"
            paramStr = paramStr & "<B2BAccID>" & xTrim(R("c.ID")) & "</B2BAccID>"
            paramStr = paramStr & "<TransRefNum>" & arr(2) & "</TransRefNum>"
            Dim total As Double = Val(R("Total") & "")
            total = Replace(total, "-", "")
            paramStr = paramStr & "<TransAmt>" & total & "</TransAmt>"
            paramStr = paramStr & "<SupplierID>" & arr(0) & "</SupplierID>"
            paramStr = paramStr & "<Date>" & Format(CDate(R("DueDate")), "dd/MMM/yyyy") & "</Date>"
            paramStr = paramStr & "<StaffID>" & xTrim(R("Salesman")) & "</StaffID>"

            Dim price As Double = Val(R("Freight") & "")
            ' Tax is worked out before the signs are stripped, so freight -20 gives tax -2, and
            ' both are then sent as 20.00 and 2.00.
            Dim tax As Double = (price * 1.1) - price
            price = Replace(price, "-", "")
            tax = Replace(tax, "-", "")

            paramStr = paramStr & "<FreightAmt GSTin='N'>" & Format(price, "0.#0") & "</FreightAmt>"
            paramStr = paramStr & "<FreightTax>" & Format(tax, "0.#0") & "</FreightTax>"
            Dim j As Integer
            For j = 0 To ds.Tables(0).Rows.Count - 1
                Dim r1 As DataRow = ds.Tables(0).Rows(j)
                If fnCompressPart(Trim(r1("Part") & "")) = "" Then
                    r1("Part") = "MSG"
                End If
                paramStr = paramStr & "<Line>"
                paramStr = paramStr & "<BSPID>" & remChr(r1("Part") & "") & "</BSPID>"
                Dim QTY As Double = Val(r1("Supp") & "")
                QTY = Replace(QTY, "-", "")
                paramStr = paramStr & "<Qty>" & QTY & "</Qty>"
                paramStr = paramStr & "<LDesc>" & remChr(r1("Desc") & "") & "</LDesc>"
                Dim SellPrice As Double = Val(QTY * Val(r1("TaxPrice") & "") & "")
                SellPrice = Replace(SellPrice, "-", "")
                paramStr = paramStr & "<TSellP GSTin='Y'>" & Format(SellPrice, "0.#0") & "</TSellP>"
                paramStr = paramStr & "</Line>"
            Next
            paramStr = paramStr & "</CN>"
            paramStr = paramStr & "</CNs>"

        End If

        Dim ErrRemark As String
        Try
            ErrRemark = cws.PostDoc(paramStr, blnStandAloneTesting)
        Catch ex As Exception
            ErrRemark = ex.Message
        End Try

        Auth = False
        ' A reply starting with "1" means accepted. The whole reply, or the failed call's
        ' message, is shown either way.
        If Mid(ErrRemark, 1, 1) = "1" Then
            Auth = True
        End If
        displayMsg(Auth, ErrRemark)

        '' FINISH
    End Sub


    ''' <summary>
    ''' Joins the transaction header with its stock lines, the area's weldarenid and the customer's
    ''' ID, keeping only rows with a non-zero total. Both p.ID and c.id are selected, and callers
    ''' read the customer one as "c.ID". Failure comes back as a DataSetName starting with "!",
    ''' except that a "!" from the query layer is thrown.
    ''' </summary>
    Function getInvData(ByVal InvNo As String) As DataSet

        '' Get Part info from Customer
        Dim ds As New DataSet
        Dim fullCallStr As String = ""

        fullCallStr = "Select p.UID, p.ID, p.Custcode, p.total, p.duedate, p.salesman, p.freight, p.orderno, p.name, p.area, "
        fullCallStr = fullCallStr & "c.id, s.part, s.desc, s.supp, s.taxprice, csgnarea.weldarenid "  'Combine trans and Stktrans
        If isSplitDB Then
            fullCallStr = fullCallStr & "from (((pbo.pbstrans as p left join pbo.stktrans as s on p.id = s.id) "
        Else
            fullCallStr = fullCallStr & "from (((pbstrans as p left join stktrans as s on p.id = s.id) "
        End If
        ' The area and customer tables are always read through the pbs. prefix, split database or
        ' not.
        fullCallStr = fullCallStr & "left join pbs.csgnarea on p.area = csgnarea.area) "
        fullCallStr = fullCallStr & "left join pbs.customer as c on p.custcode = c.custcode) "

        ' Single quotes in the number are doubled so the value stays inside the SQL string
        ' literal.
        fullCallStr = fullCallStr & "where p.id = '" & Replace(InvNo & "", "'", "''") & "' and p.total <> 0"
        ds = NetObj.GetPBSDataDS(fullCallStr, dbLcn, "Pbs.mdb", 0, True, ServerIP, "", False, "")
        If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds
            Else
                ds.DataSetName = "!Nothing to send.. (" & InvNo & ")"
            End If
        Else
            ds.DataSetName = "!Error connecting to database (pbstrans)"
        End If
        Return ds

    End Function

    Sub getInfoTbls()  'not used

    End Sub

    ''' <summary>
    ''' Fills the dsCust field that PreAuthCall reads on True. The not-found and no-table cases show
    ''' their own message, and exceptions are shown and return False.
    ''' </summary>
    Function getCustomerInfo(ByVal CustCode As String) As Boolean
        Try
            '' Get Cust ID from Customer
            Dim fullCallStr As String = ""
            fullCallStr = "Select CustCode, Name, ID from Customer where custcode = '" & Replace(CustCode & "", "'", "''") & "'"
            dsCust = NetObj.GetPBSDataDS(fullCallStr, dbLcn, "Pbs.mdb", 1, False, ServerIP, "", False, "")
            If dsCust.Tables.Count > 0 Then
                '' Good
                If dsCust.Tables(0).Rows.Count > 0 Then
                    Return True  '' Cust Found
                Else
                    MsgBox("Customer not found (" & UCase(CustCode) & ")", MsgBoxStyle.Exclamation)
                End If
            Else
                MsgBox("Error connecting to database...(Customer)", MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Approval starts a one-second countdown and shows the tick. A decline starts no timer, so the
    ''' control stays open at full height with the response until Close or Escape is used. Either
    ''' way the button becomes "Close".
    ''' </summary>
    Sub displayMsg(ByVal AuthorisedYN As Boolean, ByVal respMsg As String)
        Timer1.Enabled = False  '' No need
        btnCancel.Text = "Close"
        btnCancel.Enabled = True

        Me.Height = reducedHeight  ' slimmed down
        txtResp.Clear()
        If AuthorisedYN Then
            '' Show message and close down after x secs
            cnt = 4   '' count down from 5 seconds...should take at least one! more..
            Timer1.Interval = 1000 '' 1 second
            Timer1.Enabled = True
            pnlCntDown.Visible = True
            lblStatus.Text = "Approved"
            picTick.Visible = True
            picDelete.Visible = False

        Else
            lblStatus.Text = "Declined"
            picTick.Visible = False
            picDelete.Visible = True
            txtResp.Visible = True
            txtResp.Text = respMsg
            Me.Height = fullHeight  ' show everything

        End If
        RaiseEvent CPEvents("resize")
        Application.DoEvents()
        btnCancel.Focus()

    End Sub
    ''' <summary>
    ''' Escapes text placed inside XML elements; "&amp;" is replaced first so the entities added for
    ''' "&lt;" and "&gt;" are not escaped again. "A&amp;B&lt;1&gt;" becomes
    ''' "A&amp;amp;B&amp;lt;1&amp;gt;".
    ''' </summary>
    Function remChr(ByVal s As String) As String
        '' Apostrophe (') is okay
        '' /, \?%()*&<>@$^, etc.
        s = xTrim(s)
        If s = "" Then Return s
        s = s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        Return s
    End Function
    ''' <summary>
    ''' Appending "" turns Nothing or DBNull into an empty string before trimming, which is why
    ''' column values can be passed straight in.
    ''' </summary>
    Function xTrim(ByVal s) As String
        s = Trim(s & "")
        Return s
    End Function
    Private Sub btnStore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStore.Click
        StoreConfig()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        SaveExitFile()  '' Terminate
    End Sub
    Private Sub btnCancel_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles btnCancel.KeyDown
        ' Escape on the Close button ends the session the same way as clicking it.
        If e.KeyCode = Keys.Escape Then
            SaveExitFile()
        End If
    End Sub
    Private Sub TabControl1_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles TabControl1.Selected
        If TabControl1.SelectedIndex = 0 Then
            ' A declined result keeps full height so the response text stays visible.
            If lblStatus.Text <> "Declined" Then
                Me.Height = reducedHeight  '' slimmed down
            End If
        Else
            Me.Height = fullHeight
        End If
        RaiseEvent CPEvents("resize")
    End Sub

    ''' <summary>
    ''' Keeps each uppercased character that compares between "0" and "Z"; in this class it is only
    ''' used to test whether a part has any such characters.
    ''' </summary>
    Public Function fnCompressPart(ByVal FullPart As String) As String  ' Compress Part for matching
        Dim ch As String = ""
        Dim retStr As String = ""
        Dim i As Integer = 0
        For i = 1 To Len(FullPart)
            ch = UCase(Mid(FullPart, i, 1))
            If ch >= "0" And ch <= "Z" Then '---- All Chrs 0 to Z except ":;<=>?@[\]^_`"
                retStr = retStr & ch
            End If
        Next i
        Return retStr
    End Function
End Class
