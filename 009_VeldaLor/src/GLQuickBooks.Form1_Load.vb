' Loads business details and saved settings for a GL export control, then runs an export on
' request. The constructor keeps a "~"-separated parameter string, and Load reads the database
' location and server from it. getOptions and getCrossOver rely on those values, so they must run
' after them. Settings live as userlist rows holding underscore-joined text: updateOptions and
' updateCrossOver write them back, and they remember each row's uid after the first save. The
' export button archives old output files, checks the required GL codes, then calls getGLCodes,
' ExportGLJrnls and the optional exports in a fixed order.
Option Compare Text

Imports System.IO
Imports PeachOnlineServer.NetObj
Imports FentaZa.Reports

Partial Public Class GLQuickBooks
    Inherits UserControl

    Dim ImportClearingCtrl As String = ""
    Dim GLName_Round As String = ""

    ''' <summary>
    ''' Taken from the Activated999 column; a DBNull there cannot convert to Boolean, and the error
    ''' ends up in Load's message box.
    ''' </summary>
    Dim splitDB As Boolean = False
    Dim parentParams As String = ""
    Dim ServerIP As String = ""
    Dim DBLcn As String = ""

    ''' <summary>
    ''' Uid of the stored options and cross-over rows; 0 means no row is known yet, and the update
    ''' methods look the uid up after their first save.
    ''' </summary>
    Dim optionsUID As Integer = 0
    Dim crossoverUID As Integer = 0
    Dim dsGLtrn As DataSet = New DataSet
    Dim dsGLCodes As DataSet = New DataSet

    ''' <summary>
    ''' In-memory mapping table that getCrossOver gives three string columns and binds to
    ''' dgCrossOver. Adding the same column names a second time throws, so getCrossOver runs once
    ''' per instance.
    ''' </summary>
    Dim dtXover As New DataTable("GLDef")
    Dim dvXover As New DataView


    ''' <summary>
    ''' The thread culture is set before the controls are built, so date and number text on this
    ''' control is read and formatted as en-AU.
    ''' </summary>
    Public Sub New(Optional ByVal params As String = "")
        System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
        InitializeComponent()
        parentParams = params
    End Sub


    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try

            ' With params "a~b~dbpath~server", index 2 gives "dbpath" and index 3 gives "server".
            ' A string with fewer than four parts throws IndexOutOfRange, which the Catch below
            ' reports.
            DBLcn = parentParams.Split("~")(2)
            ServerIP = parentParams.Split("~")(3)

            Dim tbl As New DataTable

            Dim ssql As String
            ' The three tables are listed without a join, and only the first returned row is read.
            ssql = "Select info.name, ImportClearingCtrl, Activated999 from businfo, info, glinfo"
            Dim ds4 As New DataSet
            ds4 = GetPBSDataDS(ssql, DBLcn, _
                               "Pbs.mdb", 1, True, ServerIP, "", False, "")

            ' The data call signals failure through a DataSet name that starts with "!";
            ' rethrowing puts that text in the message box.
            If Mid(ds4.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds4.DataSetName)
            End If

            tbl = ds4.Tables(0).Copy
            If tbl.Rows.Count = 0 Then Throw New Exception("!Info Table not found")


            txtPeachDB.Text = DBLcn
            ' Appending "" turns a DBNull field into an empty string before Trim.
            txtBusinessName.Text = Trim(tbl.Rows(0).Item("Name") & "")

            ImportClearingCtrl = Trim(tbl.Rows(0).Item("ImportClearingCtrl") & "")
            splitDB = tbl.Rows(0).Item("Activated999")

            ' Options are loaded before the cross-over grid, and both depend on DBLcn and ServerIP
            ' being set above.
            getOptions()
            getCrossOver()

            Application.DoEvents()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region "   Options"

    Private Sub getOptions()

        Dim username As String = "GLQBooks_Settings"
        Dim field As String = "GLQBooks_Options"

        Dim ssql As String

        ssql = "Select uid,username,field,value from userlist where username ='" & username & "' "
        ssql = ssql & "and field ='" & field & "' "

        Dim ds As New DataSet
        ds = GetPBSDataDS(ssql, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

        ' When no settings row exists, loading stops and optionsUID stays 0, so the first
        ' updateOptions call stores the row and then finds its uid.
        If ds.Tables(0).Rows.Count = 0 Then
            Application.DoEvents()
            MsgBox("Please fill out the options tab first...", MsgBoxStyle.OkOnly)
            Exit Sub
        End If

        optionsUID = Val(ds.Tables(0).Rows(0).Item("UID") & "")
        ' Values are matched by position. A typed value that contains "_", such as a rounding code
        ' "9-99_X", splits into two entries and shifts every later option by one.
        Dim Options() As String = Trim(ds.Tables(0).Rows(0).Item("value") & "").Split("_")

        ' Booleans come back from the text "True"/"False". A bad entry stops loading at that
        ' position with a message, and later controls keep their designer values.
        Try
            dateFrom.Text = Options(0)
            dateTo.Text = Options(1)
            chkExportSuppliers.Checked = Options(2)
            chkExportGIServices.Checked = Options(3)
            chkIncludePurchJrnls.Checked = Options(4)
            txtGLRounding.Text = Options(5)
            txtSOH.Text = Options(6)
            txtCloseStk.Text = Options(7)
            txtImportGI.Text = Options(8)
            chkPaidZero.Checked = Options(9)
            radV2014.Checked = Options(10)
            txtImpClearing.Text = Options(11)
            chkExOrdNo.Checked = Options(12)
            chkClearSuppBal.Checked = Options(13)
            chkEnableDiv.Checked = Options(14)

            ' Each entry from index 15 on is guarded by the array length, so a stored string with
            ' only 15 entries still loads and leaves the newer controls unchanged.
            If Options.Length > 15 Then
                chkIncludeName.Checked = Options(15)
            End If

            If Options.Length > 16 Then
                chkSuppTerms.Checked = Options(16)
            End If

            If Options.Length > 17 Then
                radVCloud.Checked = Options(17)
            End If

            If Options.Length > 18 Then
                txtFillNameWith.Text = Options(18)
            End If

            If Options.Length > 19 Then
                chkBlankMemo.Checked = Options(19)
            End If

            If Options.Length > 20 Then
                chkMemoToDecr.Checked = Options(20)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the 21 entries in the same order getOptions reads them. A new option must be appended
    ''' at the end here and read behind a length check in getOptions.
    ''' </summary>
    Public Sub updateOptions()

        Try
            Me.Cursor = Cursors.WaitCursor

            Dim username As String = "GLQBooks_Settings"
            Dim field As String = "GLQBooks_Options"

            Dim Value As String = ""
            Dim flds As New List(Of String)
            Dim vals As New List(Of String)
            Dim flds_vals As String = ""
            Dim updValue As String = ""

            Dim Options As New List(Of String)
            Options.Add(dateFrom.Text)
            Options.Add(dateTo.Text)
            ' A Boolean added to a List(Of String) becomes "True" or "False", which getOptions
            ' converts back.
            Options.Add(chkExportSuppliers.Checked)
            Options.Add(chkExportGIServices.Checked)
            Options.Add(chkIncludePurchJrnls.Checked)
            Options.Add(txtGLRounding.Text)
            Options.Add(txtSOH.Text)
            Options.Add(txtCloseStk.Text)
            Options.Add(txtImportGI.Text)
            Options.Add(chkPaidZero.Checked)
            Options.Add(radV2014.Checked)
            Options.Add(txtImpClearing.Text)
            Options.Add(chkExOrdNo.Checked)
            Options.Add(chkClearSuppBal.Checked)
            Options.Add(chkEnableDiv.Checked)
            Options.Add(chkIncludeName.Checked)
            Options.Add(chkSuppTerms.Checked)
            Options.Add(radVCloud.Checked)
            Options.Add(txtFillNameWith.Text)
            Options.Add(chkBlankMemo.Checked)
            Options.Add(chkMemoToDecr.Checked)
            Value = String.Join("_", Options)
            flds.Add("UID")
            flds.Add("Username")
            flds.Add("Field")
            flds.Add("Value")
            ' The payload has a record of field names and a record of values, with fields joined
            ' by "~_" and records by "~|":
            ' "UID~_Username~_Field~_Value~|0~_GLQBooks_Settings~_GLQBooks_Options~_<value>".
            vals.Add(String.Join("~_", flds))
            flds.Clear()
            flds.Add(optionsUID)
            flds.Add(username)
            flds.Add(field)
            flds.Add(Value)
            vals.Add(String.Join("~_", flds))

            flds_vals = String.Join("~|", vals)
            updValue = UpdatePbsDataDX(flds_vals, "Userlist", DBLcn, "pbs.mdb", ServerIP, False, "")
            If Mid(updValue, 1, 1) = "!" Then
                Throw New Exception(updValue)
            End If
            ' After the first save, the new row's uid is fetched, so later saves send it instead
            ' of 0.
            If optionsUID = 0 Then optionsUID = userlistUID(username, field, DBLcn, ServerIP)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        ' Runs after both success and failure, because the Catch does not leave the method.
        Me.Cursor = Cursors.Default

    End Sub

#End Region

#Region "    Cross Over  "

    Private Sub getCrossOver()

        ' With auto-generation off, only the three designer columns show, bound by position to
        ' Lne, PeachGL and QuickBooksGL.
        dgCrossOver.AutoGenerateColumns = False

        dgCrossOver.Columns(0).DataPropertyName = "Lne"
        dgCrossOver.Columns(1).DataPropertyName = "PeachGL"
        dgCrossOver.Columns(2).DataPropertyName = "QuickBooksGL"

        Dim dCol As Type
        dCol = System.Type.GetType("System.String")
        dtXover.Columns.Add("Lne", dCol)
        dtXover.Columns.Add("PeachGL", dCol)
        dtXover.Columns.Add("QuickBooksGL", dCol)

        Dim username As String = "GLQBooks_Settings"
        Dim field As String = "GLQBooks_CrossOver"

        Dim ssql As String

        ssql = "Select uid,username,field,value from userlist where username ='" & username & "' "
        ssql = ssql & "and field ='" & field & "' "

        Dim ds As New DataSet
        ds = GetPBSDataDS(ssql, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

        If ds.Tables(0).Rows.Count > 0 Then

            crossoverUID = Val(ds.Tables(0).Rows(0).Item("UID") & "")

            ' Each "_"-separated entry is a "code|code" pair written by updateCrossOver and handed
            ' to AddGLLine. A stored empty value still yields one empty entry.
            Dim vals() As String = Trim(ds.Tables(0).Rows(0).Item("value") & "").Split("_")

            Dim i As Integer
            For i = 0 To vals.Length - 1
                AddGLLine(vals(i))
            Next

        End If

    End Sub

    Private Sub updateCrossOver()

        Try
            Me.Cursor = Cursors.WaitCursor

            Dim i As Integer = 0
            For i = 0 To dtXover.Rows.Count - 1
                ' Any row missing either code stops the save before anything is written. Exit Try
                ' skips to the cursor reset below.
                If Trim(dtXover.Rows(i).Item("PeachGL") & "") = "" _
                Or Trim(dtXover.Rows(i).Item("QuickBooksGL") & "") = "" Then
                    MsgBox("Enter Value for Each Column...", MsgBoxStyle.Exclamation)
                    Exit Try
                End If
            Next

            Dim username As String = "GLQBooks_Settings"
            Dim field As String = "GLQBooks_CrossOver"

            Dim Value As String = ""
            Dim flds As New List(Of String)
            Dim vals As New List(Of String)
            Dim flds_vals As String = ""
            Dim updValue As String = ""

            Dim tmpValue As String = ""

            Dim Options As New List(Of String)

            For i = 0 To dtXover.Rows.Count - 1
                tmpValue = ""
                ' Rows ("1-1000", "Bank") and ("2-2000", "Payables") give the stored value
                ' "1-1000|Bank_2-2000|Payables". A code that contains "_" or "|" would split
                ' differently when read back.
                tmpValue = Trim(dtXover.Rows(i).Item("PeachGL") & "") & "|" & Trim(dtXover.Rows(i).Item("QuickBooksGL") & "")
                Options.Add(tmpValue)
            Next

            Value = String.Join("_", Options)
            flds.Add("UID")
            flds.Add("Username")
            flds.Add("Field")
            flds.Add("Value")
            vals.Add(String.Join("~_", flds))
            flds.Clear()
            flds.Add(crossoverUID)
            flds.Add(username)
            flds.Add(field)
            flds.Add(Value)
            vals.Add(String.Join("~_", flds))

            flds_vals = String.Join("~|", vals)
            updValue = UpdatePbsDataDX(flds_vals, "Userlist", DBLcn, "pbs.mdb", ServerIP, False, "")
            If Mid(updValue, 1, 1) = "!" Then
                Throw New Exception(updValue)
            End If

            ' The same uid lookup as in updateOptions, so repeated saves go to one row.
            If crossoverUID = 0 Then crossoverUID = userlistUID(username, field, DBLcn, ServerIP)

            MsgBox("GL Definitions saved...", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        Me.Cursor = Cursors.Default

    End Sub

#End Region


    ''' <summary>
    ''' Hides four picture boxes and makes sure a History subfolder exists. It moves each earlier
    ''' output file there, so the export writes new files. The suffix is TimeOfDay.Ticks, the time
    ''' since midnight in 100-nanosecond units; at 10:00 it is 360000000000. A failure is only shown
    ''' in a message, and the export that called this carries on.
    ''' </summary>
    Public Sub chkFolders()

        PictureBox1.Visible = False
        PictureBox2.Visible = False
        PictureBox3.Visible = False
        PictureBox8.Visible = False

        Try
            If Not Directory.Exists(Trim(txtExportFolder.Text) & "/History") Then
                Directory.CreateDirectory(Trim(txtExportFolder.Text) & "/History")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Jrnls.csv") Then
                IO.File.Move(Trim(txtExportFolder.Text) & "/Jrnls.csv", Trim(txtExportFolder.Text) & "/History/Jrnls-" & TimeOfDay.Ticks & ".csv")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Purchases.csv") Then
                IO.File.Move(Trim(txtExportFolder.Text) & "/Purchases.csv", Trim(txtExportFolder.Text) & "/History/Purchases-" & TimeOfDay.Ticks & ".csv")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Jrnls.iif") Then
                IO.File.Move(Trim(txtExportFolder.Text) & "/Jrnls.iif", Trim(txtExportFolder.Text) & "/History/Jrnls-" & TimeOfDay.Ticks & ".iif")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Purchases.iif") Then
                IO.File.Move(Trim(txtExportFolder.Text) & "/Purchases.iif", Trim(txtExportFolder.Text) & "/History/Purchases-" & TimeOfDay.Ticks & ".iif")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Suppliers.txt") Then
                IO.File.Move(Trim(txtExportFolder.Text) & "/Suppliers.txt", Trim(txtExportFolder.Text) & "/History/Suppliers-" & TimeOfDay.Ticks & ".txt")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

#Region "   Export Transactions "


    ''' <summary>
    ''' Totals are cleared and old files are archived before validation, so a run that fails
    ''' validation has still moved the previous output. Each failed check opens tab 2, focuses the
    ''' empty field and enables the button again.
    ''' </summary>
    Private Sub btnExportTrans_Click(sender As System.Object, e As System.EventArgs) Handles btnExportTrans.Click

        txtTotalDebit.Text = "0"
        txtTotalCredit.Text = "0"
        txtVariance.Text = "0"
        txtRounding.Text = "0"

        chkFolders()


        btnExportTrans.Enabled = False
        Application.DoEvents()

        If Trim(txtGLRounding.Text & "") = "" Then
            MsgBox("QuickBooks Rounding GLCode Required...", MsgBoxStyle.Exclamation)
            TabControl1.SelectedIndex = 2
            btnExportTrans.Enabled = True
            txtGLRounding.Focus()
            Exit Sub
        End If
        If Trim(txtSOH.Text & "") = "" Then
            MsgBox("Stock on Hand GLCode Required...", MsgBoxStyle.Exclamation)
            TabControl1.SelectedIndex = 2
            btnExportTrans.Enabled = True
            txtSOH.Focus()
            Exit Sub
        End If
        If Trim(txtCloseStk.Text & "") = "" Then
            MsgBox("Closing Stock GLCode Required...", MsgBoxStyle.Exclamation)
            TabControl1.SelectedIndex = 2
            btnExportTrans.Enabled = True
            txtCloseStk.Focus()
            Exit Sub
        End If
        ' An import clearing code is required only when an import GI code is entered; "> ''" here
        ' is true for any non-empty text.
        If Trim(txtImportGI.Text & "") > "" Then
            If Trim(txtImpClearing.Text & "") = "" Then
                MsgBox("Import Clearing GLCode is Required...", MsgBoxStyle.Exclamation)
                TabControl1.SelectedIndex = 2
                btnExportTrans.Enabled = True
                txtImpClearing.Focus()
                Exit Sub
            End If
        End If

        ' GL codes are loaded before the journal export, and the optional exports run after it in
        ' this order, each depending on its check box.
        getGLCodes()

        ExportGLJrnls()

        If chkExportSuppliers.Checked Then
            ExportSuppliers()
        End If

        If chkExportGIServices.Checked Then
            ExportServicePurchases()
        End If

        If chkClearSuppBal.Checked Then
            ResetSupplierBalances()
        End If

        If chkExportIESales.Checked Then
            ExportSalesInvoices()
        End If

        ' The button stays disabled after a completed run unless chkNoFlag is checked.
        If chkNoFlag.Checked Then
            btnExportTrans.Enabled = True
        End If

        ' The status text is set after the export calls return.
        lblStatus.Text = ">>> Completed..."

        Me.Cursor = Cursors.Default

        Application.DoEvents()

    End Sub

#End Region


    Public Event GLEvents As GLEventsEventHandler

End Class
