' Loads and saves the settings for a per-database export of ledger transactions, and runs that
' export from a user control. The constructor stores a "~"-separated parameter string, and the
' Load handler parses it to reach the data source. Load then reads the business info, the saved
' options (getOptions) and the account cross-over table (getCrossOver) into the controls.
' updateOptions and updateCrossOver write those controls back as single delimited strings in
' userlist rows, and they remember each row's UID once it is known. The export button archives old
' CSV files, checks the required codes, and then runs the export steps in a fixed order.
Option Compare Text

Imports System.Threading
Imports System.Globalization
Imports System.IO

Partial Public Class GLXero
    Inherits System.Windows.Forms.UserControl

    Dim dsGLtrn As New DataSet
    ''' <summary>
    ''' Named "GLDef"; getCrossOver gives it three string columns (Lne, PeachGL, XEROGL), and
    ''' updateCrossOver reads rows back from it.
    ''' </summary>
    Dim dtXover As New DataTable("GLDef")
    Dim dvXover As New DataView
    Dim ImportClearingCtrl As String = ""
    Dim GSTPayableCtrl As String = ""
    Dim GSTInputCtrl As String = ""
    Dim PurchCtrl As String = ""
    Dim SalesCtrl As String = ""
    Dim splitDB As Boolean = False
    Dim parentParams As String = ""
    Dim ServerIP As String = ""
    Dim DBLcn As String = ""
    ''' <summary>
    ''' UIDs of the options and cross-over userlist rows; 0 means no row has been found or saved
    ''' yet.
    ''' </summary>
    Dim optionsUID As Integer = 0
    Dim crossoverUID As Integer = 0

    Public Sub New(Optional ByVal params As String = "")
        ' Sets en-AU on the current thread before the controls are built, so dates and numbers in
        ' this thread are formatted and parsed with Australian conventions (day before month).
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        InitializeComponent()
        ' Only stored here; Form1_Load splits it later.
        parentParams = params
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The location is field 2 and the server is field 3 of the "~"-split string, e.g.
            ' "a~b~Lcn~Srv" gives DBLcn = "Lcn" and ServerIP = "Srv"; fewer than four fields
            ' throws, and the Catch shows that error.
            DBLcn = parentParams.Split("~")(2)
            ServerIP = parentParams.Split("~")(3)
            Dim dt As New DataTable
            ' Selects from three tables with no join condition; only the first returned row is
            ' used.
            Dim info As String = "Select info.name, ImportClearingCtrl, GSTPayableCtrl, GSTInputCtrl, PurchCtrl, SalesCtrl, Activated999 from businfo, info, glinfo"
            Dim ds As New DataSet
            ds = NetObj.GetPBSDataDS(info, DBLcn, "Pbs.mdb", 1, True, ServerIP, "", False, "")
            ' A DataSetName starting with "!" carries an error message, which is rethrown so the
            ' Catch below displays it.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            dt = ds.Tables(0).Copy
            If dt.Rows.Count = 0 Then
                Throw New Exception("!Info Table not found")
            End If
            txtPeachDB.Text = DBLcn
            ' Appending "" turns a DBNull field into an empty string before Trim.
            txtBusinessName.Text = Trim(dt.Rows.Item(0).Item("Name") & "")
            ImportClearingCtrl = Trim(dt.Rows.Item(0).Item("ImportClearingCtrl") & "")
            GSTPayableCtrl = Trim(dt.Rows.Item(0).Item("GSTPayableCtrl") & "")
            GSTInputCtrl = Trim(dt.Rows.Item(0).Item("GSTInputCtrl") & "")
            PurchCtrl = Trim(dt.Rows.Item(0).Item("PurchCtrl") & "")
            SalesCtrl = Trim(dt.Rows.Item(0).Item("SalesCtrl") & "")
            ' CBool throws on a null Activated999, which skips the option and cross-over loading.
            splitDB = CBool(dt.Rows.Item(0).Item("Activated999"))
            ' Options load before the cross-over grid; an exception in getOptions is caught here,
            ' and getCrossOver is then not called.
            getOptions()
            getCrossOver()
            Application.DoEvents()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub getOptions()
        Dim whr As String = "GLXERO_Settings"
        Dim fld As String = "GLXERO_Options"
        ' The options live in one userlist row keyed by username "GLXERO_Settings" and field
        ' "GLXERO_Options".
        Dim cmd As String = "Select uid,username,field,value from userlist where username ='" & whr & "' "
        cmd &= "and field ='" & fld & "' "
        Dim ds As New DataSet
        ds = NetObj.GetPBSDataDS(cmd, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
        ' With no saved row, the controls keep their designer defaults and optionsUID stays 0, so
        ' the next updateOptions saves under UID 0.
        If ds.Tables(0).Rows.Count = 0 Then
            Application.DoEvents()
            MsgBox("Please fill out the options tab first...")
            Exit Sub
        End If
        optionsUID = Val(ds.Tables(0).Rows(0)("UID") & "")
        Dim optns As String = Trim(ds.Tables(0).Rows(0)("value") & "")
        ' The positions must match the order updateOptions writes in; a value holding fewer than
        ' 17 "_"-separated parts throws at the first missing index.
        Dim optnArr() As String = optns.Split("_")
        dateFrom.Text = optnArr(0)
        dateTo.Text = optnArr(1)
        ' Boolean flags are stored as "True"/"False" text and convert back implicitly when
        ' assigned to Checked.
        chkExportGIServices.Checked = optnArr(2)
        chkIncludePurchJrnls.Checked = optnArr(3)
        txtGLRounding.Text = optnArr(4)
        txtSOH.Text = optnArr(5)
        txtCloseStk.Text = optnArr(6)
        txtImportGI.Text = optnArr(7)
        radXeroStd.Checked = optnArr(8)
        txtImpClearing.Text = optnArr(9)
        txtGSTPayable.Text = optnArr(10)
        txtFreightPurch.Text = optnArr(11)
        chkClearSuppBal.Checked = optnArr(12)
        chkEnableDiv.Checked = optnArr(13)
        radXeroSummary.Checked = optnArr(14)
        chkIncCOGS.Checked = optnArr(15)
        chkAddGST.Checked = optnArr(16)
        ' Called only after every control has been filled from the saved string.
        showChecks()
    End Sub

    Public Sub updateOptions()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim whr As String = "GLXERO_Settings"
            Dim fld As String = "GLXERO_Options"
            Dim valStr As String = ""
            Dim lst1 As New List(Of String)
            Dim lst2 As New List(Of String)
            Dim result As String = ""
            Dim qry As String = ""
            Dim cmd As New List(Of String)
            ' The order of these 17 entries defines the stored format that getOptions reads by
            ' index, so no field may itself contain "_".
            cmd.Add(dateFrom.Text)
            cmd.Add(dateTo.Text)
            cmd.Add(chkExportGIServices.Checked)
            cmd.Add(chkIncludePurchJrnls.Checked)
            cmd.Add(txtGLRounding.Text)
            cmd.Add(txtSOH.Text)
            cmd.Add(txtCloseStk.Text)
            cmd.Add(txtImportGI.Text)
            cmd.Add(radXeroStd.Checked)
            cmd.Add(txtImpClearing.Text)
            cmd.Add(txtGSTPayable.Text)
            cmd.Add(txtFreightPurch.Text)
            cmd.Add(chkClearSuppBal.Checked)
            cmd.Add(chkEnableDiv.Checked)
            cmd.Add(radXeroSummary.Checked)
            cmd.Add(chkIncCOGS.Checked)
            cmd.Add(chkAddGST.Checked)
            valStr = String.Join("_", cmd)
            lst2.Add("UID")
            lst2.Add("Username")
            lst2.Add("Field")
            lst2.Add("Value")
            ' The payload is a header of column names and one row of values, fields joined by "~_"
            ' and rows by "~|", e.g.
            ' "UID~_Username~_Field~_Value~|0~_GLXERO_Settings~_GLXERO_Options~_<values>".
            lst1.Add(String.Join("~_", lst2))
            lst2.Clear()
            lst2.Add(optionsUID)
            lst2.Add(whr)
            lst2.Add(fld)
            lst2.Add(valStr)
            lst1.Add(String.Join("~_", lst2))
            qry = String.Join("~|", lst1)
            result = NetObj.UpdatePbsDataDX(qry, "Userlist", DBLcn, "pbs.mdb", ServerIP, False, "")
            ' A result starting with "!" is an error message and is raised for the Catch below.
            If Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If
            ' After the first save under UID 0, the row's real UID is looked up so later saves
            ' target that row.
            If optionsUID = 0 Then optionsUID = userlistUID(whr, fld, DBLcn, ServerIP)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
        Me.Cursor = Cursors.Default
    End Sub


    Private Sub getCrossOver()
        dgCrossOver.AutoGenerateColumns = False
        dgCrossOver.Columns(0).DataPropertyName = "Lne"
        dgCrossOver.Columns(1).DataPropertyName = "PeachGL"
        dgCrossOver.Columns(2).DataPropertyName = "XEROGL"
        Dim strType As Type = Type.GetType("System.String")
        dtXover.Columns.Add("Lne", strType)
        dtXover.Columns.Add("PeachGL", strType)
        dtXover.Columns.Add("XEROGL", strType)
        Dim whr As String = "GLXERO_Settings"
        Dim fld As String = "GLXERO_CrossOver"
        Dim cmd As String = "Select uid,username,field,value from userlist where username ='" & whr & "' "
        cmd &= "and field ='" & fld & "' "
        Dim ds As New DataSet
        ds = NetObj.GetPBSDataDS(cmd, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
        If ds.Tables(0).Rows.Count > 0 Then
            crossoverUID = Val(ds.Tables(0).Rows(0)("UID") & "")
            Dim xovers As String = Trim(ds.Tables(0).Rows(0)("value") & "")
            ' The stored value is "_"-separated pairs, e.g. "1000|200_1100|210" gives two items
            ' for AddGLLine; an empty value still gives one empty item.
            Dim xoverArr() As String = xovers.Split("_")
            For k = 0 To xoverArr.Length - 1
                AddGLLine(xoverArr(k))
            Next
        End If

    End Sub

    Private Sub updateCrossOver()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim k As Integer = 0
            For k = 0 To dtXover.Rows.Count - 1
                ' Every row needs both codes; one blank cell shows a warning, and Exit Try skips
                ' the save while the cursor is still reset below.
                If Trim(dtXover.Rows(k)("PeachGL") & "") = "" Or Trim(dtXover.Rows(k)("XEROGL") & "") = "" Then
                    MsgBox("Enter Value for Each Column...", MsgBoxStyle.Exclamation)
                    Exit Try
                End If
            Next
            Dim whr As String = "GLXERO_Settings"
            Dim fld As String = "GLXERO_CrossOver"
            Dim valStr As String = ""
            Dim lst1 As New List(Of String)
            Dim lst2 As New List(Of String)
            Dim result As String = ""
            Dim qry As String = ""
            Dim cmd As New List(Of String)
            For k = 0 To dtXover.Rows.Count - 1
                Dim lineText As String = ""
                ' Each row becomes "PeachGL|XEROGL", e.g. 1000 and 200 give "1000|200", which is
                ' the same format getCrossOver splits on.
                lineText = Trim(dtXover.Rows(k)("PeachGL") & "") & "|" & Trim(dtXover.Rows(k)("XEROGL") & "")
                cmd.Add(lineText)
            Next
            valStr = String.Join("_", cmd)
            lst2.Add("UID")
            lst2.Add("Username")
            lst2.Add("Field")
            lst2.Add("Value")
            lst1.Add(String.Join("~_", lst2))
            lst2.Clear()
            lst2.Add(crossoverUID)
            lst2.Add(whr)
            lst2.Add(fld)
            lst2.Add(valStr)
            lst1.Add(String.Join("~_", lst2))
            qry = String.Join("~|", lst1)
            result = NetObj.UpdatePbsDataDX(qry, "Userlist", DBLcn, "pbs.mdb", ServerIP, False, "")
            If Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If
            ' As in updateOptions, the UID is fetched once after the first save of a new row.
            If crossoverUID = 0 Then crossoverUID = userlistUID(whr, fld, DBLcn, ServerIP)
            MsgBox("GL Definitions saved...", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Public Sub chkFolders()
        ' Both picture boxes are hidden on every run.
        PictureBox1.Visible = False
        PictureBox3.Visible = False
        Try
            ' Creates the History subfolder so the moves below have a destination.
            If Directory.Exists(Trim(txtExportFolder.Text) & "/History") = False Then
                Dim dir As DirectoryInfo = Directory.CreateDirectory(Trim(txtExportFolder.Text) & "/History")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Jrnls.csv") Then
                ' TimeOfDay.Ticks is appended so that each archived copy gets a distinct name
                ' within a day.
                File.Move(Trim(txtExportFolder.Text) & "/Jrnls.csv", Trim(txtExportFolder.Text) & "/History/Jrnls-" & TimeOfDay.Ticks & ".csv")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Suppliers.csv") Then
                File.Move(Trim(txtExportFolder.Text) & "/Suppliers.csv", Trim(txtExportFolder.Text) & "/History/Suppliers-" & TimeOfDay.Ticks & ".csv")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Purchases.csv") Then
                File.Move(Trim(txtExportFolder.Text) & "/Purchases.csv", Trim(txtExportFolder.Text) & "/History/ItemPur-" & TimeOfDay.Ticks & ".csv")
            End If
            ' Any other file whose path contains "Jrnls" is also moved, for example Jrnls2.csv to
            ' History/Jrnls2_<ticks>.csv.
            Dim fl() As String = Directory.GetFiles(Trim(txtExportFolder.Text))
            If fl.Length > 0 Then
                For k = 0 To fl.Length - 1
                    ' The comparison ignores case, and Jrnls.csv has already been moved above, so
                    ' only the other journal files remain at this point.
                    If InStr(fl(k), "Jrnls", CompareMethod.Text) > 0 Then
                        File.Move(fl(k), fl(k).Replace("/Jrnls", "/History/Jrnls").Replace(".csv", "_" & TimeOfDay.Ticks & ".csv"))
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any file or folder error is shown, and the rest of the archiving is skipped.
            MsgBox(ex.Message)
            Exit Sub
        End Try

    End Sub

    Private Sub btnExportTrans_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExportTrans.Click
        ' The totals are reset before the folders are archived and before anything is checked.
        txtTotalDebit.Text = "0"
        txtTotalCredit.Text = "0"
        txtVariance.Text = "0"
        txtRounding.Text = "0"


        ' Previous export files are archived even when a check below then stops the export.
        chkFolders()
        btnExportTrans.Enabled = False
        Application.DoEvents()
        ' Each missing required code opens tab index 2, re-enables the button, focuses the empty
        ' box and stops.
        If Trim(txtGLRounding.Text & "") = "" Then
            MsgBox("XERO Rounding GLCode Required...", MsgBoxStyle.Exclamation)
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
        ' The import clearing code is required only when an import code has been entered.
        If Trim(txtImportGI.Text & "") > "" Then
            If Trim(txtImpClearing.Text & "") = "" Then
                MsgBox("Import Clearing GLCode is Required...", MsgBoxStyle.Exclamation)
                TabControl1.SelectedIndex = 2
                btnExportTrans.Enabled = True
                txtImpClearing.Focus()
                Exit Sub
            End If
        End If
        If Trim(txtGSTPayable.Text & "") > "" Then
            If Trim(txtGSTPayable.Text & "") = "" Then
                MsgBox("GST Payable GLCode is Required...", MsgBoxStyle.Exclamation)
                TabControl1.SelectedIndex = 2
                btnExportTrans.Enabled = True
                txtGSTPayable.Focus()
                Exit Sub
            End If
        End If
        If Trim(txtFreightPurch.Text & "") > "" Then
            If Trim(txtFreightPurch.Text & "") = "" Then
                MsgBox("Freight Purchases GLCode is Required...", MsgBoxStyle.Exclamation)
                TabControl1.SelectedIndex = 2
                btnExportTrans.Enabled = True
                txtFreightPurch.Focus()
                Exit Sub
            End If
        End If

        ' Journals are always exported; purchases and the supplier-balance reset follow only when
        ' their options are set.
        ExportGLJrnls()

        If radXeroStd.Checked AndAlso chkExportGIServices.Checked = True Then
            ExportPurchases()
        End If

        If chkClearSuppBal.Checked = True Then
            ResetSupplierBalances()
        End If

        ' The button is re-enabled only when chkNoFlag is checked; otherwise it stays disabled
        ' after an export.
        If chkNoFlag.Checked = True Then
            btnExportTrans.Enabled = True
        End If


        lblStatus.Text = ">>> Completed..."

        Me.Cursor = Cursors.Default
        Application.DoEvents()
    End Sub

End Class
