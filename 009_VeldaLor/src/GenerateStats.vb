' Runs statistics generation from a user control. After a confirmation, it takes a write lock on
' the database: directly when serverIP is empty or localhost, otherwise through a keyed server
' request. It then runs each ticked area in turn on a background thread of the shared asyncGS
' worker. The worker reports back through colon-separated status strings handled in
' DataCallResult, which drives the progress bars and starts the next area when one reports
' completed. The lock is released on a cancel or error message, or after the last area; the Change
' helpers marshal control updates onto the UI thread.
Option Compare Text

Imports RalreNor
Imports System.Threading

Public Class GenerateStats
    ''' <summary>
    ''' One worker instance is reused for every area and every run. runNextProcess copies the
    ''' settings onto it before each thread starts, and its GenStatsEvent is passed outward as
    ''' GSEvents.
    ''' </summary>
    Dim WithEvents asyncGS As New GenStatsAsync
    Public Event GSEvents(ByVal Status As String)
    Dim cancelProcess As Boolean = False
    ''' <summary>
    ''' Thread of the area currently running; it is replaced each time runNextProcess starts the
    ''' next area.
    ''' </summary>
    Dim tProcess As Thread
    Private _dbLocation As String = "c:\pbsvb"
    ''' <summary>
    ''' An empty value or localhost, in any case, selects the direct NetObj lock and unlock calls
    ''' during a run; any other value sends the requests to that server.
    ''' </summary>
    Private _serverIP As String = "localhost"
    Private _parentmtoken As String
    ''' <summary>
    ''' Last reply from a lock or unlock call, shared by the methods below; a leading "!" marks an
    ''' error message.
    ''' </summary>
    Dim result As String = ""

    Private Sub showMessage(ByVal msg As String)
        MsgBox(msg, vbOKOnly, "GenStats")
    End Sub

    Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    Property serverIP() As String
        Get
            Return _serverIP
        End Get
        Set(ByVal value As String)
            _serverIP = value
        End Set
    End Property

    Property parentmtoken() As String
        Get
            Return _parentmtoken
        End Get
        Set(ByVal value As String)
            _parentmtoken = value
        End Set
    End Property

    ''' <summary>
    ''' Each Change helper follows one pattern. When called off the UI thread, it calls itself again
    ''' through Invoke, which blocks the caller until the control's thread has applied the change,
    ''' so status events on the worker thread can update controls.
    ''' </summary>
    Private Sub ChangeText(ctrl As Control, text As String)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeTextDelegate(AddressOf ChangeText), ctrl, text)
        Else
            ctrl.Text = text
        End If
    End Sub

    Private Sub ChangeButtonImage(ctrl As Button, img As Image)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeButtonImageDelegate(AddressOf ChangeButtonImage), ctrl, img)
        Else
            ctrl.Image = img
        End If
    End Sub

    Private Sub ChangeEnabled(ctrl As Control, bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeEnabledDelegate(AddressOf ChangeEnabled), ctrl, bool)
        Else
            ctrl.Enabled = bool
        End If
    End Sub

    Private Sub ChangeVisibility(ctrl As Control, bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeVisibilityDelegate(AddressOf ChangeVisibility), ctrl, bool)
        Else
            ctrl.Visible = bool
        End If
    End Sub

    Private Sub ChangeStyle(ctrl As ProgressBar, style As ProgressBarStyle)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeStyleDelegate(AddressOf ChangeStyle), ctrl, style)
        Else
            ctrl.Style = style
        End If
    End Sub

    Private Sub ChangeValue(ctrl As ProgressBar, value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeValueDelegate(AddressOf ChangeValue), ctrl, value)
        Else
            ctrl.Value = value
        End If
    End Sub

    Private Sub ChangeIncrement(ctrl As ProgressBar, value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeIncrementDelegate(AddressOf ChangeIncrement), ctrl, value)
        Else
            ' Increment adds to the current value and keeps the result within Minimum and Maximum,
            ' unlike setting Value directly.
            ctrl.Increment(value)
        End If
    End Sub

    Private Sub ChangeMaximum(ctrl As ProgressBar, value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeMaximumDelegate(AddressOf ChangeMaximum), ctrl, value)
        Else
            ctrl.Maximum = value
        End If
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' Once a run has finished the button reads Close, so the same button then closes the
        ' parent form; Option Compare Text makes this comparison case-insensitive.
        If btnStart.Text = "Close" Then
            Me.ParentForm.Close()
            Exit Sub
        End If
        Dim answer As MsgBoxResult = MsgBox("Generate Statistics? (Updating of transactions will be locked while process runs.)", MsgBoxStyle.YesNo, "Confirm...")
        If answer = MsgBoxResult.Yes Then
            lblStart.Text = Now.ToString("hh:mm:ss tt")
            startGenerateStats()
        End If
    End Sub

    ''' <summary>
    ''' Resets and re-enables all four bars, because runNextProcess treats an enabled bar as an area
    ''' still to run. It then takes a 600-second write lock tagged with this machine's name before
    ''' any area starts.
    ''' </summary>
    Private Sub startGenerateStats()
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

        lblUnlockDB.Enabled = False

        ChangeText(lblStatus, "")
        lblFinish.Text = ""
        ' Tag stays "Processing" while a run is active and is cleared on every path that ends it:
        ' a failed lock, the last area finishing, a cancel or an error.
        Me.ParentForm.Tag = "Processing"

        If serverIP = "" Or LCase(serverIP) = "localhost" Then
            result = NetObj.LockDatabase(dbLocation, "LOCKWRITE", "GenStats:" & Environment.MachineName, 600)
        Else
            ' Remote form of the same lock request, passed through GlobalSettings.fnKey before it
            ' is sent.
            Dim dx As String = "f=lockdatabase&lcn=" & dbLocation & "&status=LOCKWRITE" & "&reason=GenStats:" & Environment.MachineName & "&seconds=600"
            result = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(dx))
        End If
        ' If the lock fails, the buttons are restored and no area starts, so no area runs without
        ' the lock.
        If Mid(result, 1, 1) = "!" Then
            MsgBox(result, vbExclamation)   ' Error
            Me.ParentForm.Tag = ""
            lblUnlockDB.Enabled = True
            btnStart.Enabled = True
            btnCancel.Enabled = False
            Exit Sub
        End If
        runNextProcess()
    End Sub

    ''' <summary>
    ''' Starts the first ticked area whose bar is still enabled (customer, supplier, product, order) on
    ''' its own thread; each area's "completed" disables its bar and calls this again. With none left
    ''' the lock taken in startGenerateStats is released and the run ends.
    ''' </summary>
    Private Sub runNextProcess()
        ' Settings are copied to the shared worker before every area, and its cancel flag is
        ' cleared so a flag left from an earlier run does not stop the new thread.
        asyncGS.dbLocation = dbLocation
        asyncGS.serverIP = serverIP
        asyncGS.cancelProcess = False
        asyncGS.rebuildGraphs = chkRebuildGraphs.Checked
        ' The order of these checks fixes the run order. Example: with supplier and order ticked,
        ' supplier runs first; its completed message disables prgSupplierStatistics, so the next
        ' call skips it and starts order.
        If chkCustomerStatistics.Checked And prgCustomerStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateCustomerStatistics)
        ElseIf chkSupplierStatistics.Checked And prgSupplierStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateSupplierStatistics)
        ElseIf chkProductStatistics.Checked And prgProductStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateProductStatistics)
        ElseIf chkOrderStatistics.Checked And prgOrderStatistics.Enabled Then
            tProcess = New Thread(AddressOf asyncGS.generateOrderStatistics)
        Else
            ' No ticked area is left, so the lock is released, the finish time is stamped and
            ' Start turns into Close.
            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                result = NetObj.UnLockDatabase(dbLocation)
            Else
                result = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey("f=unlockdatabase&lcn=" & dbLocation))
            End If
            If Mid(result, 1, 1) = "!" Then MsgBox(result, vbExclamation)
            ChangeText(lblStatus, "Completed...")
            ChangeText(lblFinish, Now.ToString("hh:mm:ss tt"))
            Me.ParentForm.Tag = ""
            ChangeText(btnStart, "Close")
            ChangeEnabled(btnStart, True)
            ChangeEnabled(btnCancel, False)
            Exit Sub
        End If
        ' The worker thread formats and parses dates and numbers with the en-AU culture, whatever
        ' the user's regional settings.
        tProcess.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        tProcess.Start()
    End Sub

    ''' <summary>
    ''' Handles status strings of the form area:message:value, which can arrive on the worker
    ''' thread. Example: "customerstatistics:maximum:250" gives sp customerstatistics, statusMsg
    ''' maximum and sv 250, so the customer bar's Maximum becomes 250. Strings with fewer than three
    ''' parts are only passed on through GSEvents.
    ''' </summary>
    Private Sub DataCallResult(status As String) Handles asyncGS.GenStatsEvent
        RaiseEvent GSEvents(status)
        Dim sb As String = status
        Dim sp As String
        Dim statusMsg As String
        Dim statusText As String
        Dim sv As Integer
        If sb.Split(":").Length > 2 Then
            sp = LCase(status.Split(":")(0))
            statusMsg = LCase(status.Split(":")(1))
            ' Only the third part is kept, so any text after a further colon is not shown.
            statusText = status.Split(":")(2)
            ' Val reads a leading number and gives 0 for text that does not start with one, so an
            ' error text yields 0 here.
            sv = Val(status.Split(":")(2))
            Dim sdx As String
            Dim edx As String
            ' Cancel and error both release the lock and stop the chain, since runNextProcess is
            ' not called; startGenerateStats re-enables all bars before the next run.
            If statusMsg = "cancel" Then
                sdx = "f=unlockdatabase&lcn=" & dbLocation
                If serverIP = "" Or LCase(serverIP) = "localhost" Then result = NetObj.UnLockDatabase(dbLocation) Else result = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(sdx))
                If Mid(result, 1, 1) = "!" Then
                    MsgBox(result, vbExclamation)   ' Error
                End If
                ChangeText(lblStatus, "Process Cancelled...")
                Me.ParentForm.Tag = ""
                ChangeEnabled(btnStart, True)
                ChangeEnabled(btnCancel, False)
                Exit Sub
            End If
            If statusMsg = "error" Then
                edx = "f=unlockdatabase&lcn=" & dbLocation
                If serverIP = "" Or LCase(serverIP) = "localhost" Then result = NetObj.UnLockDatabase(dbLocation) Else result = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(edx))
                If Mid(result, 1, 1) = "!" Then
                    MsgBox(result, vbExclamation)   ' Error
                End If
                ChangeText(lblStatus, "Error  ..." & statusText)
                Me.ParentForm.Tag = ""
                ChangeEnabled(btnStart, True)
                ChangeEnabled(btnCancel, False)
                Exit Sub
            End If
            ' Each area reports two phases on one bar. Only the second phase (customerstatistics,
            ' supplierstatistics, productareastatistics, orderareastatistics) ends the area on
            ' completed and moves on to the next.
            If sp = "customerbalances" Then
                showProgress(prgCustomerStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Customer Balances: " & prgCustomerStatistics.Value & " of " & prgCustomerStatistics.Maximum)
            End If

            If sp = "customerstatistics" Then
                showProgress(prgCustomerStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Customer Statistics: " & prgCustomerStatistics.Value & " of " & prgCustomerStatistics.Maximum)
                ' Disabling the bar marks the area as done for the checks in runNextProcess.
                If statusMsg = "completed" Then
                    ChangeEnabled(prgCustomerStatistics, False)
                    runNextProcess()
                End If
            End If
            If sp = "supplierbalances" Then
                showProgress(prgSupplierStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Supplier Balances: " & prgSupplierStatistics.Value & " of " & prgSupplierStatistics.Maximum)
            End If
            If sp = "supplierstatistics" Then
                showProgress(prgSupplierStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Supplier Statistics: " & prgSupplierStatistics.Value & " of " & prgSupplierStatistics.Maximum)
                If statusMsg = "completed" Then
                    ChangeEnabled(prgSupplierStatistics, False)
                    runNextProcess()
                End If
            End If

            If sp = "productstatistics" Then
                showProgress(prgProductStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Product Statistics: " & prgProductStatistics.Value & " of " & prgProductStatistics.Maximum)
            End If

            If sp = "productareastatistics" Then
                showProgress(prgProductStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Product Area Statistics:  " & prgProductStatistics.Value & " of " & prgProductStatistics.Maximum)
                If statusMsg = "completed" Then
                    ChangeEnabled(prgProductStatistics, False)
                    runNextProcess()
                End If
            End If

            If sp = "orderstatistics" Then
                showProgress(prgOrderStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Order Statistics: " & prgOrderStatistics.Value & " of " & prgOrderStatistics.Maximum)
            End If

            If sp = "orderareastatistics" Then
                showProgress(prgOrderStatistics, statusMsg, sv)
                ChangeText(lblStatus, "Generate Order Area Statistics: " & prgOrderStatistics.Value & " of " & prgOrderStatistics.Maximum)
                If statusMsg = "completed" Then
                    ChangeEnabled(prgOrderStatistics, False)
                    runNextProcess()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the messages maximum, value and increment onto the bar; other messages, such as
    ''' completed, change nothing. Exceptions are discarded: with Maximum 250, a value of 300 makes
    ''' Value throw and the bar keeps its old value.
    ''' </summary>
    Private Sub showProgress(ByVal prg As ProgressBar, ByVal statusProperty As String, ByVal statusVal As Integer)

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
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling only sets the worker's flag. The lock is released when a cancel message reaches
    ''' DataCallResult.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim answer As MsgBoxResult = MsgBox("Cancel Generate Staistics?", MsgBoxStyle.YesNo, "Confirm...")
        If answer = MsgBoxResult.Yes Then
            cancelProcess = True
            If tProcess.IsAlive Then
                asyncGS.cancelProcess = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Manual release of the database lock, enabled after a failed load or a failed lock. An empty
    ''' serverIP calls UnLockDatabase directly; any other value sends the request to that server.
    ''' </summary>
    Private Sub lblUnlockDB_Click(sender As Object, e As EventArgs) Handles lblUnlockDB.Click
        Dim result As String = ""
        Dim dx As String = ""
        Try
            If serverIP = "" Then
                result = NetObj.UnLockDatabase(dbLocation)
            Else
                dx = "f=unlockdatabase&lcn=" & dbLocation
                result = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(dx))
            End If
            If Mid(result, 1, 1) = "!" Then
                MsgBox("Unlock Error: " & result)
                Exit Sub
            End If
            ChangeText(lblStatus, "")
            lblUnlockDB.Enabled = False
        Catch ex As Exception
            MsgBox("Unlock Error: " & result)
        End Try
    End Sub

    ''' <summary>
    ''' All four areas start ticked, and the shared token is taken from parentmtoken only when
    ''' GlobalSettings has none. The data load waits for the timer so the control can show first.
    ''' </summary>
    Private Sub GenerateStats_Load(sender As Object, e As EventArgs) Handles Me.Load
        Timer1.Interval = 500
        Timer1.Enabled = True
        chkCustomerStatistics.Checked = True
        chkProductStatistics.Checked = True
        chkSupplierStatistics.Checked = True
        chkOrderStatistics.Checked = True
        If GlobalSettings.mToken = "" Then
            GlobalSettings.mToken = parentmtoken
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            ' Disabled first so the load runs once each time the timer is started.
            Timer1.Enabled = False
            ChangeText(lblStatus, "Initialising...")
            ' Lets the Initialising text paint before the blocking data call.
            Application.DoEvents()

            Dim ds As DataSet
            Dim lc As String = ""
            Dim dx As String = ""
            Dim pbsdate As DateTime
            Dim sql As String

            sql = "select Name, PbsDate,COMonths,BOMonths,SOMonths,lastGenerated from info,pbsinfo"
            ' Reads the first row of the info and pbsinfo tables. An error comes back as a
            ' DataSetName starting with "!", which is thrown so that it reaches the Catch below.
            ds = NetObj.GetPBSDataDS(sql, dbLocation, "pbs.mdb", 0, True, serverIP, "", True, "")

            If Mid(ds.DataSetName, 1, 1) = "!" Then     ' Error
                Throw New System.Exception(ds.DataSetName)
            End If
            ' Appending "" turns a DBNull field into an empty string before Trim.
            txtCOMonths.Text = Trim(ds.Tables(0).Rows(0).Item("COMonths") & "")
            txtBOMonths.Text = Trim(ds.Tables(0).Rows(0).Item("BOMonths") & "")
            txtSOMonths.Text = Trim(ds.Tables(0).Rows(0).Item("SOMonths") & "")
            ' The string is converted to DateTime implicitly with the current culture; an empty or
            ' unreadable date throws and is reported by the Catch.
            pbsdate = Trim(ds.Tables(0).Rows(0).Item("PbsDate") & "")
            lblPbsDate.Text = Trim(pbsdate.ToString("dd/MMM/yyyy") & "")
            txtName.Text = Trim(ds.Tables(0).Rows(0).Item("Name") & "")
            lblLastGenerated.Text = Trim(ds.Tables(0).Rows(0).Item("Lastgenerated") & "")
            ChangeText(lblStatus, "")
            btnStart.Enabled = True
            Me.BringToFront()
        Catch ex As Exception
            ' On any load failure Start is still enabled and the unlock link is offered, so a lock
            ' left by an earlier run can be released.
            MsgBox(ex.Message, vbExclamation)
            lblUnlockDB.Enabled = True
            btnStart.Enabled = True
            btnCancel.Enabled = False
        End Try

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        MsgBox("Completed...", vbInformation, "GenStats")
    End Sub

    ''' <summary>
    ''' Delegate types that the Change helpers use to call themselves through Invoke.
    ''' </summary>
    Public Delegate Sub msgBoxDelegate(msg As String)
    Public Delegate Sub ChangeTextDelegate(ctrl As Control, text As String)
    Public Delegate Sub ChangeButtonImageDelegate(ctrl As Button, img As Image)
    Public Delegate Sub ChangeEnabledDelegate(ctrl As Control, bool As Boolean)
    Public Delegate Sub ChangeVisibilityDelegate(ctrl As Control, bool As Boolean)
    Public Delegate Sub ChangeStyleDelegate(ctrl As Control, style As ProgressBarStyle)
    Public Delegate Sub ChangeValueDelegate(ctrl As Control, value As Integer)
    Public Delegate Sub ChangeIncrementDelegate(ctrl As Control, value As Integer)
    Public Delegate Sub ChangeMaximumDelegate(ctrl As Control, value As Integer)

    Private Sub prgCustomerStatistics_Click(sender As Object, e As EventArgs) Handles prgCustomerStatistics.Click
    End Sub

    Private Sub txtAdmin_TextChanged(sender As Object, e As EventArgs) Handles txtAdmin.TextChanged
        ' Typing either keyword, in any case, enables the rebuild option, and it stays enabled
        ' even if the text changes again.
        If LCase(txtAdmin.Text) = "rebuild" Or LCase(txtAdmin.Text) = "pbsadmin" Then
            chkRebuildGraphs.Enabled = True
        End If
    End Sub
End Class
