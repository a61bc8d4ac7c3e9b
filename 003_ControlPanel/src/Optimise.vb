' Windows form that checks a remote database and then runs an optimise job on it. Connect asks the
' server object for the sizes of two database files and reads the date and option flags from the
' data. It then unlocks the history choices and the rebuild button. Rebuild reads the password
' gate and the chosen options into the OptimiseDatabase instance. It starts that instance's
' ReBuildDB on a worker thread, and progress comes back through OptimiseDBEvent to the status
' label. Connect must run first, because it sets PbsDate and Activated999, which Rebuild uses.
Imports System.IO
Imports System.Threading

Public Class Optimise
    Public Event CPEvents(ByVal Status As String)
    ''' <summary>
    ''' Shared by the rebuild setup and the worker thread; WithEvents lets DataCallResult receive
    ''' its progress messages.
    ''' </summary>
    Private WithEvents optDB As New OptimiseDatabase

    Dim Success As Boolean

    Dim oldSize As Long = 0
    Dim newSize As Long = 0
    Dim myFile As FileInfo

    Dim tProcess As Thread
    Dim POL As New PeachOnlineServer.PeachOnlineServer
    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    Dim CashCust As String
    ''' <summary>
    ''' Filled only by a successful connect; the GL and graph history cut-offs are counted back from
    ''' this value.
    ''' </summary>
    Dim PbsDate As Date

    Dim GLHistoryYear As Integer
    Dim GLHistoryDate As String = ""
    Dim GraphHistoryYear As Integer

    Dim Activated999 As Boolean = False
    Dim DB_LANG_GENERAL As String = ";LANGID=0x0809;CP=1252;COUNTRY=0"

    Public Sub New()
        InitializeComponent()
        ' The rebuild button is wired here by hand rather than with a Handles clause.
        AddHandler cmdRebuild.Click, AddressOf btnRebuildDB_Click
    End Sub

    Public Sub CallParentForm(ByVal s As String)
        'THIS SUB RAISES AN EVENT CALLED CPEVENTS
        'THE EVENT ACCEPTS A STRING AND IS USED TO SEND A STATUS MESSAGE BACK TO THE PARENT CLASS WHICH IS THE CONTROL PANEL.
        'THE PARENT THEN PASSES INFORMATION THAT IS SENT INTO THE PARENT CLASS BACK TO THE STATUS BAR IN THE CONTROL PANEL.
        RaiseEvent CPEvents(s)
    End Sub

    Private Sub BuildDb_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'SET DEFAULT DATABASE LOCATION IF DEBUGGING...
        If InStr(LCase(share_dbLocation), "debug") > 0 Then
            txtDB.Text = "c:\pbsvb"
            txtPassWord.Text = "pbsadmin"
        End If
        txtDB.Focus()
    End Sub

    Private Sub txtPassWord_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassWord.TextChanged
        ' The option box is revealed only for one exact phrase, compared without regard to case.
        If LCase(txtPassWord.Text) = "pbsadmin999" Then
            chk999.Visible = True
            chk999.Enabled = True
        End If

        ' The undo option appears only when the option box is already checked, so the two phrases
        ' must be used in that order.
        If LCase(txtPassWord.Text) = "pbsundo999" And chk999.Checked Then
            chk999.Visible = True
            chkUNDO999.Checked = True
            chkUNDO999.Visible = True
            chkUNDO999.Enabled = True
        End If

    End Sub

    Private Sub btnRebuildDB_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The password must contain at least one of two prefixes, compared without regard to case;
        ' otherwise nothing is started.
        If InStr(LCase(txtPassWord.Text), "pbsadmin") = 0 And InStr(LCase(txtPassWord.Text), "pbsundo") = 0 Then
            MsgBox("Please enter a valid password first ...")
            Exit Sub
        End If
        If MsgBox("Optimise Database? (All database access will be locked while process runs.)", MsgBoxStyle.YesNo, "Confirm...") = MsgBoxResult.No Then
            Exit Sub
        End If
        ' Items 1 to 3 keep 5, 4 or 3 years before the system date; item 0 keeps everything.
        GLHistoryYear = 0
        ' Index 1 gives 6 - 1 = 5 years and index 3 gives 3 years; index 0 leaves 0.
        If cmbGLHistory.SelectedIndex > 0 Then GLHistoryYear = 6 - cmbGLHistory.SelectedIndex
        ' With 0 years the cut-off is PbsDate itself; the date is always written month first,
        ' whatever the culture.
        GLHistoryDate = DateAdd(DateInterval.Year, -GLHistoryYear, PbsDate).ToString("MM/dd/yyyy")
        GraphHistoryYear = 0
        ' Unlike the GL value, this holds a calendar year, not a count: index 2 with PbsDate in
        ' year Y gives Y - 4. Index 0 leaves 0.
        If cmbGraphHistory.SelectedIndex > 0 Then GraphHistoryYear = Year(PbsDate) - (6 - cmbGraphHistory.SelectedIndex)

        ' Disabled first so the job cannot be started a second time while the worker runs.
        btnConnect.Enabled = False
        cmdRebuild.Enabled = False
        txtPassWord.Enabled = False
        optDB.DatabaseLocation = share_dbLocation
        optDB.WebServerIP = share_serverIP
        optDB.OptimiseDB = chkOptimise.Checked
        optDB.Activated999 = Activated999
        optDB.Use999 = chk999.Checked
        optDB.UnDo999 = chkUNDO999.Checked
        optDB.sortBatch = chkDueDate.Checked
        optDB.Post24Months = False
        optDB.GLHistoryYear = GLHistoryYear
        optDB.GLHistoryDate = GLHistoryDate
        optDB.GraphHistoryYear = GraphHistoryYear
        ' ReBuildDB runs on its own thread, so the form stays responsive; progress returns only
        ' through OptimiseDBEvent.
        tProcess = New Thread(AddressOf optDB.ReBuildDB)
        tProcess.SetApartmentState(ApartmentState.STA)
        ' Sets the worker's date and number formatting to en-AU, whatever the machine's culture.
        tProcess.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        tProcess.Start()
    End Sub

    Private Sub DataCallResult(ByVal status As String) Handles optDB.OptimiseDBEvent
        ' The event is raised on the worker thread, so the call is queued back onto the form's
        ' thread before the label is touched.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf DataCallResult), status)
            Return
        End If
        lblStatus.Text = status
    End Sub

    ''' <summary>
    ''' Long messages may not fit in the label, so a click shows the full text in a box.
    ''' </summary>
    Private Sub lblStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblStatus.Click
        MsgBox(lblStatus.Text)
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        Dim fi As DataSet
        Dim dt As DataTable
        Dim rtn As String
        Dim s As String
        Dim sql As String

        Try
            'IF DB FOLDER IS EMPTY, GIVE SOME INDICATION TO ENTER FOLDER...
            If txtDB.Text = "" Then
                MsgBox("First enter Database Location...")
                Return
            End If

            lblStatus.Text = "Connecting..."
            ' Lets "Connecting..." paint before the blocking server calls that follow.
            Application.DoEvents()

            'GET PBS FILE SIZE THRU INTERNET

            s = "f=getfilelistdx&lcn=" & share_dbLocation & "&fle=pbs.mdb"
            rtn = POL.getServerDataDX(share_serverIP, s)
            ' A reply starting with "!" is an error text from the server; it is thrown so the
            ' Catch block shows it.
            If Mid(rtn, 1, 1) = "!" Then
                Throw New Exception(rtn)
            End If
            dt = POL.CreateDataTableFromDX(rtn)
            ' The size is read from the second column of the first returned row.
            txtPBSFileSize.Text = (Val(dt.Rows(0)(1))).ToString("##,###,###,###")

            'GET PBS BACKUP FILE SIZE THRU INTERNET

            s = "f=getfilelistdx&lcn=" & share_dbLocation & "&fle=pbo.mdb"
            rtn = POL.getServerDataDX(share_serverIP, s)
            If Mid(rtn, 1, 1) = "!" Then
                Throw New Exception(rtn)
            End If
            dt = POL.CreateDataTableFromDX(rtn)
            txtPBOFileSize.Text = (Val(dt.Rows(0)(1))).ToString("##,###,###,###")

            'CHECK FOR STRUCTURE HISTORY
            fi = New DataSet()
            ' Only the first row of the combined result from the two tables is used below.
            sql = "Select PbsDate,Activated999,OptimiseDB,CashCust from Info,Businfo"
            fi = POL.GetPBSDataDS(sql, share_dbLocation, "pbs.mdb", 0, True, share_serverIP, "")
            If Mid(fi.DataSetName, 1, 1) = "!" Then
                Throw New Exception(fi.DataSetName)
            End If

            PbsDate = fi.Tables(0).Rows(0)("PbsDate")
            Activated999 = False
            ' Once the database is marked as optimised, the box stays ticked and locked. Only then
            ' can the due-date sort be chosen and a stored Activated999 flag take effect.
            If fi.Tables(0).Rows(0)("OptimiseDB") = True Then
                chkOptimise.Checked = True
                chkOptimise.Enabled = False
                chkDueDate.Enabled = True
                If fi.Tables(0).Rows(0)("Activated999") = True Then
                    chk999.Checked = True
                    chk999.Enabled = False
                    chk999.Visible = True
                    Activated999 = True
                Else
                    chk999.Enabled = False
                    chk999.Checked = False
                End If
            Else
                chkOptimise.Checked = False
                chkOptimise.Enabled = True
                chk999.Enabled = False
                chk999.Checked = False
            End If

            ' The lists are rebuilt on each connect and reset to index 0, so keeping all history
            ' is the default until the user picks otherwise.
            cmbGraphHistory.Items.Clear()
            cmbGraphHistory.Items.Add("Maintain ALL Graph History")
            cmbGraphHistory.Items.Add("Maintain 5 Year Graph History")
            cmbGraphHistory.Items.Add("Maintain 4 Year Graph History")
            cmbGraphHistory.Items.Add("Maintain 3 Year Graph History")
            cmbGraphHistory.SelectedIndex = 0

            cmbGLHistory.Items.Clear()
            cmbGLHistory.Items.Add("Maintain ALL GL Transactions")
            cmbGLHistory.Items.Add("Maintain 5 Year GL Transactions")
            cmbGLHistory.Items.Add("Maintain 4 Year GL Transactions")
            cmbGLHistory.Items.Add("Maintain 3 Year GL Transactions")
            cmbGLHistory.SelectedIndex = 0

            cmbGraphHistory.Enabled = True
            cmbGLHistory.Enabled = True
            ' Rebuild is enabled only here, after PbsDate and Activated999 have been read.
            cmdRebuild.Enabled = True
            txtPassWord.Enabled = True
            lblStatus.Text = ""

        Catch ex As Exception

            lblStatus.TextAlign = ContentAlignment.MiddleLeft
            lblStatus.Text = ex.Message
            lblStatus.BackColor = Color.LightYellow
            ' After a failed connect the rebuild stays locked.
            cmdRebuild.Enabled = False
            txtPassWord.Enabled = True
        End Try

    End Sub

End Class
