' A Windows Forms login screen that loads saved connection settings or a multi-store list, checks
' a fixed access code, and validates the supplier against the local databases before opening the
' DorvaVex form. On load it exits if another copy is running, reads the settings file, and, if
' multistore.ini exists, shows a store picker instead of the normal startup check. Otherwise, when
' started with "auto" and the supplier exists in pbs.mdb, Timer1 counts down and calls Connect.
' Connect saves the fields through StoreSettings, then LoadProgram queries the databases, fills
' shared values and hands over to the main form. StoreSettings and LoadSettings rely on the same
' nine-line order.
Imports System.IO
Public Class Login
    Dim FilePath As String
    Dim FileStore As String
    ''' <summary>
    ''' Counts Timer1 ticks for the auto-login countdown; Connect runs on the sixth tick.
    ''' </summary>
    Dim cnt As Integer
    Dim myDate As Date
    ''' <summary>
    ''' Login_Load checks this after the startup checks and exits the application when it is True.
    ''' </summary>
    Public NotValid As Boolean = False
    ''' <summary>
    ''' Holds multistore.ini lines that compare greater than "."; cboMultiStore is filled with the
    ''' same filter, so combo index i maps to storeList(i).
    ''' </summary>
    Private storeList As New List(Of String)
    ''' <summary>
    ''' True only under an attached debugger, which makes LoadProgram skip the industry-style check.
    ''' </summary>
    Dim devMode As Boolean = False

    Private Sub Login_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Debugger.IsAttached) Then
            devMode = True
        End If
        ' Element 0 is normally the program path, so testing both 0 and 1 accepts "auto" as the
        ' first argument.
        Dim CommandLineArgs As String() = System.Environment.GetCommandLineArgs()
        If CommandLineArgs.Length > 1 Then
            If Microsoft.VisualBasic.LCase(CommandLineArgs(0)) = "auto" Or Microsoft.VisualBasic.LCase(CommandLineArgs(1)) = "auto" Then
                AutoStart = True
                WriteAction("Login Started", False)
            End If
        End If
        DetectApp()
        CheckForNetSetupPbsFile()
        If NotValid = True Then
            Application.Exit()
        Else
            ' Keeps the text before the first dash, e.g. a Version of "2.1 - beta" gives "Login -
            ' 2.1".
            Me.Text = "Login - " & Trim(Version.Split("-")(0))
            Me.btnConnect.Focus()
            Me.btnConnect.Select()
            Application.DoEvents()
            LoadSettings()

            ' With a store picker shown, the user has to choose a store, so the auto-start check
            ' and timer are skipped.
            If checkMultiStore() = True Then Exit Sub
            Try  'Startup File Routines
                ' A string compared greater than "" means the field is not empty.
                If txtSuppCode.Text > "" Then
                    If File.Exists(txtMDBLocation.Text & "/pbs.mdb") = True Then
                        Dim dsSupp As New DataSet
                        Dim strSQL As String
                        ' Doubling apostrophes keeps the code inside the SQL literal, e.g. O'B
                        ' becomes O''B.
                        strSQL = "Select SuppCode, Name from Supplier where Suppcode = '" & txtSuppCode.Text.Replace("'", "''") & "'"
                        dsSupp = GetPBSData(strSQL, "Supplier", txtMDBLocation.Text, "Pbs.mdb", 0, False, "", "", False, "")
                        If dsSupp.Tables(0).Rows.Count > 0 Then

                            ' The countdown starts only for an auto start with a known supplier;
                            ' at 1000 ms per tick Connect fires about six seconds later.
                            If AutoStart = True Then
                                Timer1.Enabled = True
                                Timer1.Interval = 1000
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteAction(ex.Message, True)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' GetProcessesByName also counts this process, so a count above one means another copy is
    ''' already running.
    ''' </summary>
    Private Sub DetectApp()
        Dim ModName As String = Diagnostics.Process.GetCurrentProcess.MainModule.ModuleName
        Dim FileName As String = Path.GetFileNameWithoutExtension(ModName)
        If Diagnostics.Process.GetProcessesByName(FileName).Length > 1 Then
            WriteAction("This Program is Already Running. Click on it in the Windows Taskbar to restore it to view...", True)
            Application.Exit()
            Exit Sub
        End If

    End Sub
    Public Sub CheckForNetSetupPbsFile()
    End Sub
    ''' <summary>
    ''' Needs the access code (case-insensitive) and all seven fields filled; it uppercases the
    ''' password and supplier code and title-cases the store name before saving, so later lookups
    ''' use the normalised values.
    ''' </summary>
    Public Sub Connect()
        Try
            If LCase(txtPwdAccess.Text) = "absync" Then
                If txtHostIP.Text > "" And txtMDBLocation.Text > "" And txtSuppCode.Text > "" And txtStoreCode.Text > "" And txtStoreName.Text > "" And txtServerIP.Text > "" And txtServerLocation.Text > "" Then
                    txtPassword.Text = UCase(txtPassword.Text)
                    txtStoreName.Text = StrConv(txtStoreName.Text, VbStrConv.ProperCase)
                    txtSuppCode.Text = UCase(txtSuppCode.Text)
                    StoreSettings()
                    LoadProgram()
                Else
                    WriteAction("All Fields need to be filled in to continue... Please try again.", True)
                End If
            Else
                WriteAction("Bing Bong... wrong password...", True)
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            WriteAction(ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Writes beside the executable if a settings file already exists there, otherwise to a fixed
    ''' folder on the current drive's root; CreateText replaces any earlier contents.
    ''' </summary>
    Public Sub StoreSettings()
        Dim nFilePath As String = "\Pbsvb\ABSync\DorvaVexConnect.pbs"
        If File.Exists(Application.StartupPath & "\DorvaVexConnect.pbs") Then nFilePath = Application.StartupPath & "\DorvaVexConnect.pbs"
        Dim sr As StreamWriter = File.CreateText(nFilePath)
        sr.WriteLine(txtMDBLocation.Text)
        sr.WriteLine(txtSuppCode.Text)
        sr.WriteLine(txtStoreCode.Text)
        sr.WriteLine(txtStoreName.Text)
        sr.WriteLine(txtServerIP.Text)
        sr.WriteLine(txtServerLocation.Text)
        ' Checkboxes are written as True or False text, which LoadSettings converts back.
        sr.WriteLine(chkSendSalesData.Checked)
        sr.WriteLine(chkSyncProducts.Checked)
        sr.WriteLine(txtPwdAccess.Text)
        sr.Close()
    End Sub
    ''' <summary>
    ''' Uses the same path choice as StoreSettings and reads the lines in the same order.
    ''' </summary>
    Private Sub LoadSettings()
        Dim nFilePath As String = "\Pbsvb\ABSync\DorvaVexConnect.pbs"
        If File.Exists(Application.StartupPath & "\DorvaVexConnect.pbs") Then nFilePath = Application.StartupPath & "\DorvaVexConnect.pbs"
        If File.Exists(nFilePath) Then
            Dim sr As StreamReader = File.OpenText(nFilePath)
            ' If the file is short or a checkbox line cannot convert, reading stops quietly and
            ' the remaining fields keep their current values.
            Try
                txtMDBLocation.Text = sr.ReadLine
                txtSuppCode.Text = sr.ReadLine
                txtStoreCode.Text = sr.ReadLine
                txtStoreName.Text = sr.ReadLine
                txtServerIP.Text = sr.ReadLine
                txtServerLocation.Text = sr.ReadLine
                ' The string from the file is implicitly converted to Boolean.
                chkSendSalesData.Checked = sr.ReadLine
                chkSyncProducts.Checked = sr.ReadLine
                txtPwdAccess.Text = sr.ReadLine
            Catch ex As Exception

            End Try
            sr.Close()
        End If
    End Sub
    Public Sub LoadProgram()
        Dim loadOK As Boolean = True
        lblTimer.Visible = False
        lblLoading.Visible = True
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        ' pbz.mdb is only required when pbs.mdb exists; without pbs.mdb the queries below surface
        ' their own error.
        If File.Exists(txtMDBLocation.Text & "/pbs.mdb") Then
            If Not File.Exists(txtMDBLocation.Text & "/pbz.mdb") Then
                WriteAction(txtMDBLocation.Text & "\Pbz.mdb is missing...", True)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        End If

        Dim ds As New DataSet
        Dim dsPbsVer As New DataSet
        Dim dsPbzVer As New DataSet
        Dim dsSupps As New DataSet
        Dim strSQL As String = "Select SuppCode, Name from Supplier order by suppcode"
        dsSupps = GetPBSData(strSQL, "Supplier", txtMDBLocation.Text, "Pbs.mdb", 0, False, "", "", False, "")
        ' GetPBSData reports failure through a DataSetName beginning with "!"; throwing sends the
        ' text to the caller's Catch, which shows it.
        If Mid(dsSupps.DataSetName, 1, 1) = "!" Then Throw New Exception(dsSupps.DataSetName)
        dtPBSSuppliers = dsSupps.Tables(0)
        strSQL = "Select mfgcode, name from refmfg order by mfgcode"
        dtRefSuppliers = GetPBSData(strSQL, "RefMfg", txtMDBLocation.Text, "Pbsref.mdb", 0, False, "", "", False, "").Tables(0)
        ds = GetPBSData("Select Name, Activated999 from Info, businfo", "Info", txtMDBLocation.Text, "Pbs.mdb", 0, False, "", "", False, "")
        dsPbsVer = GetPBSData("Select BackupDate, IndustryStyle from PbsInfo", "PbsInfo", txtMDBLocation.Text, "Pbs.mdb", 0, False, "", "", False, "")
        dsPbzVer = GetPBSData("Select LastDate from Info", "Info", txtMDBLocation.Text, "Pbz.mdb", 0, False, "", "", False, "")
        ' Appending "" turns a DBNull into an empty string, so IsDate below rejects it.
        PbsVersion = Trim(dsPbzVer.Tables(0).Rows(0)("LastDate") & "")
        ' Only a value that parses as a date is compared; earlier versions stop the load here.
        If IsDate(PbsVersion) AndAlso PbsVersion < DateValue("22/09/2010") Then
            WriteAction("Orchard Systems Version will need to be upgraded to a newer version(>= 22/09/2010)" & vbCrLf & vbCrLf & "Please contact the Support Centre, or upgrade from www.support.example", True)
            loadOK = False
            lblLoading.Visible = False
            Me.Cursor = Cursors.Default

        Else
            Dim PbsDate As String = Trim(dsPbsVer.Tables(0).Rows(0)("BackupDate") & "")
            If PbsDate < Date.Today.ToShortDateString Then Application.DoEvents()
            PeachProActive = False
            ' Outside the debugger only an IndustryStyle of BRADEZA (any case, trimmed) may
            ' continue; any other value ends the load.
            If devMode = False Then
                If UCase(Trim(dsPbsVer.Tables(0).Rows(0)("IndustryStyle") & "")) = "BRADEZA" Then
                    PeachProActive = True
                Else
                    MsgBox("This version of the Sync is only reserved for PeachPro Users. Please contact Orchard Systems to find out more information.", MsgBoxStyle.Exclamation)
                    loadOK = False
                    lblLoading.Visible = False
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
            End If
            Dim valFound As Boolean = False
            If loadOK = True Then
                If dtRefSuppliers.Rows.Count > 0 Then
                    Try
                        ' A primary key lets Rows.Find look up by code; failure here is ignored
                        ' for the reference table.
                        refSuppKey(0) = dtRefSuppliers.Columns("MfgCode")
                        dtRefSuppliers.PrimaryKey = refSuppKey
                    Catch ex As Exception

                    End Try
                End If
                If dtPBSSuppliers.Rows.Count > 0 Then

                    ' Setting SuppCode as key fails when codes repeat, and the Catch turns that
                    ' into a list of the duplicates.
                    Try
                        pbsSuppKey(0) = dtPBSSuppliers.Columns("SuppCode")
                        dtPBSSuppliers.PrimaryKey = pbsSuppKey
                    Catch ex As Exception
                        lblLoading.Visible = False
                        Me.Cursor = Cursors.Default
                        Dim errMessage As String = ex.Message
                        Dim ErrVal As String = ""
                        ' Matches the exact exception text, so any other error is shown unchanged.
                        If errMessage = "These columns don't currently have unique values." Then
                            ' Groups rows by SuppCode and keeps groups with more than one row,
                            ' e.g. a code held by two rows forms one group of two.
                            Dim dupResult As IEnumerable(Of IEnumerable(Of DataRow)) =
    From row In dtPBSSuppliers.AsEnumerable
    Let s = row.Field(Of String)("SuppCode")
    Group row By s Into DupCodes = Group
    Where DupCodes.Count > 1
    Select DupCodes

                            For Each dupCode As IEnumerable(Of DataRow) In dupResult
                                For Each Supp As DataRow In dupCode
                                    ' Every row of a duplicate group is listed, so a code found
                                    ' twice appears twice in the message.
                                    ErrVal &= Trim(Supp.Field(Of String)("SuppCode") & "") & vbCrLf
                                Next
                            Next
                            errMessage = "Duplicate Supplier Codes found, please delete duplicates and try again..."
                            errMessage &= vbCrLf & vbCrLf & "Duplicated Supplier Codes: " & vbCrLf & ErrVal
                        End If
                        MsgBox(errMessage, MsgBoxStyle.Exclamation)
                        Exit Sub
                    End Try
                    Dim findCode As String = txtSuppCode.Text
                    ' Rows.Find searches by the SuppCode primary key set above.
                    Dim result As DataRow = dtPBSSuppliers.Rows.Find(findCode)
                    If Not IsNothing(result) Then
                        valFound = True
                        ' Copies the validated values into shared fields before the main form is
                        ' shown and this form closes.
                        DbLocation = txtMDBLocation.Text
                        HostIP = txtServerIP.Text
                        SuppCode = txtSuppCode.Text
                        SuppName = result("Name") & ""
                        Share.CompanyName = ds.Tables(0).Rows(0)("Name") & ""
                        StoreCode = Trim(txtStoreCode.Text)
                        StoreName = Trim(txtStoreName.Text)
                        ServerIP = Trim(txtServerIP.Text)
                        ServerLocation = Trim(txtServerLocation.Text)
                        ' Info and businfo are cross-joined, and only the first row's Name and
                        ' Activated999 are used.
                        isSplitDB = Trim(ds.Tables(0).Rows(0)("Activated999") & "")
                        My.Forms.DorvaVex.Show()
                        Me.Close()
                    End If
                End If
                ' A missing supplier cancels the countdown and puts the user back on the supplier
                ' field.
                If valFound = False Then
                    WriteAction("SuppCode: '" & txtSuppCode.Text & "' - Not Found", True)
                    Timer1.Enabled = False
                    lblTimer.Visible = False
                    btnStopTimer.Visible = False
                    txtSuppCode.Focus()
                End If
            Else
                WriteAction("Peach Database not found in: '" & txtMDBLocation.Text & "'", True)
                Timer1.Enabled = False
                btnStopTimer.Visible = False
                lblTimer.Visible = False
                txtMDBLocation.Focus()

            End If
            lblLoading.Visible = False
            Me.Cursor = Cursors.Default

        End If
    End Sub
    ''' <summary>
    ''' Unlocks the location and host fields and stops the countdown before opening the folder
    ''' picker.
    ''' </summary>
    Private Sub btnEditLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        txtMDBLocation.Enabled = True
        btnStopTimer.Visible = False
        txtHostIP.Enabled = True
        Timer1.Enabled = False
        lblTimer.Visible = False
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtMDBLocation.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' Shows 5 down to 1 on ticks 1 to 5 and connects on tick 6; an empty supplier code or password
    ''' stops the countdown instead.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If txtSuppCode.Text > "" And txtPassword.Text > "" Then
            btnStopTimer.Visible = True
            cnt += 1
            If cnt = 1 Then
                lblTimer.Text = "Auto Login: 5....."
            ElseIf cnt = 2 Then
                lblTimer.Text = "Auto Login: 4...."
            ElseIf cnt = 3 Then
                lblTimer.Text = "Auto Login: 3..."
            ElseIf cnt = 4 Then
                lblTimer.Text = "Auto Login: 2.."
            ElseIf cnt = 5 Then
                lblTimer.Text = "Auto Login: 1."
            ElseIf cnt = 6 Then
                Timer1.Enabled = False
                lblTimer.Visible = False
                Connect()
            End If
            Application.DoEvents()
        Else
            Timer1.Enabled = False
            lblTimer.Visible = False
        End If
    End Sub

    Private Sub txtPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPassword.KeyDown
        If e.KeyCode = Keys.Enter Then Connect()
    End Sub

    Private Sub btnStopTimer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopTimer.Click
        Timer1.Enabled = False
        lblTimer.Visible = False
        btnStopTimer.Visible = False
    End Sub

    ''' <summary>
    ''' Focusing this field cancels auto login so the user can edit it without a connect starting.
    ''' </summary>
    Private Sub txtMDBLocation_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMDBLocation.GotFocus
        Timer1.Enabled = False
        lblTimer.Visible = False
        btnStopTimer.Visible = False
    End Sub

    ''' <summary>
    ''' Cancels auto login as soon as the supplier code is being edited.
    ''' </summary>
    Private Sub txtSuppCode_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSuppCode.GotFocus
        Timer1.Enabled = False
        lblTimer.Visible = False
        btnStopTimer.Visible = False
    End Sub

    Private Sub txtSuppCode_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSuppCode.KeyDown
        If e.KeyCode = Keys.Enter Then Connect()
    End Sub

    ''' <summary>
    ''' Typing the admin code enables the server group and clears the PasswordChar mask so the
    ''' server values show as plain text.
    ''' </summary>
    Private Sub txtPwd_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPwd.TextChanged
        If LCase(Trim(txtPwd.Text)) = "pbsadmin" Then
            gbServerSettings.Enabled = True
            txtServerIP.PasswordChar = vbNullChar
            txtServerLocation.PasswordChar = vbNullChar
        End If
    End Sub

    ''' <summary>
    ''' A manual connect stops the countdown and clears old sync files first; a timer-driven connect
    ''' does not clear them.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        Timer1.Enabled = False
        lblTimer.Visible = False
        btnStopTimer.Visible = False
        DeleteOldSync()
        Connect()
    End Sub

    ''' <summary>
    ''' A second handler on btnStopTimer.Click; both handlers run on each click.
    ''' </summary>
    Private Sub btnStopTimer_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopTimer.Click
        Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Deletes each file in the sync folder whose lowercased full path contains none of .pbs, .rdl,
    ''' .bat or multistore.ini; subfolders are not touched.
    ''' </summary>
    Public Sub DeleteOldSync()
        Dim filePath As String = "\Pbsvb\ABSync\"
        Dim dirf As String() = Directory.GetFiles(filePath)
        For Each f In dirf
            ' The test is a substring match on the whole path, so a name like data.pbs.old is
            ' kept.
            If InStr(LCase(f), ".pbs") = 0 And InStr(LCase(f), ".rdl") = 0 And InStr(LCase(f), ".bat") = 0 And InStr(LCase(f), "multistore.ini") = 0 Then
                If File.Exists(f) Then
                    File.Delete(f)
                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' Returns True when a multi-store list was found and the picker shown, which tells Login_Load
    ''' to skip auto start.
    ''' </summary>
    Public Function checkMultiStore() As Boolean
        Dim mstoreLocn As String = "C:\Pbsvb\ABSync\multistore.ini"
        ' A copy beside the executable takes priority over the fixed location.
        If File.Exists(Application.StartupPath & "\multistore.ini") Then mstoreLocn = Application.StartupPath & "\multistore.ini"
        If File.Exists(mstoreLocn) Then
            pnlMulti.Visible = True
            txtStoreCode.Enabled = False
            txtStoreName.Enabled = False
            txtMDBLocation.Enabled = False
            txtSuppCode.Enabled = False
            txtStoreCode.Clear()
            txtStoreName.Clear()
            txtMDBLocation.Clear()
            txtSuppCode.Clear()
            Dim sr As StreamReader = File.OpenText(mstoreLocn)
            Try
                Do While sr.Peek() >= 0
                    Dim lineVal As String = sr.ReadLine
                    ' Blank lines fail the comparison with "." and are dropped.
                    If lineVal > "." Then storeList.Add(lineVal)
                Loop
                Dim rowVal As String = ""
                For i As Integer = 0 To storeList.Count - 1
                    rowVal = storeList(i)
                    If rowVal > "." Then
                        Dim arData As String() = rowVal.Split("|")
                        ' Only the first pipe-separated field, the store name, is shown in the
                        ' list.
                        cboMultiStore.Items.Add(arData(0))
                    End If
                Next
                txtStoreCode.Enabled = False
                txtStoreName.Enabled = False
                txtMDBLocation.Enabled = False
                txtSuppCode.Enabled = False
            Catch ex As Exception

            End Try
            sr.Close()
            Me.Cursor = Cursors.Default
            ' Opening the drop-down asks the user to pick a store at once.
            cboMultiStore.DroppedDown = True
            Return True
        Else
            Me.Cursor = Cursors.Default
            Return False
        End If
    End Function

    Private Sub cboMultiStore_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboMultiStore.SelectedIndexChanged
        txtStoreCode.Clear()
        txtStoreName.Clear()
        txtMDBLocation.Clear()
        txtSuppCode.Clear()
        ' Expects name|code|location|supplier, e.g. "Main|01|C:\Data|SUP1"; a line with fewer than
        ' four fields throws when the missing field is read.
        Dim rowVal As String = storeList(cboMultiStore.SelectedIndex)
        If rowVal > "." Then
            Dim arData As String() = rowVal.Split("|")
            txtStoreName.Text = arData(0)
            txtStoreCode.Text = arData(1)
            txtMDBLocation.Text = arData(2)
            txtSuppCode.Text = arData(3)
        End If

    End Sub
End Class
