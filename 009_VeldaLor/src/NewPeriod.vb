' Runs a month-end "new period" job from a form. After the user confirms, the database is
' write-locked, then six steps run one after another on worker threads through one shared
' GenStatsAsync instance, and an optional re-index through OptimiseDatabase follows. Each step's
' progress bar doubles as its to-do flag: enabled means still pending, and the step's completion
' event disables the bar and calls runNextProcess again. Worker events report
' "process:property:value" strings that DataCallResult turns into bar and label updates through
' Invoke-based helpers. Replies starting with "!" are treated as errors throughout, and Option
' Compare Text makes the file's = and <> string tests case-insensitive.
Option Compare Text
Imports PBSLib
Imports System.Threading
Imports Tyro.Integ
Imports PeachOnlineServer.NetObj

Public Class NewPeriod
    ''' <summary>
    ''' One instance serves every step; its GenStatsEvent is routed to DataCallResult, and
    ''' runNextProcess resets its settings before each step.
    ''' </summary>
    Private WithEvents asyncGS As New GenStatsAsync
    Dim cancelProcess As Boolean = False
    ''' <summary>
    ''' Holds the most recently started worker, either a statistics step or the local re-index;
    ''' btnCancel checks whether it is still alive.
    ''' </summary>
    Dim tProcess As Thread
    ''' <summary>
    ''' Both defaults are replaced by the hosting code through the properties below; a blank or
    ''' "localhost" serverIP selects the direct local lock and unlock calls instead of server
    ''' requests.
    ''' </summary>
    Dim _dbLocation As String = "c:\pbsvb"
    Dim _serverIP As String = "localhost"
    Dim result As String = ""
    Dim param As String = ""
    Dim backupFolder As String
    Private genStatsCompleted As Boolean = False
    Dim _parentmtoken As String
    ''' <summary>
    ''' Performs the final re-index; its OptimiseDBEvent is routed to ReIndexResult.
    ''' </summary>
    Private WithEvents optDB As New OptimiseDatabase
    ''' <summary>
    ''' Filled by ReIndexDatabase from the server's version reply and passed on to optDB; it stays 0
    ''' when the reply maps to none of 16, 32 or 64.
    ''' </summary>
    Dim dbVersion As Integer

    Private Sub showMessage(ByVal msg As String)
        MsgBox(msg, MsgBoxStyle.OkOnly, "GenStats")

    End Sub


    Public Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property

    Public Property serverIP As String
        Get
            Return _serverIP
        End Get
        Set(value As String)
            _serverIP = value
        End Set
    End Property
    Public Property parentmtoken As String
        Get
            Return _parentmtoken
        End Get
        Set(value As String)
            _parentmtoken = value
        End Set
    End Property

    '********* Threadsafe Delegates to allow progreassbar to be updated correctly
    Public Delegate Sub ChangeTextDelegate(ByVal ctrl As Control, ByVal text As String)
    ''' <summary>
    ''' Each Change* helper re-enters itself through Control.Invoke when called off the UI thread,
    ''' so the update runs on the control's thread and the caller waits until it is done.
    ''' </summary>
    Private Sub ChangeText(ByVal ctrl As Control, ByVal text As String)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeTextDelegate(AddressOf ChangeText), ctrl, text)
        Else
            ctrl.Text = text
        End If
    End Sub
    Public Delegate Sub ChangeButtonImageDelegate(ByVal ctrl As Button, ByVal img As System.Drawing.Image)
    Private Sub ChangeButtonImage(ByVal ctrl As Button, ByVal img As System.Drawing.Image)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeButtonImageDelegate(AddressOf ChangeButtonImage), ctrl, img)
        Else
            ctrl.Image = img
        End If
    End Sub

    Public Delegate Sub ChangeEnabledDelegate(ByVal ctrl As Control, ByVal bool As Boolean)
    Private Sub ChangeEnabled(ByVal ctrl As Control, ByVal bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeEnabledDelegate(AddressOf ChangeEnabled), ctrl, bool)
        Else
            ctrl.Enabled = bool
        End If
    End Sub
    Public Delegate Sub ChangeVisibilityDelegate(ByVal ctrl As Control, ByVal bool As Boolean)
    Private Sub ChangeVisibility(ByVal ctrl As Control, ByVal bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeVisibilityDelegate(AddressOf ChangeVisibility), ctrl, bool)
        Else
            ctrl.Visible = bool
        End If
    End Sub


    Public Delegate Sub ChangeStyleDelegate(ByVal ctrl As Control, ByVal style As ProgressBarStyle)
    ''' <summary>
    ''' The delegate is declared with Control while this method takes a ProgressBar; AddressOf still
    ''' binds it because the bar passed in is always a ProgressBar.
    ''' </summary>
    Private Sub ChangeStyle(ByVal ctrl As ProgressBar, ByVal style As ProgressBarStyle)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeStyleDelegate(AddressOf ChangeStyle), ctrl, style)
        Else
            ctrl.Style = style
        End If
    End Sub
    Public Delegate Sub ChangeValueDelegate(ByVal ctrl As Control, ByVal value As Integer)
    Private Sub ChangeValue(ByVal ctrl As ProgressBar, ByVal value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeValueDelegate(AddressOf ChangeValue), ctrl, value)
        Else
            ctrl.Value = value
        End If
    End Sub

    Public Delegate Sub ChangeIncrementDelegate(ByVal ctrl As Control, ByVal value As Integer)
    Private Sub ChangeIncrement(ByVal ctrl As ProgressBar, ByVal value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeIncrementDelegate(AddressOf ChangeIncrement), ctrl, value)
        Else
            ' Increment adds to the current Value, unlike ChangeValue, which replaces it.
            ctrl.Increment(value)
        End If
    End Sub
    Public Delegate Sub ChangeMaximumDelegate(ByVal ctrl As Control, ByVal value As Integer)
    Private Sub ChangeMaximum(ByVal ctrl As ProgressBar, ByVal value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeMaximumDelegate(AddressOf ChangeMaximum), ctrl, value)
        Else
            ctrl.Maximum = value
        End If
    End Sub

    Public Delegate Sub msgBoxDelegate(ByVal msg As String)
    '********* End Delegates

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click

        ' After a finished run ReIndexResult renames the button to "Close", so the same button
        ' then closes the hosting form instead of starting again.
        If btnStart.Text = "Close" Then
            Me.ParentForm.Close()
            Exit Sub
        End If

        ' The typed confirmation is only demanded for a remote server; on localhost any text, even
        ' none, passes. KeyPress upper-cases what is typed, and LCase keeps the match independent
        ' of that.
        If LCase(txtPassword.Text) <> "newperiod" And serverIP <> "localhost" Then
            MsgBox("Enter NEWPERIOD to confirm...", MsgBoxStyle.Information)
            txtPassword.Focus()
            Exit Sub
        End If
        Dim response As MsgBoxResult = Nothing
        ' Timer1_Tick writes the date as dd/MMM/yyyy with literal slashes, so the first field is
        ' the two-digit day and a label beginning "01" gives Val = 1, which triggers the extra
        ' prompt.
        If InStr(lblPbsDate.Text, "/") > 0 Then
            If Val(lblPbsDate.Text.Split("/")(0)) = 1 Then
                response = MsgBox("The system is already dated the 1st of the Month... " & vbCrLf & vbCrLf & "Are you sure you want to run again...?", MsgBoxStyle.YesNo, "First of Month...")
                If response = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
        End If

        response = MsgBox("Run New Period? (Updating of transactions will be locked while process runs.)", MsgBoxStyle.YesNo, "Confirm...")

        If response = MsgBoxResult.Yes Then
            txtPassword.Enabled = False
            lblStart.Text = Now.ToString("hh:mm:ss tt")
            processNewPeriod()
        End If

    End Sub

    ''' <summary>
    ''' Resets and enables all seven bars so runNextProcess treats every step as pending, takes a
    ''' write lock for up to 600 seconds, then starts the chain. Any failure before the first worker
    ''' starts restores the buttons and offers the manual unlock label.
    ''' </summary>
    Private Sub processNewPeriod()
        Try
            prgCopyDatabase.MarqueeAnimationSpeed = 20
            prgGenerateEOMSummary.MarqueeAnimationSpeed = 20

            btnStart.Enabled = False
            btnCancel.Enabled = True
            prgGenerateEOMSummary.Value = 0
            prgCopyDatabase.Value = 0

            prgCustomerStatistics.Value = 0

            prgSupplierStatistics.Value = 0

            prgProductStatistics.Value = 0

            prgOrderStatistics.Value = 0


            prgReIndexDB.Value = 0

            prgGenerateEOMSummary.Enabled = True
            prgCopyDatabase.Enabled = True
            prgCustomerStatistics.Enabled = True

            prgSupplierStatistics.Enabled = True

            prgProductStatistics.Enabled = True

            prgOrderStatistics.Enabled = True

            prgReIndexDB.Enabled = True

            lblUnlockDB.Enabled = False
            ChangeText(lblStatus, "")


            backupFolder = cmbBackupFolder.Text

            ' The September choice reaches asyncGS as "Septembe"; every other month name passes
            ' through unchanged.
            backupFolder = backupFolder.Replace("September", "Septembe")

            ' Marks the hosting form as busy for the length of the run; every finish, cancel and
            ' error path clears it back to "".
            Me.ParentForm.Tag = "Processing"

            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                ' The local and server branches request the same lock: LOCKWRITE, the reason
                ' "GenStats", and 600 seconds.
                result = LockDatabase(dbLocation, "LOCKWRITE", "GenStats", 600)
            Else
                param = "f=lockdatabase" & "&lcn=" & dbLocation & "&status=LOCKWRITE&reason=GenStats&seconds=" & 600
                result = GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            End If

            ' Both lock paths report failure as text starting with "!", turned into an exception
            ' so the Catch below restores the buttons.
            If Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If

            runNextProcess()


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Me.ParentForm.Tag = ""
            lblUnlockDB.Enabled = True
            btnStart.Enabled = True
            btnCancel.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Starts the first step whose bar is still enabled (EOM summary, copy database, customer, supplier,
    ''' product and order statistics) on its own thread; each step's "completed" disables its bar and
    ''' calls this again. With none left the lock taken in processNewPeriod is released and the
    ''' database is re-indexed (or the run ends when ReIndex is unticked).
    ''' </summary>
    Private Sub runNextProcess()
        ' These settings are rewritten before every step because the one asyncGS instance is
        ' reused. Clearing cancelProcess also discards a cancel requested after the previous
        ' worker had already ended.
        asyncGS.dbLocation = dbLocation
        asyncGS.serverIP = serverIP
        asyncGS.backupFolder = backupFolder
        asyncGS.isNewPeriod = True
        asyncGS.cancelProcess = False
        If prgGenerateEOMSummary.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateEOMSummary)
        ElseIf prgCopyDatabase.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.copyDatabase)
        ElseIf prgCustomerStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateCustomerStatistics)
        ElseIf prgSupplierStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateSupplierStatistics)
        ElseIf prgProductStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateProductStatistics)
        ElseIf prgOrderStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateOrderStatistics)
        Else
            ' Reached once all six step bars are disabled; the lock is released before the
            ' re-index, and an unlock failure is only shown, not fatal.
            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                result = UnLockDatabase(dbLocation)
            Else
                result = GetServerDataDX(serverIP, GlobalSettings.fnKey("f=unlockdatabase&lcn=" & dbLocation))
            End If
            If Mid(result, 1, 1) = "!" Then MsgBox(result, MsgBoxStyle.Exclamation)
            ' Calling ReIndexResult with "completed" takes the same finishing path a successful
            ' re-index would, so an unticked ReIndex still ends the run with the licence refresh
            ' and the Close button.
            If chkReIndexDB.Checked Then ReIndexDatabase() Else ReIndexResult("completed")
            Exit Sub
        End If
        ' Only these first two steps are switched to marquee; the statistics steps report maximum,
        ' value and increment themselves and keep block bars.
        If prgGenerateEOMSummary.Enabled Or prgCopyDatabase.Enabled Then
            ChangeStyle(If(prgGenerateEOMSummary.Enabled, prgGenerateEOMSummary, prgCopyDatabase), ProgressBarStyle.Marquee)
        End If
        ' The worker gets the en-AU culture, so any date or number formatting and parsing inside
        ' the step follows that culture rather than the machine's.
        tProcess.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        tProcess.Start()
    End Sub

    ''' <summary>
    ''' Handles status strings of the form process:property:value. An event raised by a step runs on
    ''' that step's thread, which is why every control change goes through the Change* helpers. For
    ''' example, "customerstatistics:maximum:250" sets that bar's Maximum to 250 and shows "Generate
    ''' Customer Statistics: 0 of 250" on a fresh bar.
    ''' </summary>
    Private Sub DataCallResult(status As String) Handles asyncGS.GenStatsEvent
        Try
            ' Strings with fewer than three colon-separated fields are ignored. Text after a third
            ' colon is not part of pbsValue.
            If status.Split(":").Length > 2 Then
                Dim pbsProcess As String = LCase(status.Split(":")(0))
                Dim pbsProperty As String = LCase(status.Split(":")(1))
                Dim pbsValue As String = (status.Split(":")(2))
                ' Val yields 0 for non-numeric text, so a message such as an error text leaves
                ' pbsValueInt at 0.
                Dim pbsValueInt As Integer = Val(status.Split(":")(2))

                ' A cancel or error from any step unlocks the database and stops the chain; the
                ' bars of steps not yet finished stay enabled and the run can be started again.
                If pbsProperty = "cancel" Then

                    param = "f=unlockdatabase" & "&lcn=" & dbLocation
                    If serverIP = "" Or LCase(serverIP) = "localhost" Then result = UnLockDatabase(dbLocation) Else result = GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
                    If Mid(result, 1, 1) = "!" Then
                        MsgBox(result, MsgBoxStyle.Exclamation)
                    End If
                    ChangeText(lblStatus, "Process Cancelled...")
                    Me.ParentForm.Tag = ""
                    ChangeEnabled(btnStart, True)
                    ChangeEnabled(btnCancel, False)
                    Exit Sub
                ElseIf pbsProperty = "error" Then

                    param = "f=unlockdatabase" & "&lcn=" & dbLocation
                    If serverIP = "" Or LCase(serverIP) = "localhost" Then result = UnLockDatabase(dbLocation) Else result = GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
                    If Mid(result, 1, 1) = "!" Then
                        MsgBox(result, MsgBoxStyle.Exclamation)
                    End If
                    ChangeText(lblStatus, "Error  ..." & pbsValue)
                    Me.ParentForm.Tag = ""
                    ChangeEnabled(btnStart, True)
                    ChangeEnabled(btnCancel, False)
                    Exit Sub
                End If

                If pbsProcess = "generateeomsummary" Then
                    If pbsProperty = "completed" Then
                        ChangeStyle(prgGenerateEOMSummary, ProgressBarStyle.Blocks)
                        ' Invoke is synchronous, so the bar is already disabled when
                        ' runNextProcess checks it; otherwise the same step would be chosen and
                        ' started again.
                        ChangeEnabled(prgGenerateEOMSummary, False)
                        runNextProcess()
                        Exit Sub
                    End If
                End If
                If pbsProcess = "copydatabase" Then
                    If pbsProperty = "completed" Then
                        ChangeStyle(prgCopyDatabase, ProgressBarStyle.Blocks)
                        ChangeEnabled(prgCopyDatabase, False)
                        runNextProcess()
                    End If
                End If
                ' The balances and statistics phases share one bar; only the statistics
                ' "completed" ends the customer step. Product and order work the same way, where
                ' only the area phase's "completed" advances.
                If pbsProcess = "customerbalances" Then
                    showProgress(prgCustomerStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Customer Balances: " & prgCustomerStatistics.Value & " of " & prgCustomerStatistics.Maximum)
                End If

                If pbsProcess = "customerstatistics" Then
                    showProgress(prgCustomerStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Customer Statistics: " & prgCustomerStatistics.Value & " of " & prgCustomerStatistics.Maximum)
                    If pbsProperty = "completed" Then
                        ChangeEnabled(prgCustomerStatistics, False)
                        runNextProcess()
                    End If
                End If
                If pbsProcess = "supplierbalances" Then
                    showProgress(prgSupplierStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Supplier Balances: " & prgSupplierStatistics.Value & " of " & prgSupplierStatistics.Maximum)
                End If
                If pbsProcess = "supplierstatistics" Then
                    showProgress(prgSupplierStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Supplier Statistics: " & prgSupplierStatistics.Value & " of " & prgSupplierStatistics.Maximum)
                    If pbsProperty = "completed" Then
                        ChangeEnabled(prgSupplierStatistics, False)
                        runNextProcess()
                    End If
                End If
                If pbsProcess = "productstatistics" Then
                    showProgress(prgProductStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Product Statistics: " & prgProductStatistics.Value & " of " & prgProductStatistics.Maximum)
                End If
                If pbsProcess = "productareastatistics" Then
                    showProgress(prgProductStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Product Area Statistics: " & prgProductStatistics.Value & " of " & prgProductStatistics.Maximum)
                    If pbsProperty = "completed" Then
                        ChangeEnabled(prgProductStatistics, False)
                        runNextProcess()
                    End If
                End If
                If pbsProcess = "orderstatistics" Then
                    showProgress(prgOrderStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Order Statistics: " & prgOrderStatistics.Value & " of " & prgOrderStatistics.Maximum)
                End If
                If pbsProcess = "orderareastatistics" Then
                    showProgress(prgOrderStatistics, pbsProperty, pbsValueInt)
                    ChangeText(lblStatus, "Generate Order Area Statistics: " & prgOrderStatistics.Value & " of " & prgOrderStatistics.Maximum)
                    If pbsProperty = "completed" Then
                        ChangeEnabled(prgOrderStatistics, False)
                        runNextProcess()
                    End If
                End If
            End If

        Catch ex As Exception
            ChangeText(lblStatus, "Error  ..." & ex.Message)
            Me.ParentForm.Tag = ""
            ChangeEnabled(lblUnlockDB, True)
            ChangeEnabled(btnStart, True)
            ChangeEnabled(btnCancel, False)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the property part of a status to the bar: maximum sets Maximum, value sets Value,
    ''' increment adds to Value, and any other property, such as completed, changes nothing. A value
    ''' outside the bar's range makes ProgressBar throw, and that update is dropped.
    ''' </summary>
    Private Sub showProgress(prg As ProgressBar, statusProperty As String, statusVal As Integer)
        Try
            If statusProperty = "maximum" Then
                ChangeMaximum(prg, statusVal)
            End If
            If statusProperty = "value" Then
                ChangeValue(prg, statusVal)
            End If
            If statusProperty = "increment" Then
                ChangeIncrement(prg, statusVal)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim response As MsgBoxResult
        response = MsgBox("Cancel NewPeriod?", MsgBoxStyle.YesNo, "Confirm...")

        If response = MsgBoxResult.Yes Then
            cancelProcess = True
            ' Only a worker that is still alive is flagged. Because runNextProcess clears the flag
            ' before each new step, a cancel confirmed between steps has no effect on the next
            ' one.
            If tProcess.IsAlive Then
                asyncGS.cancelProcess = True
            End If
        End If

    End Sub


    ''' <summary>
    ''' Manual release of the lock, offered after a failed start or an unexpected error; on success
    ''' the label is disabled again.
    ''' </summary>
    Private Sub lblUnlockDB_Click(sender As Object, e As EventArgs) Handles lblUnlockDB.Click
        Dim result As String = ""
        Dim param As String = ""
        Try
            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                result = UnLockDatabase(dbLocation)
            Else
                param = "f=unlockdatabase" & "&lcn=" & dbLocation
                result = GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            End If
            If Mid(result, 1, 1) = "!" Then
                MsgBox("Unlock Error: " & result)
                Exit Sub
            End If
            ChangeText(lblStatus, "")
            lblUnlockDB.Enabled = False
        Catch ex As Exception
            MsgBox("Unlock Error: " & result)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' The six step boxes are fixed as ticked and display-only, while the ReIndex box stays
    ''' editable and Timer1_Tick sets its default. An empty global mToken falls back to the token
    ''' supplied by the parent.
    ''' </summary>
    Private Sub GenerateStats_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        resizeControls()
        chkGenerateEOMSummary.Checked = True
        chkCopyDatabase.Checked = True
        chkCustomerStatistics.Checked = True
        chkProductStatistics.Checked = True
        chkSupplierStatistics.Checked = True
        chkOrderStatistics.Checked = True
        chkReIndexDB.Checked = True

        chkGenerateEOMSummary.DisplayOnly = True
        chkCopyDatabase.DisplayOnly = True
        chkCustomerStatistics.DisplayOnly = True
        chkProductStatistics.DisplayOnly = True
        chkSupplierStatistics.DisplayOnly = True
        chkOrderStatistics.DisplayOnly = True

        If GlobalSettings.mToken = "" Then
            GlobalSettings.mToken = parentmtoken
        End If
        ' Index 0 "(Select)" stays selected until Timer1_Tick picks the month of the system date.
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
        ' Loading the data is deferred by half a second, so the form is shown before the database
        ' query runs.
        Timer1.Interval = 500
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            ' The timer is switched off first so the tick runs once, even if the query takes
            ' longer than the interval.
            Timer1.Enabled = False
            ChangeText(lblStatus, "Initialising...")
            ' Lets the "Initialising..." text paint before the blocking query.
            Application.DoEvents()

            Dim PBSDate As Date
            Dim sql As String = ""
            sql = "select Name,PbsDate, COMonths,BOMonths,SOMonths from info"
            Dim ds As DataSet = GetPBSDataDS(sql, dbLocation, "pbs.mdb", 0, True, serverIP, "", True, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)

            ' Only the first row of the info table is read, and its PbsDate text is converted
            ' implicitly to a Date.
            PBSDate = Trim(ds.Tables(0).Rows(0)("PbsDate") & "")
            ' The quoted '/' keeps the slash literal whatever the culture's date separator is,
            ' which btnStart_Click relies on when it splits the label.
            lblPbsDate.Text = PBSDate.ToString("dd'/'MMM'/'yyyy")
            txtName.Text = Trim(ds.Tables(0).Rows(0)("Name") & "")

            Dim dbVersion As String
            param = "f=getdbversion" & "&lcn=" & _dbLocation & "&db=pbs.mdb"
            dbVersion = GetServerDataDX(_serverIP, GlobalSettings.fnKey(param))
            If Mid(dbVersion, 1, 1) = "!" Then Throw New Exception(dbVersion)
            ' A version reply of 0, including non-numeric text, or any value whose integer part is
            ' 2 unticks ReIndex by default; anything else ticks it.
            If Int(Val(dbVersion)) = 2 Or Val(dbVersion) = 0 Then
                chkReIndexDB.Checked = False
            Else
                chkReIndexDB.Checked = True
            End If

            ' The full month name is used to select the matching backup-folder entry, so it only
            ' matches the list when the culture gives English month names.
            Dim sPbsMonth As String = PBSDate.ToString("MMMM")

            cmbBackupFolder.SelectedItem = sPbsMonth
            txtPassword.Focus()
            ChangeText(lblStatus, "")

            btnStart.Enabled = True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            lblUnlockDB.Enabled = True
            btnStart.Enabled = True
            btnCancel.Enabled = False
        End Try
    End Sub


    Private Sub txtPassword_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPassword.KeyPress
        e.KeyChar = UCase(e.KeyChar)
    End Sub

    Private Sub txtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
    End Sub


    ''' <summary>
    ''' Puts the box back to checked and shows it as Indeterminate, which WinForms still reports as
    ''' Checked.
    ''' </summary>
    Private Sub chkCustomerStatistics_Click(sender As Object, e As EventArgs)
        sender.Checked = True
        sender.CheckState = CheckState.Indeterminate
    End Sub
    Private Sub chkSupplierStatistics_Click(sender As Object, e As EventArgs)
        sender.Checked = True
        sender.CheckState = CheckState.Indeterminate
    End Sub
    Private Sub chkProductStatistics_Click(sender As Object, e As EventArgs)
        sender.Checked = True
        sender.CheckState = CheckState.Indeterminate
    End Sub
    Private Sub chkOrderStatistics_Click(sender As Object, e As EventArgs)
        sender.Checked = True
        sender.CheckState = CheckState.Indeterminate
    End Sub
    Private Sub chkGeneretaEOMSummary_Click(sender As Object, e As EventArgs)
        sender.Checked = True
        sender.CheckState = CheckState.Indeterminate
    End Sub
    Private Sub chkCopyDatabase_Click(sender As Object, e As EventArgs)
        sender.Checked = True
        sender.CheckState = CheckState.Indeterminate
    End Sub

    ''' <summary>
    ''' Scales fonts when the form is rendered larger than designed, comparing txtName with the
    ''' reference box txtResize. Example: heights 30 and 20 give a factor of 1.5, and a size 8.25
    ''' font becomes Int(12.375) + 1 = 13; factors up to 1.2 leave the fonts alone.
    ''' </summary>
    Private Sub resizeControls()
        Dim resizeFactor As Single
        resizeFactor = txtName.Size.Height / txtResize.Size.Height
        If resizeFactor > 1.2 Then
            Dim currentFont As Font
            Dim currentFontSize As Single
            Dim newFontSize As Single

            currentFont = cmbBackupFolder.Font
            currentFontSize = currentFont.Size
            newFontSize = Int(currentFontSize * resizeFactor) + 1

            cmbBackupFolder.Font = New Font(currentFont.Name, newFontSize, FontStyle.Regular)
            txtPassword.Font = New Font(currentFont.Name, newFontSize, FontStyle.Regular)
        End If
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

    End Sub

    Private Sub LogProgress(logFileName As String, logMessage As String, NewLogFile As Boolean)
    End Sub

    ''' <summary>
    ''' Asks the server for the database version again, maps it to the value optDB expects, closes
    ''' any running process the server detects, then starts the re-index. Completion arrives through
    ''' OptimiseDBEvent in ReIndexResult.
    ''' </summary>
    Private Sub ReIndexDatabase()

        param = "f=getdbversion" & "&lcn=" & _dbLocation & "&db=pbs.mdb"

        result = GetServerDataDX(_serverIP, GlobalSettings.fnKey(param))
        If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
        ' Integer part 2 maps to 16, 3 to 32, and 4 or above to 64; a lower value leaves dbVersion
        ' at its previous value.
        If Int(Val(result)) = 2 Then
            dbVersion = 16
        End If
        If Int(Val(result)) = 3 Then
            dbVersion = 32
        End If
        If Int(Val(result)) >= 4 Then
            dbVersion = 64
        End If


        Dim processRunning As Boolean = False
        Dim processClosed As Boolean = False


        param = "f=detectV9Process"
        ' The reply string is converted implicitly to Boolean, so it has to read True, False or a
        ' number for the conversion to succeed.
        processRunning = GetServerDataDX(_serverIP, GlobalSettings.fnKey(param))

        If processRunning = True Then
            param = "f=closeV9Process"
            processClosed = GetServerDataDX(_serverIP, GlobalSettings.fnKey(param))
        End If


        optDB.DatabaseLocation = _dbLocation
        optDB.serverIP = _serverIP
        Dim httPrefix As String = "http://"
        If InStr(LCase(_serverIP), "http") = 1 Then httPrefix = ""
        optDB.uploadURL = httPrefix & _serverIP & "/peachonline/peachonlineserver.aspx"


        optDB.reindexOnly = True
        optDB.dbVersion = dbVersion

        prgReIndexDB.MarqueeAnimationSpeed = 20
        prgReIndexDB.Value = 0
        prgReIndexDB.Enabled = True


        ' The bar is filled to 100 before marquee mode so it shows as fully active while the
        ' repair runs.
        ChangeValue(prgReIndexDB, 100)
        ChangeStyle(prgReIndexDB, ProgressBarStyle.Marquee)

        ' Locally the repair runs on its own STA thread with en-AU culture, and this call returns
        ' at once. Remotely ReIndexDatabase runs on the calling thread until it ends.
        If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
            tProcess = New Thread(AddressOf optDB.ReIndexDatabase)
            tProcess.SetApartmentState(ApartmentState.STA)
            tProcess.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            Me.ParentForm.Tag = "Processing"
            ' Start with an argument passes dbVersion as the thread's single object parameter.
            tProcess.Start(dbVersion)
        Else
            optDB.ReIndexDatabase(dbVersion)
        End If


    End Sub
    ''' <summary>
    ''' Receives re-index status from optDB and is also called directly with "completed" when
    ''' ReIndex is unticked. Every status is shown on the label; only a "!" prefix or the word
    ''' "completed" ends the run.
    ''' </summary>
    Private Sub ReIndexResult(status As String) Handles optDB.OptimiseDBEvent

        ChangeText(lblStatus, status)

        ' A failed re-index still finishes the run as completed, with the error kept on the log
        ' line. A status that both starts with "!" and contains "completed" passes through both
        ' blocks.
        If Mid(status, 1, 1) = "!" Then
            ChangeStyle(prgReIndexDB, ProgressBarStyle.Blocks)
            ChangeEnabled(prgReIndexDB, False)
            ChangeValue(prgReIndexDB, 0)

            ChangeStyle(prgReIndexDB, ProgressBarStyle.Blocks)
            ChangeEnabled(prgReIndexDB, False)
            ChangeValue(prgReIndexDB, 100)

            ' The licence refresh sends an empty PinCode, and any reply containing "success", in
            ' any case, changes the final status text.
            param = "f=updatev12licence" & "&DBLocation=" & dbLocation & "&PinCode="
            Dim result2 As String = GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            If InStr(LCase(result2), "success") > 0 Then
                ChangeText(lblStatus, "New Period Completed and Licence Refreshed...")
            Else
                ChangeText(lblStatus, "New Period Completed...")
            End If
            LogProgress("NewPeriod.Log", "Completed. Error ReIndex:" & status, False)
            Me.ParentForm.Tag = ""
            ' Together with the check in btnStart_Click, this turns the start button into the
            ' form's close action.
            ChangeText(btnStart, "Close")
            ChangeButtonImage(btnStart, Nothing)
            ChangeEnabled(btnStart, True)
            ChangeEnabled(btnCancel, False)
            ChangeText(lblFinish, Now.ToString("hh:mm:ss tt"))
            ' Me.Invoke shows the message box on the UI thread and waits until it is dismissed.
            Me.Invoke(New msgBoxDelegate(AddressOf showMessage), "Completed...")
        End If

        If InStr(LCase(status), "completed") > 0 Then

            ' The successful path finishes exactly like the error path above, apart from the log
            ' text.
            ChangeStyle(prgReIndexDB, ProgressBarStyle.Blocks)
            ChangeEnabled(prgReIndexDB, False)
            ChangeValue(prgReIndexDB, 100)

            param = "f=updatev12licence" & "&DBLocation=" & dbLocation & "&PinCode="
            Dim result2 As String = GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            If InStr(LCase(result2), "success") > 0 Then
                ChangeText(lblStatus, "New Period Completed and Licence Refreshed...")
            Else
                ChangeText(lblStatus, "New Period Completed...")
            End If
            LogProgress("NewPeriod.Log", "Completed: Reindex successful.", False)
            Me.ParentForm.Tag = ""
            ChangeText(btnStart, "Close")
            ChangeButtonImage(btnStart, Nothing)
            ChangeEnabled(btnStart, True)
            ChangeEnabled(btnCancel, False)
            ChangeText(lblFinish, Now.ToString("hh:mm:ss tt"))
            Me.Invoke(New msgBoxDelegate(AddressOf showMessage), "Completed...")
        End If

    End Sub


End Class
