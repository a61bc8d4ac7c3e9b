' Runs a database optimise or re-index from a hosted form, working against a server address and a
' database folder. Connecting reads the database version, file sizes, stored settings and business
' info into the controls, and a typed password then unlocks the actions. The chosen options are
' copied onto optDB, whose BuildDatabase or ReIndexDatabase runs on its own thread for localhost
' and inline otherwise. Results come back as status text through OptimiseDBEvent into
' DataCallResult, which may start generateAnalysisFile. Because that text can arrive off the UI
' thread, every control update goes through the Change* helpers.
Option Compare Text

Imports System.Threading
Imports System.Windows.Forms
Imports System.IO
Imports System.Data
Imports PDFPrintingNet
Imports GemBox.Spreadsheet
Imports System.Globalization

Public Class Optimise

    'Delegates, methods and functions for updating controls from threads
    Delegate Sub ChangeTextDelegate(ByVal ctrl As Control, ByVal text As String)
    ''' <summary>
    ''' Each delegate matches one marshalling helper below, so that helper can re-invoke itself on
    ''' the control's owning thread.
    ''' </summary>
    Delegate Sub ChangeVisibilityDelegate(ByVal ctrl As Control, ByVal bool As Boolean)
    Delegate Sub ChangeButtonImageDelegate(ByVal ctrl As Button, ByVal img As Image)
    Delegate Sub ChangeIncrementDelegate(ByVal ctrl As Control, ByVal value As Integer)
    Delegate Sub ChangeValueDelegate(ByVal ctrl As Control, ByVal value As Integer)
    Delegate Sub ChangeMaximumDelegate(ByVal ctrl As Control, ByVal value As Integer)
    Delegate Sub ChangeStyleDelegate(ByVal ctrl As Control, ByVal style As ProgressBarStyle)
    Delegate Sub ChangeEnabledDelegate(ByVal ctrl As Control, ByVal bool As Boolean)
    Delegate Sub msgBoxDelegate(ByVal msg As String)

    ''' <summary>
    ''' These auto-properties are read and written through their backing fields _DBLocation and
    ''' _ServerIP across the class. VB identifiers ignore case, so _ServerIP is the field behind
    ''' serverIP.
    ''' </summary>
    Public Property DBLocation As String
    Public Property serverIP As String
    Public Property user As String
    Public Property parentmtoken As String
    ''' <summary>
    ''' Shared scratch values that hold the request string and raw reply of the latest server call.
    ''' Every handler overwrites them, so they mean nothing between calls.
    ''' </summary>
    Dim dxResult As String, param As String
    Dim oldSize As Long = 0
    Dim newSize As Long = 0

    Dim myFile As FileInfo
    Dim dbPwd As String = "<DB_PASSWORD>"
    Dim CashCust As String
    ''' <summary>
    ''' Current business date read from Info on connect. It is the base for the file-history cut-off
    ''' and is passed to optDB as dbDate.
    ''' </summary>
    Dim PbsDate As Date
    Dim FileHistoryYear As Integer
    Dim FileHistoryDate As String = ""
    ''' <summary>
    ''' Number of years of history to keep. It is loaded from the global optimise_fileyears setting
    ''' on connect and changed by cmbFileHistory, with 0 meaning history filing is off.
    ''' </summary>
    Dim Optimise_FileYears As Integer = 0
    ''' <summary>
    ''' Set only at the end of a successful connect. Until then, cmbFileHistory selection changes
    ''' are ignored.
    ''' </summary>
    Dim dbConnected As Boolean = False
    ''' <summary>
    ''' Access format code sent to optDB: 16, 32 or 64. It is set from the server's version reply on
    ''' connect, or by picking an entry in cmbDBVersion.
    ''' </summary>
    Dim dbVersion As Integer
    Dim Activated999 As Boolean = False
    Dim DB_LANG_GENERAL As String = ";LANGID=0x0809;CP=1252;COUNTRY=0"
    ''' <summary>
    ''' Cleared on every connect and handed to optDB by reference, so optDB works on the same list
    ''' instance.
    ''' </summary>
    Dim lstParamRetryAttemps As New List(Of String)

    ''' <summary>
    ''' WithEvents lets DataCallResult subscribe to this instance's OptimiseDBEvent. The instance is
    ''' created once per form, so option values from an earlier run stay on it until they are
    ''' reassigned.
    ''' </summary>
    Private WithEvents optDB As New OptimiseDatabase

    Private tProcess As System.Threading.Thread

    ''' <summary>
    ''' Sets a control's text from any thread. Off the UI thread it calls itself again through
    ''' Invoke, which blocks until the UI thread has applied it. DoEvents then lets the label
    ''' repaint during long synchronous work.
    ''' </summary>
    Private Sub ChangeText(ByVal ctrl As Control, ByVal text As String)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeTextDelegate(AddressOf ChangeText), ctrl, text)
        Else
            ctrl.Text = text
            Application.DoEvents()
        End If
    End Sub

    Private Sub ChangeEnabled(ByVal ctrl As Control, ByVal bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeEnabledDelegate(AddressOf ChangeEnabled), ctrl, bool)
        Else
            ctrl.Enabled = bool
        End If
    End Sub

    Private Sub ChangeVisibility(ByVal ctrl As Control, ByVal bool As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeVisibilityDelegate(AddressOf ChangeVisibility), ctrl, bool)
        Else
            ctrl.Visible = bool
        End If
    End Sub

    Private Sub ChangeStyle(ByVal ctrl As ProgressBar, ByVal style As ProgressBarStyle)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeStyleDelegate(AddressOf ChangeStyle), ctrl, style)
        Else
            ctrl.Style = style
        End If
    End Sub

    ''' <summary>
    ''' Falls back to localhost and the default folder only when no server address was supplied.
    ''' Every option that needs database information stays disabled until btnConnect succeeds.
    ''' </summary>
    Private Sub BuildDb_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        resizeControls()
        If _ServerIP = "" Then
            _ServerIP = "localhost"
            _DBLocation = "c:\pbsvb"
        End If

        txtServerIP.Text = _ServerIP
        txtDB.Text = _DBLocation

        ' Takes the token from the parent only when none is already set.
        If mToken = "" Then
            mToken = parentmtoken
        End If
        chkReIndexDB.Enabled = False
        chkReIndexDB.Checked = False
        chkStat24.Visible = False

        chkRemoveInactiveProducts.Enabled = False
        chkOptimise.Enabled = False
        chk999.Enabled = False

        cmbFileHistory.Enabled = False
        chkYearHistoryActivated.Enabled = False

        If InStr(LCase(Application.StartupPath), "debug") > 0 Then

        End If
    End Sub

    Private Sub txtPassWord_TextChanged(sender As Object, e As EventArgs) Handles txtPassWord.TextChanged
        passwordChanged()
    End Sub

    ''' <summary>
    ''' Called on every keystroke and again after connect. It never re-disables anything, so once a
    ''' keyword has enabled the buttons they stay enabled for the session. Containing either base
    ''' keyword anywhere in the text enables rebuild and re-index. An exact match of an extended
    ''' keyword makes chkOptimise editable and resets file history to "Do Not File History", locking
    ''' that choice. chk999 becomes editable only when it is unchecked and chkOptimise is checked.
    ''' </summary>
    Private Sub passwordChanged()
        If InStr(LCase(txtPassWord.Text), "optimise") > 0 Or InStr(LCase(txtPassWord.Text), "pbsadmin") > 0 Then
            cmdRebuild.Enabled = True
            cmdReIndex.Enabled = True
        End If
        If LCase(txtPassWord.Text) = "pbsadmin999" Or LCase(txtPassWord.Text) = "optimise999" Then
            If chk999.Checked = False And chkOptimise.Checked = True Then
                chk999.Enabled = True
            End If
            chkOptimise.Enabled = True
            cmbFileHistory.SelectedIndex = 0
            cmbFileHistory.Enabled = False
            chkYearHistoryActivated.Enabled = False

        End If
        If LCase(txtPassWord.Text) = "pbsadmin64" Or LCase(txtPassWord.Text) = "optimise64" Then
        End If

    End Sub


    ''' <summary>
    ''' Loads everything the optimise run needs, in order: server version, the sizes of both .mdb
    ''' files, the global optimise settings, and business info. Any reply starting with "!" is
    ''' thrown and lands in the Catch. The Catch shows the message, disables both action buttons and
    ''' enables the unlock label. dbConnected is set only if every step passed.
    ''' </summary>
    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Try
            If txtDB.Text = "" Then
                MsgBox("First enter Database Location...")
                Exit Sub
            End If
            ' Clears the busy marker on the hosting form.
            ParentForm.Tag = ""
            lblStatus.Text = "Connecting..."
            Application.DoEvents()
            _DBLocation = txtDB.Text
            lstParamRetryAttemps.Clear()

            'Check server PBS version
            param = "f=getdbversion&lcn=" & _DBLocation & "&db=pbs.mdb"
            ' A "!" as the first character is the server's error convention, used for every reply
            ' in this class.
            dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            Else
            End If
            chk25.Checked = False
            chk35.Checked = False
            chk40.Checked = False

            ' The reply is read with Val, then Int. A reply of "2" gives dbVersion 16, "3" gives
            ' 32, and any value of 4 or more (for example "4.1", read as 4) gives 64. A
            ' non-numeric reply reads as 0 and leaves dbVersion unchanged from before.
            If Int(Val(dxResult)) = 2 Then
                chk25.Checked = True
                chkReIndexDB.Checked = False
                chkReIndexDB.Enabled = True
                cmdReIndex.Enabled = False
                dbVersion = 16
            End If
            If Int(Val(dxResult)) = 3 Then
                chkReIndexDB.Checked = False
                chkReIndexDB.Enabled = True
                chk35.Checked = True
                cmdReIndex.Enabled = False
                dbVersion = 32
            End If
            If Int(Val(dxResult)) >= 4 Then
                chkReIndexDB.Checked = False
                chkReIndexDB.Enabled = True
                chk40.Checked = True
                cmdReIndex.Enabled = False
                dbVersion = 64
            End If

            'Get Current DB File Size	
            param = "f=getfilelistdx&lcn=" & _DBLocation & "&fle=pbs.mdb"
            dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            Else
            End If

            Dim dt As DataTable
            dt = NetObj.CreateDataTableFromDX(dxResult)
            ' Column 1 of the first row holds the file size. The format adds thousands separators,
            ' so 1234567 shows as "1,234,567". Because every placeholder is #, a size of 0 shows
            ' as an empty string.
            txtPBSFileSize.Text = Val(dt.Rows(0)(1)).ToString("##,###,###,###")

            param = "f=getfilelistdx&lcn=" & _DBLocation & "&fle=pbo.mdb"
            dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            Else
            End If

            dt = NetObj.CreateDataTableFromDX(dxResult)
            txtPBOFileSize.Text = Val(dt.Rows(0)(1)).ToString("##,###,###,###")

            'GET OPTIMISE DAYS from USERLIST	
            Dim ds2 As New DataSet
            Dim sql As String = "Select uid,username,field,value from userlist where username ='global' and field like 'optimise_*'"

            ' Errors from this call are reported through the DataSetName rather than a string
            ' reply, hence the check on DataSetName.
            ds2 = NetObj.GetPBSDataDS(sql, _DBLocation, "pbs.mdb", 0, True, _ServerIP, "", True, "")
            If Mid(ds2.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds2.DataSetName)
            Else
            End If

            Dim i As Integer = 0
            ' Only the optimise_fileyears setting is used. If it appears more than once, the last
            ' row read wins.
            For i = 0 To ds2.Tables(0).Rows.Count - 1
                Select Case LCase(ds2.Tables(0).Rows(i)("field"))
                    Case "optimise_fileyears"
                        Optimise_FileYears = Val(ds2.Tables(0).Rows(i)("value"))
                End Select
            Next

            Dim ds As New DataSet
            Dim sqlSt As String = "Select PbsDate,Name,Activated999,OptimiseDB,CashCust,YearHistoryActivated,FileHistory from Info,Businfo"

            ds = NetObj.GetPBSDataDS(sqlSt, _DBLocation, "pbs.mdb", 0, True, _ServerIP, "", True, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If

            ' Only the first row of the Info/Businfo join is read. This assumes each table holds a
            ' single row.
            PbsDate = ds.Tables(0).Rows(0)("PbsDate")
            txtName.Text = ds.Tables(0).Rows(0)("Name")

            lblPbsDate.Text = ds.Tables(0).Rows(0)("PbsDate")

            If ds.Tables(0).Rows(0)("OptimiseDB") = True Then
                chkOptimise.Checked = True
            Else
                chkOptimise.Checked = False
            End If

            If ds.Tables(0).Rows(0)("Activated999") = True Then
                chk999.Checked = True
                Activated999 = True
            Else
                Activated999 = False
                chk999.Checked = False
            End If

            ' The year-history check box reflects only whether a years value is stored. The combo
            ' below maps 5, 4, 3 and 2 years to indexes 1 to 4, and any other value leaves it on
            ' "Do Not File History".
            chkYearHistoryActivated.Enabled = True
            cmbFileHistory.Enabled = True
            If Optimise_FileYears > 0 Then
                chkYearHistoryActivated.Checked = True
            Else
                chkYearHistoryActivated.Checked = False
            End If


            ' Items are rebuilt on every connect. dbConnected is still False on the first connect,
            ' so setting SelectedIndex here does not run cmbFileHistory_SelectedIndexChanged.
            cmbFileHistory.Items.Clear()
            cmbFileHistory.Items.Add("Do Not File History")
            cmbFileHistory.Items.Add("File 60+ Month History")
            cmbFileHistory.Items.Add("File 48+ Month History")
            cmbFileHistory.Items.Add("File 36+ Month History")
            cmbFileHistory.Items.Add("File 24+ Month History")
            cmbFileHistory.SelectedIndex = 0
            If Optimise_FileYears = 5 Then
                cmbFileHistory.SelectedIndex = 1
            ElseIf Optimise_FileYears = 4 Then
                cmbFileHistory.SelectedIndex = 2
            ElseIf Optimise_FileYears = 3 Then
                cmbFileHistory.SelectedIndex = 3
            ElseIf Optimise_FileYears = 2 Then
                cmbFileHistory.SelectedIndex = 4
            End If

            cmbDBVersion.Items.Clear()
            cmbDBVersion.Items.Add("DB Version 2.5")
            cmbDBVersion.Items.Add("DB Version 3.5")
            cmbDBVersion.Items.Add("DB Version 4.0")

            chkRemoveInactiveProducts.Enabled = True
            txtPassWord.Enabled = True
            txtPassWord.Focus()
            txtPassWord.Select()
            ' Re-applies any keyword already typed, now that the version and stored settings are
            ' known.
            passwordChanged()
            lblStatus.Text = ""
            dbConnected = True

        Catch ex As Exception
            lblStatus.TextAlign = ContentAlignment.MiddleLeft
            lblStatus.Text = ex.Message
            lblStatus.BackColor = Color.LightYellow
            cmdRebuild.Enabled = False
            cmdReIndex.Enabled = False
            txtPassWord.Enabled = True
            lblUnlockDB.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Writes one field/value pair into the global row of userlist through the server's key-value
    ''' update request. The reply is stored in dxResult but is not checked.
    ''' </summary>
    Private Sub saveOptimiseSettings(ByVal dxfield As String, ByVal dxvalue As String)
        param = "f=updatekeyvalues&lcn=" & _DBLocation & "&db=pbs.mdb&dxtable=userlist&dxsearchfield=username&dxsearchvalue=global&dxfield=" & dxfield & "&dxvalue=" & dxvalue
        dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))

    End Sub

    ''' <summary>
    ''' The same button also closes the host form once a run has finished and DataCallResult has
    ''' relabelled it "Close".
    ''' </summary>
    Private Sub btnRebuildDB_Click(sender As Object, e As EventArgs) Handles cmdRebuild.Click

        If cmdRebuild.Text = "Close" Then
            ParentForm.Tag = ""
            ParentForm.Close()
            Exit Sub
        End If
        ' Any of three keywords anywhere in the text allows an optimise.
        If InStr(LCase(txtPassWord.Text), "pbsadmin") = 0 And InStr(LCase(txtPassWord.Text), "optimise") = 0 And InStr(LCase(txtPassWord.Text), "pbsundo") = 0 Then
            MsgBox("Please enter a valid password first ...")
            Exit Sub
        End If

        Dim message As String
        Dim myResult As MsgBoxResult

        Dim bPeachOnlineActive As Boolean = False
        param = "f=detectV9Process"
        ' The server reply is assigned straight to a Boolean. It decides whether the confirmation
        ' warns that running processes will be closed, and whether the close request is sent after
        ' the user confirms.
        bPeachOnlineActive = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
        If bPeachOnlineActive = False Then
            message = "Optimise Database? (All database access will be locked while process runs.)"
        Else
            message = "Optimise Database? (***ALL Northbay V9 processes will be closed and database access will be locked while process runs.)"
        End If
        If chkRemoveInactiveProducts.Checked Then
            message = message + vbCrLf + vbCrLf + "(ALL products with no stock levels, orders or 24 months statistics will be deleted and added to the Reference file.) "
        End If
        myResult = MsgBox(message, MsgBoxStyle.YesNo, "Confirm...")
        If myResult = MsgBoxResult.No Then
            Exit Sub
        End If
        Dim bPeachOnlineClosed As Boolean = False
        If bPeachOnlineActive Then
            param = "f=closeV9Process"
            bPeachOnlineClosed = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
        End If
        btnConnect.Enabled = False
        chkReIndexDB.Enabled = False
        chkOptimise.Enabled = False
        chk999.Enabled = False

        cmbFileHistory.Enabled = False
        cmbDBVersion.Enabled = False
        chkYearHistoryActivated.Enabled = False
        ' The entered keyword is kept in the Tag, so DataCallResult and picCaption_Click can still
        ' check it after the box is cleared and locked for the run.
        txtPassWord.Tag = txtPassWord.Text
        txtPassWord.Text = ""
        txtPassWord.Enabled = False
        chkRemoveInactiveProducts.Enabled = False

        txtStartTime.Text = Now.ToString("hh:mm:ss tt")

        ' The cut-off is 72 months back plus 12 per combo index. Index 1 gives 60 months before
        ' PbsDate, index 2 gives 48, and index 4 gives 24. The date is formatted as text for
        ' optDB.
        If cmbFileHistory.SelectedIndex > 0 And chkYearHistoryActivated.Checked = True Then
            Dim d As Date
            d = DateAdd(DateInterval.Month, -72 + (cmbFileHistory.SelectedIndex * 12), PbsDate)
            FileHistoryDate = d.ToString("dd/MMM/yyyy")
        Else
            FileHistoryDate = ""
        End If

        cmdRebuild.Enabled = False
        cmdReIndex.Enabled = False


        optDB.FileYears = Optimise_FileYears
        optDB.FileHistoryDate = FileHistoryDate
        optDB.dbDate = PbsDate
        optDB.Post24Months = False
        optDB.sortBatch = False
        optDB.DatabaseLocation = _DBLocation
        optDB.serverIP = _ServerIP
        Dim HttpStr As String = "http://"
        If InStr(LCase(_ServerIP), "http") = 1 Then
            HttpStr = ""
        End If
        optDB.uploadURL = HttpStr + _ServerIP + "/peachonline/peachonlineserver.aspx"
        optDB.OptimiseDB = chkOptimise.Checked
        optDB.reIndexDB = chkReIndexDB.Checked
        optDB.Activated999 = Activated999
        optDB.Use999 = chk999.Checked
        optDB.dbVersion = dbVersion
        optDB.reindexOnly = False
        optDB.dbRenamed = False
        optDB.removeInactiveProducts = chkRemoveInactiveProducts.Checked
        optDB.lstParamRetryAttemps = lstParamRetryAttemps

        prgOptimise.MarqueeAnimationSpeed = 20
        prgOptimise.Value = 0
        prgOptimise.Enabled = True
        ' The value is filled first, then the style is switched to Marquee, so the bar animates
        ' for the whole run.
        ChangeValue(prgOptimise, 100)
        ChangeStyle(prgOptimise, ProgressBarStyle.Marquee)
        ' A local database runs on a separate STA thread with en-AU culture, so dates and numbers
        ' inside the build are formatted the same way whatever the machine's culture. The UI stays
        ' responsive, and ParentForm.Tag marks the form busy. Any other address runs the build
        ' synchronously on the UI thread.
        If _ServerIP = "" Or LCase(_ServerIP) = "localhost" Then
            tProcess = New System.Threading.Thread(New ParameterizedThreadStart(Sub(pValue) optDB.BuildDatabase(pValue)))
            tProcess.SetApartmentState(ApartmentState.STA)
            tProcess.CurrentCulture = New CultureInfo("en-AU")
            ParentForm.Tag = "Processing"
            tProcess.Start(dbVersion)
        Else
            optDB.BuildDatabase(dbVersion)

        End If
    End Sub

    ''' <summary>
    ''' Status text from optDB and generateAnalysisFile is routed by content, checked in three
    ''' independent tests. An initial "!" means failure: the database is unlocked and recovered, and
    ''' the user is told they can retry. Text containing "completed" refreshes the new file sizes.
    ''' After an optimise it also starts the analysis, and only after a re-index does it switch the
    ''' button to Close. "analysis file finished" ends the session.
    ''' </summary>
    Private Sub DataCallResult(ByVal status As String) Handles optDB.OptimiseDBEvent
        '[if failed or successed]
        ChangeText(lblStatus, status)

        If Mid(status, 1, 1) = "!" Then
            ChangeStyle(prgOptimise, ProgressBarStyle.Blocks)
            ChangeEnabled(prgOptimise, False)
            ChangeValue(prgOptimise, 0)

            ' An empty server address unlocks through the local call. Recovery, however, is always
            ' requested from the server.
            If serverIP = "" Then	'LocalForm
                dxResult = NetObj.UnLockDatabase(_DBLocation)
            Else
                param = "f=unlockdatabase&lcn=" + _DBLocation
                dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
            End If
            param = "f=recoverdatabases&lcn=" + _DBLocation
            dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))

            ChangeText(lblStatus, "")
            ParentForm.Tag = ""
            Dim msg As String = ""

            msg += "Optimise has encountered an Error : " & status & vbCrLf
            msg += "If error persists please advise Northbay Systems." & vbCrLf & vbCrLf
            msg += "You may now close Optimise Database, or try again ..."
            MsgBox(msg)
            ' Only Connect is re-enabled, so a retry must start again from connecting.
            ChangeEnabled(btnConnect, True)
        End If

        If InStr(LCase(status), "completed") > 0 Then
            ParentForm.Tag = ""
            Call getNewFileSize()
            ChangeText(txtFinishTime, Now.ToString("hh:mm:ss tt"))

            ' Completion of an optimise, with no "re-index" in the text, hands over to
            ' generateAnalysisFile. That method finishes by calling back here with "Analysis file
            ' finished...", which reaches the last block.
            If InStr(LCase(status), "re-index") = 0 Then
                Call generateAnalysisFile()
                Exit Sub
            End If

            ChangeText(cmdRebuild, "Close")
            ChangeEnabled(cmdRebuild, True)
            ChangeVisibility(cmdReIndex, False)
            ChangeStyle(prgOptimise, ProgressBarStyle.Blocks)
            ChangeEnabled(prgOptimise, False)
        End If

        If InStr(LCase(status), "analysis file finished") > 0 Then
            ChangeText(lblStatus, "Completed...")
            ChangeText(cmdRebuild, "Close")
            ChangeEnabled(cmdRebuild, True)
            ChangeVisibility(cmdReIndex, False)
            ChangeStyle(prgOptimise, ProgressBarStyle.Blocks)
            ChangeEnabled(prgOptimise, False)
            ' The analysis link is revealed only when the keyword saved in the Tag contains the
            ' base admin keyword.
            If InStr(LCase(txtPassWord.Tag), "pbsadmin") > 0 Then

                ChangeVisibility(lblAnalysisFile, True)
            End If

        End If
    End Sub

    Private Sub ChangeValue(ByVal ctrl As ProgressBar, ByVal value As Integer)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New ChangeValueDelegate(AddressOf ChangeValue), ctrl, value)
        Else
            ctrl.Value = value
        End If
    End Sub
    ''' <summary>
    ''' Same two size lookups as in btnConnect_Click, but written through ChangeText because this
    ''' can run off the UI thread. Any failure is swallowed, leaving the new size boxes as they
    ''' were.
    ''' </summary>
    Private Sub getNewFileSize()
        Try
            param = "f=getfilelistdx&lcn=" & _DBLocation & "&fle=pbs.mdb"
            dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            Else
            End If

            Dim dt As DataTable
            dt = NetObj.CreateDataTableFromDX(dxResult)

            ChangeText(txtNewPBSFileSize, Val(dt.Rows(0)(1)).ToString("##,###,###,###"))

            param = "f=getfilelistdx&lcn=" & _DBLocation & "&fle=pbo.mdb"
            dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            Else
            End If

            dt = NetObj.CreateDataTableFromDX(dxResult)

            ChangeText(txtNewPBOFileSize, Val(dt.Rows(0)(1)).ToString("##,###,###,###"))
        Catch ex As Exception

        End Try

    End Sub

    Private Sub lblStatus_Click(sender As Object, e As EventArgs)
        MsgBox(lblStatus.Text)
    End Sub

    ''' <summary>
    ''' Scales the font of the combo and the password box to match the display. The ratio compares a
    ''' real text box with the txtResize reference. For example, heights of 30 and 20 give a ratio
    ''' of 1.5, which is over 1.2, so a font of 8.25 becomes Int(12.375) + 1 = 13. Ratios of 1.2 or
    ''' less leave the fonts unchanged.
    ''' </summary>
    Private Sub resizeControls()
        Dim fRatio As Single
        Dim fntSize As Single, myFont As Font
        Dim fntSize2 As Single
        fRatio = (txtServerIP.Size.Height) / txtResize.Size.Height 'Font ratio
        If fRatio > 1.2 Then
            myFont = cmbFileHistory.Font
            fntSize = myFont.Size
            fntSize2 = Int((fntSize * fRatio)) + 1
            cmbFileHistory.Font = New Drawing.Font(myFont.Name, fntSize2, FontStyle.Regular)
            txtPassWord.Font = New Drawing.Font(myFont.Name, fntSize2, FontStyle.Regular)
        End If
    End Sub

    ''' <summary>
    ''' Frees the database lock for a local folder (empty server address) or through the server
    ''' request otherwise. On success it clears the status and disables the label again.
    ''' </summary>
    Private Sub lblUnlockDB_Click(sender As Object, e As EventArgs)
        Try
            If _ServerIP = "" Then	'LocalForm
                dxResult = NetObj.UnLockDatabase(_DBLocation)
            Else
                param = "f=unlockdatabase&lcn=" & _DBLocation
                dxResult = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                MsgBox("Unlock Error: " & dxResult)
            Else
                lblStatus.Text = ""
                lblUnlockDB.Enabled = False

            End If
        Catch ex As Exception
            MsgBox("Unlock Error: " & dxResult)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors btnRebuildDB_Click with reindexOnly set and a different keyword set. It leaves
    ''' FileYears, the history date, the product-removal flag and the retry list on optDB as they
    ''' were from any earlier run.
    ''' </summary>
    Private Sub cmdReIndex_Click(sender As Object, e As EventArgs) Handles cmdReIndex.Click
        If cmdRebuild.Text = "Close" Then
            ParentForm.Tag = ""
            ParentForm.Close()
            Exit Sub
        End If
        If InStr(LCase(txtPassWord.Text), "pbsadmin") = 0 And InStr(LCase(txtPassWord.Text), "optimise") = 0 And InStr(LCase(txtPassWord.Text), "reindex") = 0 Then
            MsgBox("Please enter a valid password first ...")
            Exit Sub
        End If

        Dim message As String
        Dim myResult As MsgBoxResult

        Dim bPeachOnlineActive As Boolean = False
        param = "f=detectV9Process"
        bPeachOnlineActive = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
        If bPeachOnlineActive = False Then
            message = "Re-Index Database? (All database access will be locked while process runs.)"
        Else
            message = "Re-Index Database? (***ALL Northbay V9 processes will be closed and database access will be locked while process runs.)"
        End If
        myResult = MsgBox(message, MsgBoxStyle.YesNo, "Confirm...")
        If myResult = MsgBoxResult.No Then
            Exit Sub
        End If
        Dim bPeachOnlineClosed As Boolean = False
        If bPeachOnlineActive Then
            param = "f=closeV9Process"
            bPeachOnlineClosed = NetObj.GetServerDataDX(_ServerIP, fnKey(param))
        End If
        btnConnect.Enabled = False
        chkReIndexDB.Enabled = False
        chkOptimise.Enabled = False
        chk999.Enabled = False

        cmbFileHistory.Enabled = False
        txtPassWord.Enabled = False

        txtStartTime.Text = Now.ToString("hh:mm:ss tt")

        cmdRebuild.Enabled = False
        cmdReIndex.Enabled = False
        optDB.DatabaseLocation = _DBLocation
        optDB.serverIP = _ServerIP
        Dim HttpStr As String = "http://"
        If InStr(LCase(_ServerIP), "http") = 1 Then
            HttpStr = ""
        End If
        optDB.uploadURL = HttpStr + _ServerIP + "/peachonline/peachonlineserver.aspx"
        optDB.OptimiseDB = chkOptimise.Checked
        optDB.reIndexDB = chkReIndexDB.Checked
        optDB.Activated999 = Activated999
        optDB.Use999 = chk999.Checked
        optDB.reindexOnly = True
        optDB.dbVersion = dbVersion

        prgOptimise.MarqueeAnimationSpeed = 20
        prgOptimise.Value = 0
        prgOptimise.Enabled = True
        ChangeValue(prgOptimise, 100)
        ChangeStyle(prgOptimise, ProgressBarStyle.Marquee)
        If _ServerIP = "" Or LCase(_ServerIP) = "localhost" Then
            ' Same threading split as the optimise: its own STA thread with en-AU culture for
            ' localhost, inline on the UI thread otherwise.
            tProcess = New System.Threading.Thread(New ParameterizedThreadStart(Sub(pValue) optDB.ReIndexDatabase(pValue)))
            tProcess.SetApartmentState(ApartmentState.STA)
            tProcess.CurrentCulture = New CultureInfo("en-AU")
            ParentForm.Tag = "Processing"
            tProcess.Start(dbVersion)
        Else
            optDB.ReIndexDatabase(dbVersion)

        End If

    End Sub

    ''' <summary>
    ''' Maps the combo back to years: index 1 to 4 gives 5 to 2 years, and the year-history box is
    ''' ticked for any index but 0. Choosing index 0 unticks the box but leaves Optimise_FileYears
    ''' unchanged. btnRebuildDB_Click then sends no history date, because both checks there fail.
    ''' </summary>
    Private Sub cmbFileHistory_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFileHistory.SelectedIndexChanged
        If dbConnected = True Then
            If sender.selectedindex = 0 Then
                chkYearHistoryActivated.Checked = False
            Else
                chkYearHistoryActivated.Checked = True
            End If
            If sender.selectedindex = 1 Then
                Optimise_FileYears = 5
            End If
            If sender.selectedindex = 2 Then
                Optimise_FileYears = 4
            End If
            If sender.selectedindex = 3 Then
                Optimise_FileYears = 3
            End If
            If sender.selectedindex = 4 Then
                Optimise_FileYears = 2
            End If

        End If
    End Sub

    Private Sub chk25_Load(sender As Object, e As EventArgs) Handles chk25.Load

    End Sub

    Private Sub chk35_Load(sender As Object, e As EventArgs) Handles chk35.Load

    End Sub

    Private Sub cmbDBVersion_Click(sender As Object, e As EventArgs) Handles cmbDBVersion.Click

    End Sub

    ''' <summary>
    ''' Overrides the version read on connect. Indexes 0, 1 and 2 select 16, 32 and 64 and tick
    ''' re-index. The separate re-index button is enabled only for the two older formats.
    ''' </summary>
    Private Sub cmbDBVersion_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDBVersion.SelectedIndexChanged
        If sender.selectedindex = 0 Then
            chkReIndexDB.Enabled = True
            chkReIndexDB.Checked = True
            cmdReIndex.Enabled = True
            dbVersion = 16
        End If
        If sender.selectedindex = 1 Then
            chkReIndexDB.Enabled = True
            chkReIndexDB.Checked = True
            cmdReIndex.Enabled = True
            dbVersion = 32
        End If
        If sender.selectedindex = 2 Then
            chkReIndexDB.Enabled = True
            chkReIndexDB.Checked = True
            cmdReIndex.Enabled = False
            dbVersion = 64
        End If
    End Sub

    Private Sub lblAnalysisFile_Click(sender As Object, e As EventArgs) Handles lblAnalysisFile.Click
        generateAnalysisFile()
    End Sub
    ''' <summary>
    ''' Async Sub, so callers continue as soon as the first Await is reached. The body runs on a
    ''' thread-pool task, and DataCallResult("Analysis file finished...") runs after it whether or
    ''' not the task hit an error. The analysis compares counts in fixed local folders and needs the
    ''' optimise subfolder of the default folder to exist.
    ''' </summary>
    Public Async Sub generateAnalysisFile()
        'Generate Analysis
        'Locate DataBase file ...
        Dim oldDBPath As String = "c:\pbsvb\"
        Dim newDBPath As String = "c:\pbsvb\optimise\"

        Dim diChecker As DirectoryInfo = New DirectoryInfo(newDBPath)
        If diChecker.Exists = False Then
            MsgBox("UNABLE TO FIND OPTIMISE FOLDER IN C:\PBSVB")
            Exit Sub
        End If

        '[Delete out previous file if exists]
        Dim fiChecker As FileInfo = New FileInfo(newDBPath + "OptimiseAnalysis.xls")
        ' Only one analysis file is removed: the .xls if it exists, otherwise the .csv.
        If fiChecker.Exists = False Then

            fiChecker = New FileInfo(newDBPath + "OptimiseAnalysis.csv")
        End If
        If fiChecker.Exists = True Then
            fiChecker.Delete()
        End If
        fiChecker = New FileInfo(newDBPath + "Missing_PBS.mdb")
        If fiChecker.Exists = True Then
            fiChecker.Delete()
        End If
        fiChecker = New FileInfo(newDBPath + "Missing_PBO.mdb")
        If fiChecker.Exists = True Then
            fiChecker.Delete()
        End If
        fiChecker = New FileInfo(newDBPath + "Missing.txt")
        If fiChecker.Exists = True Then
            fiChecker.Delete()
        End If


        ' Everything inside runs on the thread pool. This is why control updates go through
        ' ChangeText, and why any error only sets the status text before the finish message is
        ' sent.
        Dim t As Task

        t = Task.Run(Async Function()

                         Try
                             ChangeText(lblStatus, "Generating Analysis File ...")
                             Application.DoEvents()

                             Dim dtUserSettings As DataTable
                             Dim comboCtl As String
                             Dim dxResult As String = ""
                             Dim param As String
                             Dim strSQLpbo As String = "", strSQLpbs As String = ""
                             Dim rpcUrl As String = If(InStr(LCase(_ServerIP), "http") = 1, "", "http://") & _ServerIP & "/peachonline/peachonlineserver.aspx"
                             Dim oldDBpboName As String = "PBS.MDB"
                             Dim oldDBpboLocation As String = "C:\PBSVB"
                             Dim newDBpboName As String = "PBS.MDB"
                             Dim newDBpboLocation As String = "C:\PBSVB\OPTIMISE"
                             Dim oldDBpbsName As String = "PBS.MDB"
                             Dim oldDBpbsLocation As String = "C:\PBSVB"
                             Dim newDBpbsName As String = "PBS.MDB"
                             Dim newDBpbsLocation As String = "C:\PBSVB\OPTIMISE"

                             param = "f=gettables&lcn=" & oldDBpbsLocation + "&db=" + oldDBpbsName + "&dxtable=userlist&dxsearchfield=username&dxsearchvalue=global"
                             dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                             dtUserSettings = NetObj.CreateDataTableFromDX(dxResult)
                             ' Global settings whose field begins with optimise_. The first match
                             ' is used below to decide which table stands in for JobLabel.
                             Dim rows As DataRow() = dtUserSettings.Select("field like 'optimise_%'")


                             oldDBpboName = "PBO.MDB"
                             oldDBpboLocation = "C:\PBSVB"
                             newDBpboName = "PBO.MDB"
                             newDBpboLocation = "C:\PBSVB\OPTIMISE"

                             'GET OLD PBS DATABASE STRUCTURE
                             param = "f=getfieldslist&fields=6&lcn=" & oldDBpbsLocation + "&db=" + oldDBpbsName
                             ' The parsed field lists are "/"-separated table entries. Each PBO
                             ' entry is further split on spaces, and its first token is the table
                             ' name.
                             dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                             strSQLpbs = NetObj.ParseFieldList(dxResult)

                             'GET NEW PBO DATABASE STRUCTURE
                             param = "f=getfieldslist&fields=6&lcn=" & newDBpboLocation + "&db=" + newDBpboName
                             dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                             strSQLpbo = NetObj.ParseFieldList(dxResult)

                             '[OPEN NEW CS in OPTIMISE FOLDER]
                             Dim lstTermsCollection As New List(Of SearchCriteriaControl.SearchCriteria)
                             Dim lstTableCollection As New List(Of String)
                             Dim lstmissingPBOAccounts As New List(Of String)
                             Dim lst As List(Of String)

                             '[CREATE CSV and ADD HEADER]

                             Dim sw As StreamWriter
                             ' Despite the .csv name, columns are separated by tabs and padded
                             ' with spaces. The header is written first, and one row follows per
                             ' table.
                             sw = New StreamWriter(newDBpboLocation + "\OptimiseAnalysis.csv")
                             Dim strData As String = ""
                             strData = "OLD FILE" + Space(4) + vbTab + "NEW FILE" + Space(4) + vbTab
                             strData += "OLD COUNT" + Space(4) + vbTab + "NEW COUNT" + vbTab
                             strData += "OLD FILE SIZE" + Space(4) + vbTab + "NEW FILE SIZE"
                             sw.WriteLine(strData)


                             ' The grid, data set and table built here are not written to. Only
                             ' the StreamWriter produces output.
                             Dim dblder As New DoubleBufferedDataGridView

                             Dim tableFields As String = "", selectStr As String = ""
                             Dim oldSql As String, newSQL As String, sqlTable As String
                             Dim oldDs As DataTable, newDS As DataTable
                             Dim oldSqlRows As Integer = 0, newSqlRows As Integer = 0
                             Dim oldFileSize As Long = 0, newFileSize As Long = 0

                             '[Split db files...PBS/PBO]
                             Dim strPBSlist As String() = strSQLpbs.Split("/")
                             Dim strPBOlist As String() = strSQLpbo.Split("/")
                             Dim i As Integer = 0
                             Dim ds As New DataSet
                             ds.DataSetName = "CSVFile"
                             Dim dt As New DataTable
                             dt.TableName = "FileComparison"
                             dt.Columns.Add("OLD_FILE")
                             dt.Columns.Add("NEW_FILE")
                             dt.Columns.Add("OLD_COUNT")
                             dt.Columns.Add("NEW_COUNT")
                             dt.Columns.Add("OLD_FILE_SIZE")
                             dt.Columns.Add("NEW_FILE_SIZE")
                             Dim tableArray As String()

                             'Get total pbs records ...
                             Dim fPath As String = newDBpbsLocation + "\" + newDBpbsName
                             ' Both paths are built but not read in this task. The count requests
                             ' pass location and name separately.
                             Dim fDBpboPath As String = newDBpboLocation + "\" + newDBpboName

                             ' For each PBS table, the row count is read from the original and the
                             ' optimised copy, and the size of each whole database file is looked
                             ' up. As a result, every PBS row repeats the same pair of file sizes.
                             For i = 0 To strPBSlist.Count - 1
                                 sqlTable = strPBSlist(i)
                                 oldSql = "select count(*) as RecCount from " + sqlTable
                                 param = "f=dsgetdata&upperlimit=255&sql=" + oldSql + "&lcn=" + oldDBpbsLocation + "&db=" + oldDBpbsName
                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 oldDs = NetObj.CreateDataTableFromDX(dxResult)
                                 ' Reads the first row's RecCount. An error reply that parses to
                                 ' no rows throws here, and that jumps to the Catch.
                                 oldSqlRows = oldDs.Rows(0)("RecCount")
                                 param = "f=dsgetdata&upperlimit=255&sql=" + oldSql + "&lcn=" + newDBpbsLocation + "&db=" + newDBpbsName
                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 newDs = NetObj.CreateDataTableFromDX(dxResult)
                                 newSqlRows = newDs.Rows(0)("RecCount")
                                 param = "f=getfilelistdx&lcn=" & oldDBpbsLocation & "&fle=" & oldDBpbsName
                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 If Mid(dxResult, 1, 1) = "!" Then
                                     Throw New Exception(dxResult)
                                 Else
                                 End If
                                 Dim dt2 As DataTable
                                 dt2 = NetObj.CreateDataTableFromDX(dxResult)
                                 Dim Size As Long = Val(dt2.Rows(0)(1))
                                 oldFileSize = Size
                                 param = "f=getfilelistdx&lcn=" & newDBpbsLocation & "&fle=" & newDBpbsName
                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 If Mid(dxResult, 1, 1) = "!" Then
                                     Throw New Exception(dxResult)
                                 Else
                                 End If
                                 Dim dt3 As DataTable
                                 dt3 = NetObj.CreateDataTableFromDX(dxResult)
                                 Dim Size2 As Long = Val(dt3.Rows(0)(1))
                                 newFileSize = Size2

                                 strData = sqlTable + Space(6) + vbTab
                                 strData += sqlTable + Space(6) + vbTab
                                 strData += CStr(oldSqlRows) + Space(12) + vbTab
                                 strData += CStr(newSqlRows) + Space(12) + vbTab
                                 strData += String.Format("{0:###,###,###,###}", oldFileSize) + Space(12) + vbTab
                                 strData += String.Format("{0:###,###,###,###}", newFileSize)

                                 sw.WriteLine(strData)
                             Next i


                             'Now PBO processing

                             strPBOlist = strSQLpbo.Split("/")

                             ' Same comparison for PBO tables. A table whose optimised copy is
                             ' empty is collected as missing, except for the first entry (i = 0).
                             For i = 0 To strPBOlist.Count - 1
                                 tableArray = strPBOlist(i).Split(" ")
                                 sqlTable = tableArray(0)
                                 If rows.Count > 0 Then

                                     ' When the first optimise setting's third column mentions
                                     ' JobLabel, the JobLabel entry is counted from the Batch
                                     ' table instead.
                                     If InStr(rows(0)(2), "JobLabel") > 0 And sqlTable = "JobLabel" Then
                                         sqlTable = "Batch"
                                     End If
                                 End If

                                 oldSql = "select count(*) as RecCount from " + sqlTable
                                 param = "f=dsgetdata&upperlimit=255&sql=" + oldSql + "&lcn=" + oldDBpboLocation + "&db=" + oldDBpboName
                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 oldDs = NetObj.CreateDataTableFromDX(dxResult)
                                 oldSqlRows = oldDs.Rows(0)("RecCount")
                                 param = "f=dsgetdata&upperlimit=255&sql=" + oldSql + "&lcn=" + newDBpboLocation + "&db=" + newDBpboName

                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 newDs = NetObj.CreateDataTableFromDX(dxResult)

                                 newSqlRows = newDs.Rows(0)("RecCount")

                                 param = "f=getfilelistdx&lcn=" & oldDBpboLocation & "&fle=" & oldDBpboName
                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 If Mid(dxResult, 1, 1) = "!" Then
                                     Throw New Exception(dxResult)
                                 Else
                                 End If
                                 Dim dt2 As DataTable
                                 dt2 = NetObj.CreateDataTableFromDX(dxResult)
                                 Dim Size As Long = Val(dt2.Rows(0)(1))
                                 oldFileSize = Size
                                 param = "f=getfilelistdx&lcn=" & newDBpboLocation & "&fle=" & newDBpboName
                                 dxResult = Await Me.getAsyncDataSetData(param, rpcUrl)
                                 If Mid(dxResult, 1, 1) = "!" Then
                                     Throw New Exception(dxResult)
                                 Else
                                 End If
                                 Dim dt3 As DataTable
                                 dt3 = NetObj.CreateDataTableFromDX(dxResult)
                                 Dim Size2 As Long = Val(dt3.Rows(0)(1))
                                 newFileSize = Size2

                                 strData = sqlTable + Space(10) + vbTab
                                 strData += sqlTable + Space(10) + vbTab
                                 strData += CStr(oldSqlRows) + Space(10) + vbTab
                                 strData += CStr(newSqlRows) + Space(10) + vbTab
                                 strData += String.Format("{0:###,###,###,###}", oldFileSize) + Space(10) + vbTab
                                 strData += String.Format("{0:###,###,###,###}", newFileSize)
                                 If newSqlRows = 0 And i > 0 Then
                                     lstmissingPBOAccounts.Add(sqlTable)
                                 End If


                                 sw.WriteLine(strData)

                             Next i
                             ' Each missing PBO table is requested as a full select, exported
                             ' under Missing_PBO.mdb. The server reply is stored but not checked.
                             For Each item As String In lstmissingPBOAccounts

                                 param = "f=getsql&sql=select * from " & item & "&db=" & strSQLpbo + "&filename=Missing_PBO.mdb&url=/Public/Temp&cID=&split=6&autoId=False"
                                 dxResult = NetObj.GetServerDataDX(serverIP, fnKey(param))
                             Next
                             ' Chooses between copying records locally and exporting the location
                             ' table through the server. The choice depends on the DBLocation
                             ' value, not the server address.
                             If DBLocation = "" Or LCase(DBLocation) = "localhost" Then	'LocalForm

                                 NetObj.copyDBrecords("c:", "c:\pbsvb\optimise\pbs.mdb", "c:\pbsvb\optimise\pbs.mdb", "Missing_PBS.mdb")

                             Else

                                 param = "f=getsql&sql=select * from location&db=" & strSQLpbs & "&filename=Missing_PBS.mdb&url=/Public/Temp&cID=&split=6&autoId=False"
                                 dxResult = NetObj.GetServerDataDX(serverIP, fnKey(param))
                             End If

                             ' The writer is closed only on the success path.
                             sw.Close()
                         Catch ex As Exception
                             ChangeText(lblStatus, "Analysis File error...")
                         End Try
                     End Function)
        Await t
        DataCallResult("Analysis file finished...")
    End Sub


    ''' <summary>
    ''' Lets an admin rerun the analysis on the existing old and new files without optimising again.
    ''' The base admin keyword may come either from the Tag saved by a run or from the box as typed.
    ''' </summary>
    Private Sub picCaption_Click(sender As Object, e As EventArgs) Handles picCaption.Click
        Dim myResult As MsgBoxResult
        Dim message As String
        Dim pwOK As Boolean = False

        If InStr(LCase(txtPassWord.Tag), "pbsadmin") > 0 Or InStr(LCase(txtPassWord.Text), "pbsadmin") > 0 Then
            pwOK = True
        End If
        If pwOK Then
            message = "Analyse the OLD and NEW databases in the \Optimise Folder only...?"
            myResult = MsgBox(message, MsgBoxStyle.YesNo, "Proceed...")
            If myResult = MsgBoxResult.No Then
                Exit Sub
            End If
            generateAnalysisFile()
        End If
    End Sub

End Class
