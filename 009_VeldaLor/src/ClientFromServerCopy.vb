' Backs up a server's database files (pbs.mdb, pbo.mdb, pbsref.mdb, myrpt.mdb) into a local folder
' named after the location, business and weekday, optionally also to a chosen drive. Connect
' queries the server for file sizes, the business name and date, and the user's encryption option,
' then builds the local folder; Start must come after a successful Connect because it relies on
' those fields. Start hands one file at a time to the single shared asyncWB object, and
' DataCallResult parses its "type:property:value" events to drive the progress bars. On each
' "completed" event DataCallResult calls runNextProcess again to chain the next file. The
' completed flags, cancelProcess and ParentForm.Tag ("Processing" while running, empty otherwise)
' are the state shared along that path.
Option Compare Text
Imports System.IO
Public Class ClientFromServerCopy
    ''' <summary>
    ''' One transfer object is reused for every file, so runNextProcess must set all of its
    ''' properties before each downloadServerBackup call; its WorkStationBackupEvent is handled by
    ''' DataCallResult.
    ''' </summary>
    Private WithEvents asyncWB As New WorkStationBackupAsync

    Private tProcess As Threading.Thread
    ''' <summary>
    ''' Set by the Cancel button and checked at the start of each runNextProcess step, so cancelling
    ''' stops the chain before the next file begins; Connect resets it.
    ''' </summary>
    Private cancelProcess As Boolean = False
    Private errorMessage As String = ""
    Private _dbLocation As String = ""
    Private _localBackupFolder As String = ""
    Private _user As String
    Private _serverIP As String = ""
    Private _serverfoldername As String = ""
    Private _serverFileName As String = ""
    Private _localfolderName As String
    Private _localfileName As String = ""

    Private _backupfilename As String
    Private pbsDateDT As Date
    Private busName As String = ""
    Private _parentmtoken As String
    ''' <summary>
    ''' File sizes in bytes as reported by the server. They size the progress bars and are passed on
    ''' as localFileSize; they are zero for reference or custom files that the server does not list.
    ''' </summary>
    Private primaryFileSize As Double = 0
    Private transactionFileSize As Double = 0
    Private referenceFileSize As Double = 0
    Private customFileSize As Double = 0
    ''' <summary>
    ''' These flags are only ever set to True, by completion events, so a file finished in an
    ''' earlier run is skipped when Start is used again after an error or cancel.
    ''' </summary>
    Private primaryCompleted As Boolean = False
    Private transactionCompleted As Boolean = False
    Private referenceCompleted As Boolean = False
    Private customCompleted As Boolean = False
    Private _encryptLocalFile As Boolean = False
    Private _compressData As Boolean = False
    ''' <summary>
    ''' Chunk size of 4 MiB (4,194,304 bytes), passed to the transfer object and used to work out
    ''' how many progress steps each file gets.
    ''' </summary>
    Private bufferLen As Double = 4 * 1024 * 1024
    Private result As String = ""
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    Public Property localBackupFolder() As String
        Get
            Return _localBackupFolder
        End Get
        Set(ByVal value As String)
            _localBackupFolder = value
        End Set
    End Property

    Public Property serverIP() As String
        Get
            Return _serverIP
        End Get
        Set(ByVal value As String)
            _serverIP = value
        End Set
    End Property

    Public Property user() As String
        Get
            Return _user
        End Get
        Set(ByVal value As String)
            _user = value
        End Set
    End Property

    Public Property parentmtoken() As String
        Get
            Return _parentmtoken
        End Get
        Set(ByVal value As String)
            _parentmtoken = value
        End Set
    End Property

    ''' <summary>
    ''' Events from the transfer object may arrive off the UI thread. When InvokeRequired is true,
    ''' the method re-invokes itself on the control's thread through the delegate, and that second
    ''' call takes the Else branch. The other Change* helpers follow the same pattern.
    ''' </summary>
    Private Sub ChangeText(ByVal ctrl As Control, ByVal text As String)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeTextDelegate(AddressOf ChangeText), ctrl, text)
        Else
            ctrl.Text = text
        End If
    End Sub

    Public Delegate Sub ChangeTextDelegate(ByVal ctrl As Control, ByVal text As String)

    Private Sub ChangeButtonImage(ByVal ctrl As Button, ByVal img As Image)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeButtonImageDelegate(AddressOf ChangeButtonImage), ctrl, img)
        Else
            ctrl.Image = img
        End If
    End Sub
    Public Delegate Sub ChangeButtonImageDelegate(ByVal ctrl As Button, ByVal img As Image)

    Private Sub ChangeEnabled(ByVal ctrl As Control, ByVal bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeEnabledDelegate(AddressOf ChangeEnabled), ctrl, bool)
        Else
            ctrl.Enabled = bool
        End If
    End Sub
    Public Delegate Sub ChangeEnabledDelegate(ByVal ctrl As Control, ByVal bool As Boolean)

    Private Sub ChangeVisibility(ByVal ctrl As Control, ByVal bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeVisibilityDelegate(AddressOf ChangeVisibility), ctrl, bool)
        Else
            ctrl.Visible = bool
        End If
    End Sub
    Public Delegate Sub ChangeVisibilityDelegate(ByVal ctrl As Control, ByVal bool As Boolean)

    Private Sub ChangeStyle(ByVal ctrl As ProgressBar, ByVal style As ProgressBarStyle)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeStyleDelegate(AddressOf ChangeStyle), ctrl, style)
        Else
            ctrl.Style = style
        End If
    End Sub
    Public Delegate Sub ChangeStyleDelegate(ByVal ctrl As Control, ByVal style As ProgressBarStyle)

    Private Sub ChangeValue(ByVal ctrl As ProgressBar, ByVal value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeValueDelegate(AddressOf ChangeValue), ctrl, value)
        Else
            ctrl.Value = value
        End If
    End Sub
    Public Delegate Sub ChangeValueDelegate(ByVal ctrl As Control, ByVal value As Integer)

    ''' <summary>
    ''' ProgressBar.Increment adds to the current value and clamps at Maximum, so extra increment
    ''' events cannot overflow the bar.
    ''' </summary>
    Private Sub ChangeIncrement(ByVal ctrl As ProgressBar, ByVal value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeIncrementDelegate(AddressOf ChangeIncrement), ctrl, value)
        Else
            ctrl.Increment(value)
        End If
    End Sub
    Public Delegate Sub ChangeIncrementDelegate(ByVal ctrl As Control, ByVal value As Integer)

    Private Sub ChangeMaximum(ByVal ctrl As ProgressBar, ByVal value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeMaximumDelegate(AddressOf ChangeMaximum), ctrl, value)
        Else
            ctrl.Maximum = value
        End If
    End Sub
    Public Delegate Sub ChangeMaximumDelegate(ByVal ctrl As Control, ByVal value As Integer)

    Private Sub showMessage(ByVal msg As String)
        MsgBox(msg, , "Workstation Backup")
    End Sub
    Public Delegate Sub msgBoxDelegate(ByVal msg As String)

    ''' <summary>
    ''' Lists removable and fixed drives other than C:\; with Option Compare Text the comparison
    ''' also matches "c:\". When at least one drive is found, the first is selected and copying to
    ''' it is switched on; otherwise the checkbox is left as it was.
    ''' </summary>
    Private Sub showAvailableDrives()
        cmbCopyToUSB.Items.Clear()
        Dim drives() As IO.DriveInfo = IO.DriveInfo.GetDrives

        For Each drv As IO.DriveInfo In drives
            If (drv.DriveType = IO.DriveType.Removable Or drv.DriveType = IO.DriveType.Fixed) AndAlso Not drv.Name = "C:\" Then
                cmbCopyToUSB.Items.Add(drv.Name)
            End If
        Next
        If cmbCopyToUSB.Items.Count > 0 Then
            cmbCopyToUSB.SelectedIndex = 0
            chkUSBCopy.Checked = True
            cmbCopyToUSB.Enabled = True
        End If

    End Sub

    Private Sub btnConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnect.Click
        Try
            ' The database location is required because it names both the server folder and part
            ' of the local folder.
            If txtDB.Text = "" Then MsgBox("First enter Database Location...") : Exit Sub
            _dbLocation = txtDB.Text
            _serverIP = txtServerIP.Text
            _serverfoldername = _dbLocation
            ' An empty Tag marks the control as idle; copyfromserver sets it to "Processing" while
            ' a run is active.
            Me.ParentForm.Tag = ""
            lblStatus.Text = "Connecting..."
            ' Lets the status text paint before the blocking server calls that follow.
            Application.DoEvents()
            cancelProcess = False
            Dim sendString = ""
            Dim result = ""
            ' Each request names a function, a location and a file and is passed through fnKey
            ' before sending. A reply starting with "!" is an error text, which is thrown so that
            ' the Catch block shows it in the status label.
            sendString = "f=getfilelistdx&lcn=" & _dbLocation & "&fle=pbs.mdb"
            result = NetObj.GetServerDataDX(_serverIP, fnKey(sendString))
            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            Dim dt = NetObj.CreateDataTableFromDX(result)
            ' Column 1 of the first row holds the size. For example, 12345678 formats as
            ' "12,345,678". The primary and transaction files must be listed, because Rows(0) on
            ' an empty table throws into the Catch block.
            txtPrimaryFileSize.Text = Val(dt.Rows(0)(1)).ToString("##,###,###,###")
            primaryFileSize = (Val(dt.Rows(0)(1)))
            sendString = "f=getfilelistdx&lcn=" & _dbLocation & "&fle=pbo.mdb"
            result = NetObj.GetServerDataDX(_serverIP, fnKey(sendString))
            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            dt = NetObj.CreateDataTableFromDX(result)
            txtTransactionFileSize.Text = Val(dt.Rows(0)(1)).ToString("##,###,###,###")
            transactionFileSize = (Val(dt.Rows(0)(1)))
            sendString = "f=getfilelistdx&lcn=" & _dbLocation & "&fle=pbsref.mdb"
            result = NetObj.GetServerDataDX(_serverIP, fnKey(sendString))
            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            dt = NetObj.CreateDataTableFromDX(result)
            ' The reference and custom files are optional: when the server lists no row, the file
            ' is unchecked and its size is zeroed, so runNextProcess skips it.
            If dt.Rows.Count > 0 Then
                txtReferenceFileSize.Text = Val(dt.Rows(0)(1)).ToString("##,###,###,###")
                referenceFileSize = (Val(dt.Rows(0)(1)))
            Else
                chkReference.Checked = False
                referenceFileSize = 0
            End If
            sendString = "f=getfilelistdx&lcn=" & _dbLocation & "&fle=myrpt.mdb"
            result = NetObj.GetServerDataDX(_serverIP, fnKey(sendString))
            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            dt = NetObj.CreateDataTableFromDX(result)
            If dt.Rows.Count > 0 Then
                txtCustomFileSize.Text = Val(dt.Rows(0)(1)).ToString("##,###,###,###")
                customFileSize = (Val(dt.Rows(0)(1)))
            Else
                chkCustom.Checked = False
                customFileSize = 0
            End If
            ' One bar step per chunk plus one. For example, 10,000,000 bytes / 4,194,304 = 2.38,
            ' Int gives 2, so the maximum is 3; a zero size still gives a maximum of 1.
            prgPrimary.Maximum = Int(primaryFileSize / bufferLen) + 1
            prgTransaction.Maximum = Int(transactionFileSize / bufferLen) + 1
            prgReference.Maximum = Int(referenceFileSize / bufferLen) + 1
            prgCustom.Maximum = Int(customFileSize / bufferLen) + 1
            prgPrimary.Value = 0
            prgTransaction.Value = 0
            prgReference.Value = 0
            prgCustom.Value = 0

            Dim pbsInfo As New DataSet
            Dim sqlString As String
            sqlString = "Select PbsDate,Name,Activated999,OptimiseDB,CashCust,YearHistoryActivated,FileHistory from Info,Businfo"
            ' Only Name and PbsDate are used from this row. The date later chooses the weekday
            ' folder, and both values are passed to the transfer object.
            pbsInfo = NetObj.GetPBSDataDS(sqlString, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", False, "")
            If Mid(pbsInfo.DataSetName, 1, 1) = "!" Then Throw New Exception(pbsInfo.DataSetName)
            busName = pbsInfo.Tables(0).Rows(0)("Name")
            pbsDateDT = pbsInfo.Tables(0).Rows(0)("PbsDate")
            txtName.Text = pbsInfo.Tables(0).Rows(0)("Name")
            lblPbsDate.Text = pbsInfo.Tables(0).Rows(0)("PbsDate")
            lblStatus.Text = ""

            Dim overrideTag = "_Workstation Backup Restrict Unencrypted Backup"

            ' Single quotes in the user name are doubled so that the name stays inside the SQL
            ' string literal.
            Dim selUserOptSQL As String = "Select uid,username,field,value from useropt where username ='" & Replace(user, "'", "''") & "' and field = '" & overrideTag & "'"
            Dim dsUserOpt As New DataSet
            dsUserOpt = NetObj.GetPBSDataDS(selUserOptSQL, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", False, "")
            If Mid(dsUserOpt.DataSetName, 1, 1) = "!" Then Throw New Exception(dsUserOpt.DataSetName)
            ' Encryption starts checked and locked. Only a useropt row for this tag whose value
            ' passes fnTrue unlocks it, and even then it stays checked.
            chkEncrypt.Enabled = False
            chkEncrypt.Checked = True

            For i As Integer = 0 To dsUserOpt.Tables(0).Rows.Count - 1
                If LCase(dsUserOpt.Tables(0).Rows(i)("field")) = LCase(overrideTag) Then
                    If NetObj.fnTrue(dsUserOpt.Tables(0).Rows(i)("value")) Then
                        chkEncrypt.Enabled = True
                    End If
                    Exit For
                End If
            Next


            ' A user name whose second "_"-separated part is ADMIN in any case, for example
            ' "jo_admin", may switch encryption off, and here it starts unchecked.
            If InStr(user, "_") > 0 Then
                If UCase(user.Split("_")(1)) = "ADMIN" Then
                    chkEncrypt.Enabled = True
                    chkEncrypt.Checked = False
                End If
            End If


            Dim currentFolder As String
            ' The base folder falls back to the application's startup path when no local backup
            ' folder was given; a PBS_Backup folder is created beneath it.
            If _localBackupFolder = "" Then
                currentFolder = Application.StartupPath
            Else
                currentFolder = _localBackupFolder
            End If
            If Not Directory.Exists(Path.Combine(currentFolder, "PBS_Backup")) Then
                Directory.CreateDirectory(Path.Combine(currentFolder, "PBS_Backup"))
            End If
            Dim daysOfWeek = "Sun,Mon,Tues,Wed,Thurs,Fri,Sat"
            ' DayOfWeek indexes the list from Sunday = 0, so a PbsDate falling on a Wednesday
            ' gives "Wed_Data" and backups for the same weekday share a folder.
            Dim dayName As String = daysOfWeek.Split(",")(pbsDateDT.DayOfWeek) & "_Data"
            ' Builds the folder name. Colons become spaces and slashes are dropped, the
            ' lower-cased business name is appended, characters other than letters, digits and
            ' spaces are removed, and spaces become underscores. For example, "c:\pbsvb" with
            ' "Acme Ltd." gives "c_pbsvb_acme_ltd", so the full path is
            ' PBS_Backup\c_pbsvb_acme_ltd\Wed_Data.
            Me._localfolderName = _dbLocation.Replace(":", " ").Replace(" ", " ").Replace("\", "").Replace("/", "")
            Me._localfolderName = Me._localfolderName & " " & LCase(Trim(busName))

            Me._localfolderName = System.Text.RegularExpressions.Regex.Replace(_localfolderName, "[^a-zA-Z0-9 ]", "").Replace(" ", "_")
            Me._localfolderName = Path.Combine(currentFolder, "PBS_Backup", _localfolderName, dayName)
            If Not Directory.Exists(_localfolderName) Then
                Directory.CreateDirectory(_localfolderName)
            End If

            btnStart.Enabled = True
            btnCancel.Enabled = True
            ' This checkbox becomes compressData for each transfer, so it defaults to on after
            ' connecting.
            chkRemoteServer.Checked = True
            chkRemoteServer.Enabled = True

        Catch ex As Exception
            ' Any failure while connecting leaves Start disabled, so a backup cannot begin with
            ' stale or partial sizes and folder.
            lblStatus.TextAlign = ContentAlignment.MiddleLeft
            lblStatus.Text = ex.Message
            lblStatus.BackColor = Color.LightYellow
            btnStart.Enabled = False
            btnCancel.Enabled = False
            btnConnect.Enabled = True
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Returns False for "localhost", for names starting with 10., 192., 127. or 172., for any
    ''' resolved address with those prefixes or starting with "::", and when name resolution throws.
    ''' It returns True only when every resolved address avoids those prefixes.
    ''' </summary>
    Function isRemoteServer(ByVal strDNS As String) As Boolean
        Dim Remote As Boolean = True
        If InStr(LCase(strDNS), "localhost") > 0 Then Return False
        If Mid(strDNS, 1, 3) = "10." Or Mid(strDNS, 1, 4) = "192." Or Mid(strDNS, 1, 4) = "127." Or Mid(strDNS, 1, 4) = "172." Then
            Return False
        End If
        Try
            Dim entry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strDNS)
            Dim iplist As System.Net.IPAddress() = entry.AddressList
            Dim IP As System.Net.IPAddress
            Dim strIP As String
            For Each IP In iplist
                strIP = IP.ToString
                If (Mid(strIP, 1, 3) = "10.") Or (Mid(strIP, 1, 4) = "192.") Or (Mid(strIP, 1, 2) = "::") Or (Mid(strIP, 1, 4) = "127.") Or Mid(strIP, 1, 4) = "172." Then
                    Return False
                End If
            Next
            Return Remote
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        ' After a finished run, runNextProcess relabels Start as "Close", so the same button then
        ' closes the parent form.
        If btnStart.Text = "Close" Then
            Me.ParentForm.Close()
            Exit Sub
        End If
        Dim ans As MsgBoxResult = MsgBox("Backup Server databases to local Workstation ? ", MsgBoxStyle.YesNo, "Confirm...")
        If ans = MsgBoxResult.Yes Then
            lblStart.Text = Now.ToString("hh:mm:ss tt")
            copyfromserver()
        End If
    End Sub

    ''' <summary>
    ''' Resets the bars and marks the parent as processing before starting the chain. The completed
    ''' flags are left as they are, so already finished files are not copied again.
    ''' </summary>
    Private Sub copyfromserver()
        btnConnect.Enabled = False
        btnStart.Enabled = False
        btnCancel.Enabled = True
        prgPrimary.Value = 0
        prgTransaction.Value = 0
        prgReference.Value = 0
        prgCustom.Value = 0
        prgPrimary.Enabled = True
        prgTransaction.Enabled = True
        prgCustom.Enabled = True
        prgReference.Enabled = True
        ChangeText(lblStatus, "")
        lblFinish.Text = ""
        Me.ParentForm.Tag = "Processing"
        runNextProcess()
    End Sub

    ''' <summary>
    ''' Starts the first file that is checked and not yet completed, in the fixed order primary,
    ''' transaction, reference, custom, and then returns. The next call comes from DataCallResult on
    ''' that file's "completed" event. When nothing is left, it shows completion and turns Start
    ''' into Close.
    ''' </summary>
    Private Sub runNextProcess()
        Dim result As String = ""
        ' Lets a pending Cancel click run before cancelProcess is checked.
        Application.DoEvents()
        If cancelProcess Then
            ChangeText(lblStatus, "Process Cancelled...")
            Me.ParentForm.Tag = ""
            ChangeEnabled(btnConnect, True)
            ChangeEnabled(btnStart, False)
            ChangeEnabled(btnCancel, False)
            Exit Sub
        End If
        If chkPrimary.Checked And Not primaryCompleted Then

            ChangeText(lblStatus, "Copying Primary Database ...")
            asyncWB.serverIP = _serverIP
            asyncWB.serverFolderName = _serverfoldername
            asyncWB.serverFileName = "pbs.mdb"
            asyncWB.localFolderName = _localfolderName
            asyncWB.localFileName = "pbs.mdb"
            asyncWB.localFileSize = primaryFileSize
            asyncWB.bufferLength = bufferLen
            asyncWB.pbsDateDt = pbsDateDT
            asyncWB.BusName = busName
            ' Clears any earlier cancel left on the shared transfer object so that the new file is
            ' not stopped at once.
            asyncWB.cancelProcess = False
            asyncWB.encryptLocalFile = chkEncrypt.Checked
            asyncWB.compressData = chkRemoteServer.Checked
            ' The drive copy is requested only when the checkbox is on and a drive is chosen; Text
            ' > "" is true for any non-empty text.
            If chkUSBCopy.Checked And cmbCopyToUSB.Text > "" Then
                asyncWB.USBDrive = cmbCopyToUSB.Text
            Else
                asyncWB.USBDrive = ""
            End If
            asyncWB.downloadServerBackup()
            Exit Sub

        ElseIf chkTransaction.Checked And Not transactionCompleted Then

            ChangeText(lblStatus, "Copying Transaction Database ...")
            asyncWB.serverIP = _serverIP
            asyncWB.serverFolderName = _serverfoldername
            asyncWB.serverFileName = "pbo.mdb"
            asyncWB.localFolderName = _localfolderName
            asyncWB.localFileName = "pbo.mdb"
            asyncWB.localFileSize = transactionFileSize
            asyncWB.bufferLength = bufferLen
            asyncWB.pbsDateDt = pbsDateDT
            asyncWB.cancelProcess = False
            asyncWB.BusName = busName
            asyncWB.encryptLocalFile = chkEncrypt.Checked
            asyncWB.compressData = chkRemoteServer.Checked
            If chkUSBCopy.Checked And cmbCopyToUSB.Text > "" Then
                asyncWB.USBDrive = cmbCopyToUSB.Text
            Else
                asyncWB.USBDrive = ""
            End If
            asyncWB.downloadServerBackup()
            Exit Sub

        ElseIf chkReference.Checked And Not referenceCompleted Then

            ChangeText(lblStatus, "Copying Reference Database ...")
            asyncWB.serverIP = _serverIP
            asyncWB.serverFolderName = _serverfoldername
            asyncWB.serverFileName = "pbsref.mdb"
            asyncWB.localFolderName = _localfolderName
            asyncWB.localFileName = "pbsref.mdb"
            asyncWB.localFileSize = referenceFileSize
            asyncWB.bufferLength = bufferLen
            asyncWB.pbsDateDt = pbsDateDT
            asyncWB.cancelProcess = False
            asyncWB.BusName = busName
            asyncWB.encryptLocalFile = chkEncrypt.Checked
            asyncWB.compressData = chkRemoteServer.Checked
            If chkUSBCopy.Checked And cmbCopyToUSB.Text > "" Then
                asyncWB.USBDrive = cmbCopyToUSB.Text
            Else
                asyncWB.USBDrive = ""
            End If
            asyncWB.downloadServerBackup()
            Exit Sub

        ElseIf chkCustom.Checked And Not customCompleted Then

            ChangeText(lblStatus, "Copying Custom Reports ...")
            asyncWB.serverIP = _serverIP
            asyncWB.serverFolderName = _serverfoldername
            asyncWB.serverFileName = "myrpt.mdb"
            asyncWB.localFolderName = _localfolderName
            asyncWB.localFileName = "myrpt.mdb"
            asyncWB.localFileSize = customFileSize
            asyncWB.bufferLength = bufferLen
            asyncWB.pbsDateDt = pbsDateDT
            asyncWB.cancelProcess = False
            asyncWB.BusName = busName
            asyncWB.encryptLocalFile = chkEncrypt.Checked
            asyncWB.compressData = chkRemoteServer.Checked
            If chkUSBCopy.Checked And cmbCopyToUSB.Text > "" Then
                asyncWB.USBDrive = cmbCopyToUSB.Text
            Else
                asyncWB.USBDrive = ""
            End If
            asyncWB.downloadServerBackup()
            Exit Sub

        End If

        ChangeText(lblStatus, "Completed...")
        Me.ParentForm.Tag = ""
        ChangeButtonImage(btnStart, Nothing)
        ChangeText(btnStart, "Close")
        ChangeEnabled(btnStart, True)
        ChangeEnabled(btnCancel, False)
        ChangeText(lblFinish, Now.ToString("hh:mm:ss tt"))

    End Sub

    ''' <summary>
    ''' Events are expected as "type:property:value", for example "primary:increment:1", and
    ''' messages with fewer than three parts are ignored. Only the third part is used as text and
    ''' value, so anything after a further colon is dropped.
    ''' </summary>
    Private Sub DataCallResult(ByVal status As String) Handles asyncWB.WorkStationBackupEvent
        Dim statusType As String
        Dim statusText As String
        Dim statusProperty As String
        Dim statusVal As Integer
        Application.DoEvents()

        If status.Split(":").Length > 2 Then
            statusType = LCase(status.Split(":")(0))
            statusProperty = LCase(status.Split(":")(1))
            statusText = status.Split(":")(2)
            statusVal = Val(status.Split(":")(2))
            ' A cancel property takes effect whatever the type is, and it returns the control to
            ' the connected-but-idle state.
            If statusProperty = "cancel" Then
                ChangeText(lblStatus, "Process Cancelled...")
                Me.ParentForm.Tag = ""
                btnConnect.Enabled = True
                btnStart.Enabled = False
                btnCancel.Enabled = False
                Exit Sub
            End If

            ' Info events only update the status text; the value part is shown as is.
            If statusType = "info" Then
                ChangeText(lblStatus, statusText)
                Exit Sub
            End If

            ' An error, given either as type or as property, re-enables Start so the user can
            ' retry; files already completed are skipped on the next run.
            If statusProperty = "error" Or statusType = "error" Then
                ChangeText(lblStatus, "Error  ..." & statusText)
                Me.ParentForm.Tag = ""
                ChangeEnabled(btnStart, True)
                ChangeEnabled(btnCancel, False)
                Exit Sub
            End If


            If statusType = "primary" Then
                If statusProperty = "increment" Then
                    showProgress(prgPrimary, statusProperty, statusVal)
                    ChangeText(lblStatus, "Copying Primary Database ... ")
                End If
                ' Completion fills the bar, records the flag before the call, and then calls
                ' runNextProcess, which starts the next file. Setting the flag first stops the
                ' same file from being chosen again.
                If statusProperty = "completed" Then
                    primaryCompleted = True
                    showProgress(prgPrimary, "value", prgPrimary.Maximum)
                    runNextProcess()
                    Exit Sub
                End If
            End If

            If statusType = "transaction" Then
                If statusProperty = "increment" Then
                    showProgress(prgTransaction, statusProperty, statusVal)
                    ChangeText(lblStatus, "Copying Transaction Database ...")
                End If
                If statusProperty = "completed" Then
                    showProgress(prgTransaction, "value", prgTransaction.Maximum)
                    transactionCompleted = True
                    runNextProcess()
                    Exit Sub
                End If
            End If

            If statusType = "reference" Then

                If statusProperty = "increment" Then
                    showProgress(prgReference, statusProperty, statusVal)
                    ChangeText(lblStatus, "Copying Reference Database ... ")
                End If
                If statusProperty = "completed" Then
                    showProgress(prgReference, "value", prgReference.Maximum)
                    referenceCompleted = True
                    runNextProcess()
                    Exit Sub
                End If

            End If

            If statusType = "custom" Then

                If statusProperty = "increment" Then
                    showProgress(prgCustom, statusProperty, statusVal)
                    ChangeText(lblStatus, "Copying Custom Database ... ")
                End If
                If statusProperty = "completed" Then
                    showProgress(prgCustom, "value", prgCustom.Maximum)
                    customCompleted = True
                    runNextProcess()
                    Exit Sub
                End If

            End If

            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Routes a property name to the matching thread-marshalled setter. Exceptions are swallowed,
    ''' for example when a value lies outside the bar's range, so that a bad event cannot break the
    ''' chain.
    ''' </summary>
    Private Sub showProgress(ByVal prg As ProgressBar, ByVal statusProperty As String, ByVal statusVal As Integer)
        Try
            If Mid(statusVal, 1, 1) = "!" Then
                Dim i As String = ""
            End If
            If statusProperty = "maximum" Then ChangeMaximum(prg, statusVal)
            If statusProperty = "value" Then ChangeValue(prg, statusVal)
            If statusProperty = "increment" Then ChangeIncrement(prg, statusVal)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub ClientFromServerCopy_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        resizeControls()
        ' mToken is taken from parentmtoken only when it has not already been set.
        If mToken = "" Then mToken = parentmtoken

        ' With no server IP supplied, the control defaults to localhost and c:\pbsvb, which
        ' replaces any dbLocation set before loading.
        If _serverIP = "" Then
            _serverIP = "localhost"
            _dbLocation = "c:\pbsvb"
        End If

        txtServerIP.Text = _serverIP
        txtDB.Text = _dbLocation
        ' The server folder is taken from the DB location at load and again on connect.
        _serverfoldername = _dbLocation
        ' All four files start selected; Connect may later uncheck reference or custom when the
        ' server does not list them.
        chkPrimary.Checked = True
        chkTransaction.Checked = True
        chkReference.Checked = True
        chkCustom.Checked = True
        showAvailableDrives()
    End Sub


    ''' <summary>
    ''' The form flag stops runNextProcess from starting another file, and the transfer object's
    ''' flag is passed to the file in progress.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Dim ans As MsgBoxResult = MsgBox("Cancel Workstation Backup?", MsgBoxStyle.YesNo, "Confirm...")
        If ans = MsgBoxResult.Yes Then
            cancelProcess = True
            asyncWB.cancelProcess = True
        End If
    End Sub

    ''' <summary>
    ''' The height ratio of txtServerIP to txtResize serves as the display scale. Above 1.2, the
    ''' drive list font is scaled up, for example 8.25 × 1.5 = 12.375, Int gives 12, plus 1 gives
    ''' 13.
    ''' </summary>
    Private Sub resizeControls()
        Dim resizeFactor As Single
        resizeFactor = txtServerIP.Size.Height / txtResize.Size.Height
        If resizeFactor > 1.2 Then
            Dim targetFont As System.Drawing.Font = cmbCopyToUSB.Font
            Dim intFont As Single = 0
            Dim nextFont As Single = 0
            intFont = targetFont.Size
            nextFont = Int(intFont * resizeFactor) + 1
            cmbCopyToUSB.Font = New System.Drawing.Font(targetFont.Name, nextFont, System.Drawing.FontStyle.Regular)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the drive list, so a drive inserted after loading can be picked; this also
    ''' reselects the first drive and rechecks USB copy.
    ''' </summary>
    Private Sub btnDetect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDetect.Click
        showAvailableDrives()
    End Sub
End Class
