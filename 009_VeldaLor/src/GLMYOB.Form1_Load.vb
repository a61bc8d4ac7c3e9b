' Loads business details and saved export settings from the PBS database, lets the user edit
' export options and a Peach-to-MYOB GL crossover table, and runs the export. Form1_Load reads the
' connection parts from the constructor's params, reads business info, then calls getOptions and
' getCrossOver to fill the controls and dtXover from userlist rows. updateOptions and
' updateCrossOver write those values back to the same userlist rows as underscore-joined strings,
' keyed by optionsUID and crossoverUID. The export button checks the required GL codes, archives
' old files through chkFolders, then calls the export routines in a fixed order.
Option Compare Text

Imports System.IO
Imports PeachFTP
Imports Reports
Imports System.Globalization
Imports System.ComponentModel


Partial Public Class GLMYOB
    Inherits System.Windows.Forms.UserControl

    Dim dsGLtrn As New DataSet
    ''' <summary>
    ''' Holds the crossover rows as three string columns. The columns are added in getCrossOver, so
    ''' that method can run only once per instance, because adding a duplicate column name throws.
    ''' </summary>
    Dim dtXover As New DataTable("GLDef")
    Dim dvXover As New DataView
    Dim ImportClearingCtrl As String = ""
    Dim splitDB As Boolean = False

    Dim parentParams As String = ""
    Dim ServerIP As String = ""
    Dim DBLcn As String = ""
    ''' <summary>
    ''' Stays 0 until a saved options row is read or first written. updateOptions sends it as the
    ''' row's UID.
    ''' </summary>
    Dim optionsUID As Integer = 0
    Dim crossoverUID As Integer = 0

    ''' <summary>
    ''' The culture is set to en-AU before the controls are built, so text such as dateFrom is
    ''' parsed and formatted the Australian way on this thread. params must hold at least four
    ''' "~"-separated parts, which Form1_Load reads later.
    ''' </summary>
    Sub New(Optional ByVal params As String = "")

        ' This call is required by the Windows Form Designer.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        InitializeComponent()

        parentParams = params

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            DBLcn = parentParams.Split("~")(2)
            ServerIP = parentParams.Split("~")(3)

            Dim infoTbls As New DataTable
            Dim strSQL As String = "Select info.name, ImportClearingCtrl, Activated999 from businfo, info, glinfo"
            Dim ds As New DataSet
            ds = NetObj.GetPBSDataDS(strSQL, DBLcn, "Pbs.mdb", 1, True, ServerIP, "", False, "")

            ' A DataSetName beginning with "!" is treated as an error message from the data call
            ' and rethrown as is.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            infoTbls = ds.Tables(0).Copy

            If infoTbls.Rows.Count = 0 Then
                Throw New Exception("!Info Table not found")
            End If

            txtPeachDB.Text = DBLcn
            ' Only row 0 is read. Appending "" turns a DBNull into an empty string before Trim.
            txtBusinessName.Text = Trim(infoTbls.Rows(0).Item("Name") & "")
            ImportClearingCtrl = Trim(infoTbls.Rows(0).Item("ImportClearingCtrl") & "")
            ' A DBNull in Activated999 makes CBool throw, so the options and crossover are then
            ' not loaded.
            splitDB = CBool(infoTbls.Rows(0).Item("Activated999"))

            ' getOptions ends early when no options row exists, but getCrossOver still runs after
            ' it.
            getOptions()
            getCrossOver()
            Application.DoEvents()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Reads one fixed userlist row. Its value holds 18 or 19 "_"-separated parts in the exact
    ''' order updateOptions writes them. With no row, the user is prompted, the controls keep their
    ''' defaults and optionsUID stays 0.
    ''' </summary>
    Private Sub getOptions()
        Dim username As String = "GLMYOB_Settings"
        Dim field As String = "GLMYOB_Options"
        Dim strSQL As String = "Select uid,username,field,value from userlist where username ='" & username & "' "
        strSQL += "and field ='" & field & "' "
        Dim ds As New DataSet
        ds = NetObj.GetPBSDataDS(strSQL, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
        If ds.Tables(0).Rows.Count = 0 Then
            Application.DoEvents()
            MsgBox("Please fill out the options tab first...")
            Exit Sub
        End If

        optionsUID = Val(ds.Tables(0).Rows(0).Item("UID") & "")

        Try
            ' Positions hold only while no saved text contains "_". With fewer than 18 parts, the
            ' access past the end throws after the earlier controls are set, and the Catch shows
            ' the message.
            Dim data As String() = Trim(ds.Tables(0).Rows(0).Item("value") & "").Split("_")
            dateFrom.Text = data(0)
            dateTo.Text = data(1)
            chkExportSuppliers.Checked = CBool(data(2))
            radExportGIItems.Checked = CBool(data(3))
            chkIncludePurchJrnls.Checked = CBool(data(4))
            txtGLRounding.Text = data(5)
            radExportGIServices.Checked = CBool(data(6))
            txtSOH.Text = data(7)
            txtCloseStk.Text = data(8)
            txtImportGI.Text = data(9)
            chkPaidZero.Checked = CBool(data(10))
            radV19Std.Checked = CBool(data(11))
            radV19Prem.Checked = CBool(data(12))
            radV2013.Checked = CBool(data(13))
            txtImpClearing.Text = data(14)
            chkExOrdNo.Checked = CBool(data(15))
            chkClearSuppBal.Checked = CBool(data(16))
            chkEnableDiv.Checked = CBool(data(17))
            ' Strings saved with only 18 parts still load. radV2020 then keeps its current value.
            If data.Length > 18 Then
                radV2020.Checked = CBool(data(18))
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Adding a Boolean to the List(Of String) stores "True" or "False", which CBool in getOptions
    ''' reads back. The order of the adds must match the indexes read there.
    ''' </summary>
    Public Sub updateOptions()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim username As String = "GLMYOB_Settings"
            Dim field As String = "GLMYOB_Options"
            Dim updString As String = ""
            Dim fieldlst As New List(Of String)
            Dim valuelst As New List(Of String)
            Dim updStr As String = ""
            Dim updFinalStr As String = ""
            Dim uFld As New List(Of String)
            uFld.Add(dateFrom.Text)
            uFld.Add(dateTo.Text)
            uFld.Add(chkExportSuppliers.Checked)
            uFld.Add(radExportGIItems.Checked)
            uFld.Add(chkIncludePurchJrnls.Checked)
            uFld.Add(txtGLRounding.Text)
            uFld.Add(radExportGIServices.Checked)
            uFld.Add(txtSOH.Text)
            uFld.Add(txtCloseStk.Text)
            uFld.Add(txtImportGI.Text)
            uFld.Add(chkPaidZero.Checked)
            uFld.Add(radV19Std.Checked)
            uFld.Add(radV19Prem.Checked)
            uFld.Add(radV2013.Checked)
            uFld.Add(txtImpClearing.Text)
            uFld.Add(chkExOrdNo.Checked)
            uFld.Add(chkClearSuppBal.Checked)
            uFld.Add(chkEnableDiv.Checked)
            uFld.Add(radV2020.Checked)


            updString = String.Join("_", uFld)
            fieldlst.Add("UID")
            fieldlst.Add("Username")
            fieldlst.Add("Field")
            fieldlst.Add("Value")

            ' The payload is a header row of column names and a value row. Fields are joined by
            ' "~_" and rows by "~|", giving
            ' "UID~_Username~_Field~_Value~|0~_GLMYOB_Settings~_GLMYOB_Options~_<value>".
            valuelst.Add(String.Join("~_", fieldlst))
            fieldlst.Clear()
            fieldlst.Add(optionsUID)
            fieldlst.Add(username)
            fieldlst.Add(field)
            fieldlst.Add(updString)
            valuelst.Add(String.Join("~_", fieldlst))
            updStr = String.Join("~|", valuelst)

            updFinalStr = NetObj.UpdatePbsDataDX(updStr, "Userlist", DBLcn, "pbs.mdb", ServerIP, False, "")
            If Mid(updFinalStr, 1, 1) = "!" Then
                Throw New Exception(updFinalStr)
            End If
            ' When the row was sent with UID 0, the UID is looked up afterwards, so later saves
            ' carry it.
            If optionsUID = 0 Then optionsUID = userlistUID(username, field, DBLcn, ServerIP)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try
        ' This line sits outside the Try, so the cursor is reset after an error too.
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' AutoGenerateColumns is off, so the grid shows only its three existing columns, bound by name
    ''' to the same fields as dtXover. Each "_"-separated part of the saved value goes to AddGLLine.
    ''' An empty value still yields one empty part, because Split of "" returns a single element.
    ''' </summary>
    Private Sub getCrossOver()
        dgCrossOver.AutoGenerateColumns = False
        dgCrossOver.Columns(0).DataPropertyName = "Lne"
        dgCrossOver.Columns(1).DataPropertyName = "PeachGL"
        dgCrossOver.Columns(2).DataPropertyName = "MYOBGL"

        Dim tableSchema As Type

        tableSchema = System.Type.GetType("System.String")

        dtXover.Columns.Add("Lne", tableSchema)
        dtXover.Columns.Add("PeachGL", tableSchema)
        dtXover.Columns.Add("MYOBGL", tableSchema)

        Dim username As String = "GLMYOB_Settings"
        Dim field As String = "GLMYOB_CrossOver"
        Dim strSQL As String = "Select uid,username,field,value from userlist where username ='" & username & "' "
        strSQL += "and field ='" & field & "' "
        Dim ds As New DataSet
        ds = NetObj.GetPBSDataDS(strSQL, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
        If ds.Tables(0).Rows.Count > 0 Then
            crossoverUID = Val(ds.Tables(0).Rows(0).Item("UID") & "")
            Dim tmpRows() As String = Trim(ds.Tables(0).Rows(0).Item("value") & "").Split("_")

            For i As Integer = 0 To tmpRows.Length - 1
                AddGLLine(tmpRows(i))
            Next

        End If

    End Sub

    Private Sub updateCrossOver()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim rw As Integer = 0

            ' One blank PeachGL or MYOBGL on any row cancels the whole save. Exit Try skips the
            ' write but still reaches the cursor reset.
            For rw = 0 To dtXover.Rows.Count - 1
                If Trim(dtXover.Rows(rw).Item("PeachGL") & "") = "" Or Trim(dtXover.Rows(rw).Item("MYOBGL") & "") = "" Then
                    MsgBox("Enter Value for Each Column...", vbExclamation)
                    Exit Try
                End If

            Next

            Dim username As String = "GLMYOB_Settings"
            Dim field As String = "GLMYOB_CrossOver"
            Dim updString As String = ""
            Dim fieldlst As New List(Of String)
            Dim valuelst As New List(Of String)
            Dim updStr As String = ""
            Dim updFinalStr As String = ""

            Dim uFld As New List(Of String)

            Dim tmpVal As String
            For rw = 0 To dtXover.Rows.Count - 1
                tmpVal = ""
                ' Each row is stored as "Peach|MYOB" and Lne is not kept. Rows (1-1000, 100) and
                ' (2-2000, 200) give "1-1000|100_2-2000|200".
                tmpVal = Trim(dtXover.Rows(rw).Item("PeachGL") & "") & "|" & Trim(dtXover.Rows(rw).Item("MYOBGL") & "")
                uFld.Add(tmpVal)
            Next

            updString = String.Join("_", uFld)
            fieldlst.Add("UID")
            fieldlst.Add("Username")
            fieldlst.Add("Field")
            fieldlst.Add("Value")

            valuelst.Add(String.Join("~_", fieldlst))
            fieldlst.Clear()
            fieldlst.Add(crossoverUID)
            fieldlst.Add(username)
            fieldlst.Add(field)
            fieldlst.Add(updString)
            valuelst.Add(String.Join("~_", fieldlst))
            updStr = String.Join("~|", valuelst)

            updFinalStr = NetObj.UpdatePbsDataDX(updStr, "Userlist", DBLcn, "pbs.mdb", ServerIP, False, "")
            If Mid(updFinalStr, 1, 1) = "!" Then
                Throw New Exception(updFinalStr)
            End If
            ' This mirrors updateOptions. The UID found after the first save keeps later saves on
            ' the same row.
            If crossoverUID = 0 Then crossoverUID = userlistUID(username, field, DBLcn, ServerIP)
            MsgBox("GL Definitions saved...", vbInformation)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Moves the previous export files into History before new ones are written, naming each with
    ''' the ticks since midnight. Errors are shown but do not stop the export. An empty folder box
    ''' gives "/History" at the file system root.
    ''' </summary>
    Sub chkFolders()
        PictureBox1.Visible = False
        PictureBox2.Visible = False
        PictureBox3.Visible = False
        Try
            If Not Directory.Exists(Trim(txtExportFolder.Text) & "/History") Then
                Directory.CreateDirectory(Trim(txtExportFolder.Text) & "/History")
            End If
            ' If any move throws, such as when the target exists, the files after it in this list
            ' are not moved.
            If File.Exists(Trim(txtExportFolder.Text) & "/Jrnls.txt") Then
                File.Move(Trim(txtExportFolder.Text) & "/Jrnls.txt", Trim(txtExportFolder.Text) & "/History/Jrnls-" & TimeOfDay.Ticks & ".txt")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/Suppliers.txt") Then
                File.Move(Trim(txtExportFolder.Text) & "/Suppliers.txt", Trim(txtExportFolder.Text) & "/History/Suppliers-" & TimeOfDay.Ticks & ".txt")
            End If
            If File.Exists(Trim(txtExportFolder.Text) & "/ItemPur.txt") Then
                File.Move(Trim(txtExportFolder.Text) & "/ItemPur.txt", Trim(txtExportFolder.Text) & "/History/ItemPur-" & TimeOfDay.Ticks & ".txt")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' chkFolders runs before the checks below, so old files are archived even when a check then
    ''' stops the export. Each failed check opens tab 2, focuses the empty box and enables the
    ''' button again.
    ''' </summary>
    Private Sub btnExportTrans_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportTrans.Click
        txtTotalDebit.Text = "0"
        txtTotalCredit.Text = "0"
        txtVariance.Text = "0"
        txtRounding.Text = "0"

        chkFolders()
        btnExportTrans.Enabled = False
        Application.DoEvents()

        If Trim(txtGLRounding.Text & "") = "" Then
            MsgBox("MYOB Rounding GLCode Required...", vbExclamation)
            Me.TabControl1.SelectedIndex = 2
            btnExportTrans.Enabled = True
            txtGLRounding.Focus()
            Exit Sub
        End If

        If Trim(txtSOH.Text & "") = "" Then
            MsgBox("Stock on Hand GLCode Required...", vbExclamation)
            Me.TabControl1.SelectedIndex = 2
            btnExportTrans.Enabled = True
            txtSOH.Focus()
            Exit Sub
        End If

        If Trim(txtCloseStk.Text & "") = "" Then
            MsgBox("Closing Stock GLCode Required...", vbExclamation)
            Me.TabControl1.SelectedIndex = 2
            btnExportTrans.Enabled = True
            txtCloseStk.Focus()
            Exit Sub
        End If
        ' Under Option Compare Text, > "" is true for any non-empty code. The clearing code is
        ' required only when an import GI code is set.
        If Trim(txtImportGI.Text & "") > "" Then
            If Trim(txtImpClearing.Text & "") = "" Then
                MsgBox("Import Clearing GLCode is Required...", vbExclamation)
                Me.TabControl1.SelectedIndex = 2
                btnExportTrans.Enabled = True
                txtImpClearing.Focus()
                Exit Sub
            End If
        End If

        ' The journals always export first. Suppliers, purchases and the balance reset follow only
        ' as their options allow.
        ExportGLJrnls()

        If chkExportSuppliers.Checked Then
            ExportSuppliers()
        End If

        ' ElseIf allows at most one purchase export. Items win when both options are checked.
        If radExportGIItems.Checked Then
            ExportGITrans()
        ElseIf radExportGIServices.Checked Then
            ExportServicePurchases()
        End If

        If chkClearSuppBal.Checked Then
            ResetSupplierBalances()
        End If
        ' The button is enabled again only when chkNoFlag is checked. Otherwise it stays disabled
        ' after a run.
        If chkNoFlag.Checked Then
            btnExportTrans.Enabled = True
        End If

        lblStatus.Text = ">>> Completed..."
        Me.Cursor = Cursors.Default
        Application.DoEvents()

    End Sub

End Class
