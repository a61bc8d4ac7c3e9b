' Runs a new-period job from a form. Once the user has picked a backup month and typed the
' confirmation word, it locks the database and runs up to four statistics sections one after
' another on worker threads through one shared GenStatsAsync. It unlocks the database when the
' sections finish, are cancelled or fail. Each call goes straight to share_dbLocation when
' share_serverIP is empty, and is otherwise sent as a request string to that server. A returned
' string or dataset name starting with "!" is treated as an error, and worker progress arrives as
' colon-separated status events that drive the bars and start the next ticked section.
Imports PeachOnlineServer.PeachOnlineServer

Public Class NewPeriod
    Private pol As New PeachOnlineServer.PeachOnlineServer
    ''' <summary>
    ''' Declared WithEvents so DataCallResult can handle GenStatsEvent; the same instance is
    ''' reconfigured and reused for every section.
    ''' </summary>
    Private WithEvents asyncGS As New GenStatsAsync
    Private cancelProcess As Boolean = False
    ''' <summary>
    ''' Holds the worker for the section now running; btnCancel_Click checks it to see whether the
    ''' worker is still alive.
    ''' </summary>
    Private tProcess As Threading.Thread
    Private result As String = ""
    ''' <summary>
    ''' Filled from the info row's csgnyn column in GetInfoData and handed to the worker before each
    ''' section starts.
    ''' </summary>
    Private CsgnYN As Boolean = False
    ''' <summary>
    ''' Never changed in this form, so every section runs with newPeriod set to True.
    ''' </summary>
    Private runNewPeriod As Boolean = True
    Private tt As New ToolTip

    Public Event CPEvents(ByVal Status As String)

    ''' <summary>
    ''' Lets code outside the form pass a status string to whatever handles CPEvents.
    ''' </summary>
    Public Sub CallParentForm(ByVal s As String)
        RaiseEvent CPEvents(s)
    End Sub

    Private Sub NewPeriod_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Index 0 is the "(Select)" placeholder, so each month's index equals its month number,
        ' from 1 for January to 12 for December.
        cmbBackupFolder.Items.Add("(Select)")
        cmbBackupFolder.Items.Add("January")
        cmbBackupFolder.Items.Add("February")
        cmbBackupFolder.Items.Add("March")
        cmbBackupFolder.Items.Add("April")
        cmbBackupFolder.Items.Add("May")
        cmbBackupFolder.Items.Add("June")
        cmbBackupFolder.Items.Add("July")
        cmbBackupFolder.Items.Add("August")
        cmbBackupFolder.Items.Add("September")
        cmbBackupFolder.Items.Add("October")
        cmbBackupFolder.Items.Add("November")
        cmbBackupFolder.Items.Add("December")
        cmbBackupFolder.SelectedIndex = 0
    End Sub

    Private Sub GenerateStats_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The info load is put off until the first tick, 300 ms later, rather than run inside
        ' Load.
        Timer1.Interval = 300
        Timer1.Enabled = True

        lblStart.Text = ""
        lblFinish.Text = ""

    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Turning the timer off first makes it fire only once.
        Timer1.Enabled = False

        GetInfoData()

    End Sub

    Private Sub GetInfoData()

        Try

            Dim ds As DataSet = New DataSet
            Dim sql As String
            Dim rslt As String

            sql = "select pbsdate, csgnyn from info"
            If share_serverIP = "" Then
                ds = pol.GetPBSData(sql, "info", share_dbLocation)
            Else
                ' An "&" in the SQL would split the f=...&sql=... request string built next, so it
                ' is swapped for "^"; "<" is swapped for "`" in the same way.
                sql = sql.Replace("&", "^")
                sql = sql.Replace("<", "`")
                rslt = "f=getpbsdatadx&sql=" & sql & "&lcn=" & share_dbLocation & "&db=pbs.mdb"

                ds = pol.getServerData(share_serverIP, rslt)
            End If

            ' Errors come back as a dataset whose name starts with "!" rather than as an
            ' exception, so one is raised here to reach the message box.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If

            lblPbsDate.Text = Trim(ds.Tables(0).Rows(0)("pbsdate") & "")
            CsgnYN = Trim(ds.Tables(0).Rows(0)("csgnyn") & "")
            Dim i As Integer = 0
            ' Takes the second slash-separated part of pbsdate as the month number; a value of 3
            ' in that position selects index 3, "March".
            i = lblPbsDate.Text.Split("/")(1)
            cmbBackupFolder.SelectedIndex = i

            txtPwd.Focus()
            txtPwd.SelectAll()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' Index 0 means no month has been chosen, so the drop-down is opened instead of starting.
        If cmbBackupFolder.SelectedIndex < 1 Then
            cmbBackupFolder.DroppedDown = True
            Return
        End If

        ' The check trims the text and ignores case, so "  NewPeriod " also passes.
        If LCase(Trim(txtPwd.Text)) <> "newperiod" Then
            tt.Show("Enter NEWPERIOD first...", txtPwd, 3000)
            txtPwd.Focus()
            txtPwd.SelectAll()
            Return
        End If

        Dim result As MsgBoxResult = MsgBox("Run New Period? (The system will be locked to other users while process runs.)", MsgBoxStyle.YesNo, "Confirm...")
        If result = MsgBoxResult.Yes Then
            generateStats()
        End If

    End Sub
    Private Sub generateStats()
        lblStart.Text = ""
        lblFinish.Text = ""
        ' These controls stay disabled until runNextProcess runs out of sections or DataCallResult
        ' handles a cancel or an error.
        btnStart.Enabled = False
        btnCancel.Enabled = True
        prgCustomerStatistics.Value = 0
        prgSupplierStatistics.Value = 0
        prgProductStatistics.Value = 0
        prgOrderStatistics.Value = 0

        prgCustomerStatistics.Enabled = True
        prgSupplierStatistics.Enabled = True
        prgProductStatistics.Enabled = True
        prgOrderStatistics.Enabled = True
        lblStatus.Text = ""
        cmbBackupFolder.Enabled = False
        txtPwd.Enabled = False

        If share_serverIP = "" Then
            ' Takes a LOCKREAD lock with the reason "NewPeriod" and a 300-second argument before
            ' any section starts.
            result = pol.LockDatabase(share_dbLocation, "LOCKREAD", "NewPeriod", 300)
        Else
            Dim sql As String = "f=lockdatabase&lcn=" & share_dbLocation & "&status=LOCKREAD&reason=NewPeriod&seconds=300"
            result = pol.getServerDataDX(share_serverIP, sql)
        End If

        ' If the lock fails, no section runs and only the two buttons are restored.
        If Mid(result, 1, 1) = "!" Then
            MsgBox(result, MsgBoxStyle.Exclamation)
            btnStart.Enabled = True
            btnCancel.Enabled = False
        Else
            lblStart.Text = Now.ToShortTimeString
            runNextProcess()
        End If

    End Sub

    ''' <summary>
    ''' Starts the first section still ticked on its own thread; each section's "completed" clears
    ''' its box and calls this again. With none left, the lock taken in generateStats is released.
    ''' </summary>
    Private Sub runNextProcess()
        ' Settings are copied onto the shared worker object again before every section, and
        ' cancelProcess is cleared because a previous cancel may have set it.
        asyncGS.dbLocation = share_dbLocation
        asyncGS.serverIP = share_serverIP
        asyncGS.newPeriod = runNewPeriod
        asyncGS.csgnYN = CsgnYN
        asyncGS.cancelProcess = False
        ' Sections always start in the order customer, supplier, product, order, since finished
        ' ones have their boxes cleared.
        If chkCustomerStatistics.Checked Then
            tProcess = New Threading.Thread(AddressOf asyncGS.generateCustomerStatistics)
        ElseIf chkSupplierStatistics.Checked Then
            tProcess = New Threading.Thread(AddressOf asyncGS.generateSupplierStatistics)
        ElseIf chkProductStatistics.Checked Then
            tProcess = New Threading.Thread(AddressOf asyncGS.generateProductStatistics)
        ElseIf chkOrderStatistics.Checked Then
            tProcess = New Threading.Thread(AddressOf asyncGS.generateOrderStatistics)
        Else
            If share_serverIP = "" Then
                result = pol.UnLockDatabase(share_dbLocation)
            Else
                result = pol.getServerDataDX(share_serverIP, "f=unlockdatabase&lcn=" & share_dbLocation)
            End If
            If Mid(result, 1, 1) = "!" Then MsgBox(result, MsgBoxStyle.Exclamation)
            lblFinish.Text = Now.ToShortTimeString
            lblStatus.Text = "Completed..."
            btnStart.Enabled = True
            btnCancel.Enabled = False
            share_processIsRunning = False
            cmbBackupFolder.Enabled = True
            txtPwd.Enabled = True
            Return
        End If
        ' Set while a worker runs and cleared again on completion, cancel or error.
        share_processIsRunning = True
        ' The worker thread runs under the en-AU culture, whatever the UI thread's culture is.
        tProcess.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        tProcess.Start()
    End Sub

    Private Sub DataCallResult(ByVal status As String) Handles asyncGS.GenStatsEvent
        If Me.InvokeRequired Then
            ' GenStatsEvent is raised on the worker thread, so the call is re-queued onto the UI
            ' thread before any control is touched.
            Me.BeginInvoke(New Action(Of String)(AddressOf DataCallResult), status)
            Return
        End If

        ' Status strings look like "action:property:value", for example
        ' "customerstatistics:maximum:250"; anything with fewer than three parts is ignored.
        If status.Split(":").Length > 2 Then

            Dim act As String = LCase(status.Split(":")(0))
            Dim v As String = LCase(status.Split(":")(1))
            Dim vKey As String = status.Split(":")(2)
            Dim vInt As Integer = Val(status.Split(":")(2))


            ' Cancel and error are recognised by the second part alone, whichever section sent
            ' them, and both release the database lock.
            If v = "cancel" Then
                Dim sql As String = "f=unlockdatabase&lcn=" & share_dbLocation
                If share_serverIP = "" Then result = pol.UnLockDatabase(share_dbLocation) Else result = pol.getServerDataDX(share_serverIP, sql)
                If Mid(result, 1, 1) = "!" Then
                    MsgBox(result, MsgBoxStyle.Exclamation)
                End If
                lblStatus.Text = "Process Cancelled..."
                btnStart.Enabled = True
                btnCancel.Enabled = False
                share_processIsRunning = False
                cmbBackupFolder.Enabled = True
                txtPwd.Enabled = True
                Return
            ElseIf v = "error" Then
                Dim sql As String = "f=unlockdatabase&lcn=" & share_dbLocation
                If share_serverIP = "" Then result = pol.UnLockDatabase(share_dbLocation) Else result = pol.getServerDataDX(share_serverIP, sql)
                If Mid(result, 1, 1) = "!" Then
                    MsgBox(result, MsgBoxStyle.Exclamation)
                End If
                ' The third part carries the error text shown to the user.
                lblStatus.Text = "Error  ..." & vKey
                btnStart.Enabled = True
                btnCancel.Enabled = False
                share_processIsRunning = False
                cmbBackupFolder.Enabled = True
                txtPwd.Enabled = True

                Return
            End If

            ' Balances and statistics share one bar per area; only the later step's "completed"
            ' clears the box and moves on to the next section.
            If act = "customerbalances" Then
                showProgress(prgCustomerStatistics, v, vInt)
                lblStatus.Text = "Generate Customer Balances: " & prgCustomerStatistics.Value & " of " & prgCustomerStatistics.Maximum

            End If

            If act = "customerstatistics" Then
                showProgress(prgCustomerStatistics, v, vInt)
                lblStatus.Text = "Generate Customer Statistics: " & prgCustomerStatistics.Value & " of " & prgCustomerStatistics.Maximum

                ' "completed" changes nothing in showProgress; it only advances the chain through
                ' runNextProcess.
                If v = "completed" Then
                    chkCustomerStatistics.Checked = False
                    prgCustomerStatistics.Enabled = False
                    runNextProcess()
                End If
            End If

            If act = "supplierbalances" Then
                showProgress(prgSupplierStatistics, v, vInt)
                lblStatus.Text = "Generate Supplier Balances: " & prgSupplierStatistics.Value & " of " & prgSupplierStatistics.Maximum
            End If

            If act = "supplierstatistics" Then
                showProgress(prgSupplierStatistics, v, vInt)
                lblStatus.Text = "Generate Supplier Statistics: " & prgSupplierStatistics.Value & " of " & prgSupplierStatistics.Maximum

                If v = "completed" Then
                    chkSupplierStatistics.Checked = False
                    prgSupplierStatistics.Enabled = False
                    runNextProcess()

                End If
            End If

            If act = "productstatistics" Then
                showProgress(prgProductStatistics, v, vInt)
                lblStatus.Text = "Generate Product Statistics: " & prgProductStatistics.Value & " of " & prgProductStatistics.Maximum
            End If

            If act = "productareastatistics" Then
                showProgress(prgProductStatistics, v, vInt)
                lblStatus.Text = "Generate Product Area Statistics: " & prgProductStatistics.Value & " of " & prgProductStatistics.Maximum

                If v = "completed" Then
                    chkProductStatistics.Checked = False
                    prgProductStatistics.Enabled = False
                    runNextProcess()
                End If
            End If

            If act = "orderstatistics" Then
                showProgress(prgOrderStatistics, v, vInt)
                lblStatus.Text = "Generate Order Statistics: " & prgOrderStatistics.Value & " of " & prgOrderStatistics.Maximum
            End If

            If act = "orderareastatistics" Then
                showProgress(prgOrderStatistics, v, vInt)
                lblStatus.Text = "Generate Order Area Statistics: " & prgOrderStatistics.Value & " of " & prgOrderStatistics.Maximum

                If v = "completed" Then
                    chkOrderStatistics.Checked = False
                    prgOrderStatistics.Enabled = False
                    runNextProcess()
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Applies one progress message to a bar: "maximum" sets the upper bound, "value" sets the
    ''' position, and "increment" adds to it, so "increment" with 5 moves 10 to 15.
    ''' </summary>
    Private Sub showProgress(ByVal prg As ProgressBar, ByVal statusProperty As String, ByVal statusVal As Integer)
        Dim status As String

        If Mid(statusVal, 1, 1) = "!" Then
            status = ""
        End If

        If statusProperty = "maximum" Then prg.Maximum = statusVal
        If statusProperty = "value" Then prg.Value = statusVal
        If statusProperty = "increment" Then prg.Increment(statusVal)

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Dim result As MsgBoxResult = MsgBox("Cancel Generate Staistics?", MsgBoxStyle.YesNo, "Confirm...")
        If result = MsgBoxResult.Yes Then
            cancelProcess = True
            ' Cancel only flags a worker that is still running; the worker's "cancel" status then
            ' unlocks the database and resets the form in DataCallResult.
            If tProcess.IsAlive Then
                asyncGS.cancelProcess = True
            End If
        End If

    End Sub
    Private Sub txtPwd_TextChanged(sender As Object, e As EventArgs) Handles txtPwd.TextChanged
        ' Typing in the box hides the reminder shown when the confirmation word was wrong.
        tt.Hide(txtPwd)
    End Sub

End Class
