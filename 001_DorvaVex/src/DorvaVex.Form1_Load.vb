' Startup and settings code for the sync form. Load reads the settings file and wires labels and
' the web service address. It then registers the store on the stats server and fills the
' consignment area list. It checks that RefPart has the MfgOEM index, and if not it forces a full,
' optimised first sync. The settings file holds 16 lines, and LoadIniFile must read them in the
' order SaveIniFile writes them. optimiseRefFile rebuilds PBSRef.mdb into a fresh file and hands
' it to createRefIndexes before copying it back; btnUpdate_Click and the timer then start the
' download.
Imports System.IO.File
Imports System.IO
Imports PeachOnlineServer.OnlineORDER
Imports System.Math


Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tp, tp1 As TabPage
        If Debugger.IsAttached Then
            devMode = True

        End If
        ' Keeps only the text before the first dash of the version, so "1.2.3-beta" gives the
        ' title suffix " - 1.2.3".
        Me.Text = Me.Text & " - " & Trim(Share.Version.Split("-"c)(0))

        AboutBox.lblVersionDate.Text = Share.Version
        lblAltIP.Text = "  DB: " + Share.DbLocation + "   "
        ' Runs before the index check below, so a missing MfgOEM index can still override the sync
        ' choice LoadIniFile made.
        LoadIniFile()

        txtPrefSupp.Text = Share.SuppCode
        txtSuppName.Text = Share.SuppName

        txtCompanyName.Text = Share.StoreCode & " - " & Share.CompanyName
        ' Appends the preferred supplier code to the option captions, so a caption "Missing" with
        ' code ABC becomes "Missing *ABC".
        optMissing.Text = optMissing.Text & " *" & txtPrefSupp.Text
        optPrefSupp.Text = optPrefSupp.Text & " " & txtPrefSupp.Text
        chkABCoreOnly.Text = txtPrefSupp.Text & " Only"
        ' Must be set before GetCustomerStats, which calls the same web service proxy.
        pws.Url = "http://" & Share.HostIP & "/peachonlineserver/Online.asmx"
        btnCancel.Enabled = True
        btnCancel.Text = "Close   "
        GetCustomerStats()

        GetCsgnArea()

        ' Read here because optimiseRefFile relies on it to choose between creating a new database
        ' and copying a template.
        dbVersion = Share.accessVersion()

        ' Without MfgOEM, the sync is locked to a full run with optimise on, because only the
        ' optimise path creates that index in createRefIndexes.
        If indexExists(Share.DbLocation & "\PbsRef.mdb", "RefPart", "MfgOEM") = False Then
            MfgOEMIndexCreated = False
            chkOptimise.Checked = True
            chkOptimise.Enabled = False
            radFullSync.Checked = True
            radFullSync.Enabled = False
            radQuickSync.Checked = False
            radQuickSync.Enabled = False
        Else
            MfgOEMIndexCreated = True
        End If
        StartupCompleted = True
        Application.DoEvents()

        ' In auto-start mode, Timer1_Tick runs the jobs two seconds after Load returns.
        If Share.AutoStart Then
            Timer1.Interval = 2000
            Timer1.Start()
        End If

        ReportViewer1.RefreshReport()
        ' Removing a tab takes its buttons off the form, and Timer1_Tick uses that to skip the
        ' matching auto job.
        If Login.chkSyncProducts.Checked = False Then
            tp = New TabPage
            tp = TabControl1.TabPages(0)
            TabControl1.Controls.Remove(tp)

        End If
        If Login.chkSendSalesData.Checked = False Then
            tp1 = New TabPage
            tp1 = TabPage3
            TabControl1.Controls.Remove(tp1)
        End If
        ' Keys the supplier tables on their code columns so rows can be looked up by code; ADO.NET
        ' rejects the key if the column already holds duplicate codes.
        Share.pbsSuppKey(0) = Share.dtPBSSuppliers.Columns("SuppCode")
        Share.dtPBSSuppliers.PrimaryKey = Share.pbsSuppKey
        Share.refSuppKey(0) = Share.dtRefSuppliers.Columns("MfgCode")
        Share.dtRefSuppliers.PrimaryKey = Share.refSuppKey
        ' Defaults to one month back; DateAdd clamps a day 31 to the last day of a shorter month.
        dtSuperseded.Value = DateAdd(DateInterval.Month, -1, Now())
    End Sub
    ''' <summary>
    ''' Opens the database in shared, writable mode and compares every index name on RefPart
    ''' case-insensitively without stopping at the first match. It then closes the database.
    ''' Exceptions from opening the file are not caught here.
    ''' </summary>
    Public Function indexExists(ByVal dbName As String, tableName As String, indexName As String) As Boolean
        Dim i As Integer
        Dim refdb As Microsoft.Office.Interop.Access.Dao.Database
        refdb = DBEngine.OpenDatabase(dbName, False, False, "")
        indexExists = False

        For i = 0 To refdb.TableDefs(tableName).Indexes.Count - 1
            If LCase(refdb.TableDefs("RefPart").Indexes(i).Name) = LCase(indexName) Then
                indexExists = True
            End If
        Next
        refdb.Close()
    End Function

    Public Sub GetCustomerStats()
        Dim dr As DataRow
        Dim tbl As DataTable
        Dim result As String
        Dim errString As String

        'should only be one record for this store code  - open and insert or update customer record
        Try
            Cursor = Cursors.WaitCursor
            ' Quotes in the store code are doubled, so O'Neil is sent as 'O''Neil'; concatenating
            ' "" turns a Nothing code into an empty string.
            dsCustomerStats = pws.GetCDS("Select * from Customer where StoreCode = '" & Strings.Replace(Share.StoreCode & "", "'", "''") & "'", "Customer", WebRefFileLcn, "bradezastats.mdb")

            If dsCustomerStats.Tables.Count > 0 Then
                If dsCustomerStats.Tables(0).Rows.Count > 0 Then

                    ' Exactly one row gives the UID (Val yields 0 for non-numeric text) and the
                    ' last sync date. More than one row logs an error and closes the form. No rows
                    ' leaves CustomerUID at 0.
                    If dsCustomerStats.Tables(0).Rows.Count = 1 Then
                        CustomerUID = Val(dsCustomerStats.Tables(0).Rows(0)("UID"))

                        If IsDate(dsCustomerStats.Tables(0).Rows(0)("LastDataSyncDate")) Then
                            LastUpdatedDate = dsCustomerStats.Tables(0).Rows(0)("LastDataSyncDate")
                        Else
                            LastUpdatedDate = Nothing
                        End If
                    Else
                        If dsCustomerStats.Tables(0).Rows.Count > 1 Then               'should only be one
                            Share.WriteAction("Duplicate Customer Store Codes Found, please contact Bramble Systems...", True)
                            Close()
                        End If
                    End If
                Else
                    CustomerUID = 0
                End If
                'if store customer record not found  then add one
                dsCustomerStats.Reset()
                tbl = New DataTable
                tbl.TableName = "Customer"
                tbl.Columns.Add("UID", Type.GetType("System.Double"))
                tbl.Columns.Add("StoreCode", Type.GetType("System.String"))
                tbl.Columns.Add("StoreName", Type.GetType("System.String"))
                tbl.Columns.Add("DatabaseLcn", Type.GetType("System.String"))
                tbl.Columns.Add("PbsVersion", Type.GetType("System.String"))
                tbl.Columns.Add("FirstActualSyncDate", Type.GetType("System.DateTime"))
                tbl.Columns.Add("LastActualSyncDate", Type.GetType("System.DateTime"))
                tbl.Columns.Add("LastDuration", Type.GetType("System.Double"))
                tbl.Columns.Add("LastDataSyncDate", Type.GetType("System.DateTime"))

                dr = tbl.NewRow
                dr("UID") = CustomerUID
                dr("StoreCode") = Share.StoreCode
                dr("StoreName") = Share.StoreName
                dr("DatabaseLcn") = Share.DbLocation
                dr("PbsVersion") = Share.PbsVersion
                tbl.Rows.Add(dr)
                dsCustomerStats.Tables.Add(tbl)
                result = pws.UpdateDS(dsCustomerStats, WebRefFileLcn + "\bradezastats.mdb")
                ' UpdateDS reports failure with a result starting with "!", which is logged as is.
                If Mid(result, 1, 1) = "!" Then
                    Share.WriteAction(result, True)
                Else
                    ' Re-reads the row after the update and drops one server-side column so the
                    ' table matches the shape built above.
                    dsCustomerStats = pws.GetCDS("Select * from Customer where StoreCode = '" & Strings.Replace(Share.StoreCode & "", "'", "''") & "'", "Customer", WebRefFileLcn, "bradezastats.mdb")
                    dsCustomerStats.Tables(0).Columns.Remove("PeachPro")
                End If
            Else
                ' With no tables, the dataset's name carries the server error text. A "file
                ' already in use" error becomes a busy message, and CS1 versus CS2 tells whether
                ' this branch or the exception handler produced it.
                errString = "GetCustomerStats: Error -" + dsCustomerStats.DataSetName
                If InStr(LCase(errString), "file already in use") > 0 Then errString = "Server Busy, try again shortly. if problem persists, please contact Bramble Systems. (code:CS1)"
                Share.WriteAction(errString, True)
                Close()
            End If

        Catch ex As Exception
            errString = "GetCustomerStats: Error -" + dsCustomerStats.DataSetName
            If InStr(LCase(errString), "file already in use") > 0 Then errString = "Server Busy, try again shortly. if problem persists, please contact Bramble Systems. (code:CS2)"
            Share.WriteAction(errString, True)
            Close()
        End Try
        Cursor = Cursors.Default
    End Sub

    Public Sub GetCsgnArea()
        'get customer csgn area list filter by active and webservice location
        Try
            Dim ds As New DataSet
            Dim tString As String
            Dim dr As DataRow
            Dim cnt As Integer
            Dim tWSL As String

            tString = "select Area, WebServiceLocation, BranchName from CsgnArea "
            ' Access LIKE uses * as its wildcard, so only locations starting with "AB" match; the
            ' area > '.' test drops empty areas.
            tString = tString & "where WebServiceLocation like 'AB*' and area > '.'"

            ds = NetObj.GetPBSData(tString, "CsgnArea", peachdb, "", 0, False, "", "", False, "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    ' The placeholder sits at index 0, so index 0 means no area is chosen.
                    cboCsgnArea.Items.Add("(Select Area)")
                    For cnt = 0 To ds.Tables(0).Rows.Count - 1
                        dr = ds.Tables(0).Rows(cnt)
                        tWSL = Trim(dr("WebServiceLocation") & "")

                        ' Mid from position 3 drops the two-letter prefix and keeps up to six
                        ' characters: area N1, location AB123456X, branch North gives "N1 - 123456
                        ' - North".
                        cboCsgnArea.Items.Add(Trim(dr("Area") & "") & " - " & Mid(tWSL, 3, 6) & " - " & Trim(dr("BranchName") & ""))

                    Next
                    cboCsgnArea.SelectedIndex = 0
                    cboCsgnArea.Visible = True
                    lblCsgn.Visible = True
                    ' Only reached when rows exist; with an empty result the combo and label stay
                    ' hidden and csgnActive is left unchanged.
                    csgnActive = True
                End If
            Else
                MsgBox("Error connecting to Database", MsgBoxStyle.Exclamation)

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        End Try
    End Sub
    Public Sub LoadIniFile()
        Dim fName As String
        Dim fStream As FileStream
        Dim rStream As StreamReader
        Dim ts As String

        Try
            txtCurrentProcess.Text = "Loading Settings..."
            Application.DoEvents()
            ' The leading backslash makes this path relative to the current drive's root; a copy
            ' in the startup folder takes precedence.
            fName = "\Pbsvb\ABSync\DorvaVexInfo.pbs"
            If IO.File.Exists(Application.StartupPath & "\DorvaVexInfo.pbs") Then
                fName = Application.StartupPath & "\DorvaVexInfo.pbs"
            End If
            If IO.File.Exists(fName) Then 'Load client info
                fStream = New FileStream(fName, FileMode.Open)
                rStream = New StreamReader(fStream)
                ' Values are read in SaveIniFile's write order. "True"/"False" lines convert to
                ' Boolean when assigned. On the first read or conversion failure the inner catch
                ' stops reading, and the remaining controls keep their designer values.
                Try
                    chkUpdateAltF7.Checked = rStream.ReadLine
                    chkDescr.Checked = rStream.ReadLine
                    chkUpdateSKU.Checked = rStream.ReadLine
                    chkBrand.Checked = rStream.ReadLine
                    chkPriceF.Checked = rStream.ReadLine
                    chkCurrCost.Checked = rStream.ReadLine
                    chkPrefSuppALL.Checked = rStream.ReadLine
                    chkCoreLines.Checked = rStream.ReadLine
                    chkUsePackSize.Checked = rStream.ReadLine
                    ts = CStr(rStream.ReadLine)
                    If IsDate(ts) Then
                        txtLastUpd.Text = ts
                    End If
                    chkRetailCalc.Checked = rStream.ReadLine
                    chkCoreGroups.Checked = rStream.ReadLine
                    chkDTSSupp.Checked = rStream.ReadLine
                    chkORDSupp.Checked = rStream.ReadLine
                    chkChangePart.Checked = rStream.ReadLine
                    newTermsHaveBeenRead = rStream.ReadLine
                Catch ex As Exception

                End Try
                rStream.Close()
            Else
                MsgBox("Please review tick options before starting Sync...", MsgBoxStyle.Information)
            End If

            ' An empty last-update value, or the "FIRST SYNC" marker that IsDate rejects, forces a
            ' locked full sync.
            If txtLastUpd.Text = "" Then
                txtLastUpd.Text = "FIRST SYNC"
                radFullSync.Checked = True
                radFullSync.Enabled = False
                radQuickSync.Enabled = False

            Else
                radQuickSync.Checked = True
            End If

            ' These five options end up checked after every load, whatever the file held.
            chkUpdateSKU.Checked = True
            chkBrand.Checked = True
            chkUpdateAltF7.Checked = True
            chkChangePart.Checked = True
            chkCoreLines.Checked = True

            txtCurrentProcess.Text = ""
            Application.DoEvents()

        Catch ex As Exception
            Share.WriteAction(ex.Message, True)
        End Try

    End Sub
    Public Sub SaveIniFile()
        Dim fName As String
        Dim fStream As FileStream
        Dim oStream As StreamWriter

        Try
            txtCurrentProcess.Text = "Saving Settings..."
            Application.DoEvents()
            ' Uses the same path choice as LoadIniFile so the two always work on the same file.
            fName = "\Pbsvb\ABSync\DorvaVexInfo.pbs"
            If IO.File.Exists(Application.StartupPath & "\DorvaVexInfo.pbs") Then
                fName = Application.StartupPath & "\DorvaVexInfo.pbs"
            End If
            ' FileMode.Create truncates an existing file, so the 16 lines below fully replace the
            ' old contents.
            fStream = New FileStream(fName, FileMode.Create)
            oStream = New StreamWriter(fStream)
            oStream.WriteLine(chkUpdateAltF7.Checked)
            oStream.WriteLine(chkDescr.Checked)
            oStream.WriteLine(chkUpdateSKU.Checked)
            oStream.WriteLine(chkBrand.Checked)
            oStream.WriteLine(chkPriceF.Checked)
            oStream.WriteLine(chkCurrCost.Checked)
            oStream.WriteLine(chkPrefSuppALL.Checked)
            oStream.WriteLine(chkCoreLines.Checked)
            oStream.WriteLine(chkUsePackSize.Checked)
            ' Writing "FIRST SYNC" here keeps the next load in first-sync mode until a real date
            ' is stored.
            oStream.WriteLine(txtLastUpd.Text)
            oStream.WriteLine(chkRetailCalc.Checked)
            oStream.WriteLine(chkCoreGroups.Checked)
            oStream.WriteLine(chkDTSSupp.Checked)
            oStream.WriteLine(chkORDSupp.Checked)
            oStream.WriteLine(chkChangePart.Checked)
            oStream.WriteLine(newTermsHaveBeenRead)
            oStream.Close()
            ' An OrangeRed status box marks a user stop, so the progress bar is not filled in that
            ' case.
            If txtCurrentProcess.BackColor = Color.OrangeRed Then
                txtCurrentProcess.Text = " User Stopped Update Process..."
            Else
                txtCurrentProcess.Text = "Settings Stored..."
                prgStatus.Maximum = 100
                prgStatus.Value = prgStatus.Maximum
            End If
            Application.DoEvents()

        Catch ex As Exception
            Share.WriteAction(ex.Message, True)

        End Try
    End Sub
    ''' <summary>
    ''' Auto mode: two seconds after the form is up, runs once the jobs whose tabs Load kept, the
    ''' sales send and then the product sync (ProcessUpdate follows when its download completes).
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        If btnSendSales.TopLevelControl Is Me Then btnSendSales_Click(btnSendSales, EventArgs.Empty)
        If btnUpdate.TopLevelControl Is Me Then btnUpdate_Click(btnUpdate, EventArgs.Empty)
    End Sub
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Until the terms are accepted, the button only shows the terms panel at a fixed spot.
        If Not newTermsHaveBeenRead Then
            pnlTerms.Visible = True
            pnlTerms.Location = New Point(2, 189)
            pnlTerms.Size = New Size(522, 294)
        Else
            btnUpdate.Enabled = False
            If chkOptimise.Checked = True Then
                ' A failed optimise aborts the sync.
                If Not optimiseRefFile() Then
                    Exit Sub
                End If
            End If
            downloadASyncData()
        End If

    End Sub
    Public Function optimiseRefFile() As Boolean

        Dim refdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim refnewdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim errString As String
        Dim fromFileName As String

        Try
            ' Opens exclusive and read-only, so the open fails while any other user has the file;
            ' that failure is the signal to ask everyone to exit.
            refdb = DBEngine.OpenDatabase(Share.DbLocation + "\PBSRef.mdb", True, True, "")
        Catch ex As Exception
            MsgBox("Before an optimise can be run please ensure all users have exited Bramble Systems. If necessary restart the server...")
            Return False
        End Try

        Try
            txtCurrentProcess.BackColor = Color.Orange
            txtCurrentProcess.Text = "Copying File..."
            Application.DoEvents()
            ' The .cpy backup is only made when absent, so an existing backup from an earlier run
            ' is kept.
            If IO.File.Exists(Share.DbLocation + "/Pbsref.cpy") = False Then
                Copy(Share.DbLocation + "/pbsref.mdb", Share.DbLocation + "/Pbsref.cpy")
            End If
        Catch ex As Exception
            refdb.Close()
            MsgBox(ex.Message)
            Return False
        End Try

        Try
            ' Clears a leftover .NEW file so CreateDatabase or the template copy starts fresh.
            If IO.File.Exists(Share.DbLocation + "/PBSRef.NEW") Then
                IO.File.Delete(Share.DbLocation + "/PBSRef.NEW")
            End If
            ' Older engine versions get a newly created database; otherwise a template file is
            ' copied in, and a missing template throws.
            If dbVersion < 12 Then
                errString = ";LANGID=0x0809;CP=1252;COUNTRY=0"
                refnewdb = DBEngine.CreateDatabase(Share.DbLocation + "\PBSRef.NEW", errString, 16)
            Else
                fromFileName = Share.DbLocation + "/PeachOnline/Database/pbs40.mdb"

                If File.Exists(fromFileName) Then
                    Copy(fromFileName, Share.DbLocation + "/PBSRef.NEW", True)
                    refnewdb = DBEngine.OpenDatabase(Share.DbLocation + "\PBSRef.new", True, False, "")
                Else
                    Throw New Exception("File not found: " + fromFileName)
                End If
            End If

            'write records to the new file
            txtCurrentProcess.Text = "Optimising Data..."
            Application.DoEvents()
            ' SELECT INTO creates each table in the new file without its indexes, which is why
            ' createRefIndexes runs next.
            refdb.Execute("Select * into RefDisc IN '" & Share.DbLocation & "\PBSRef.New' from RefDisc IN '" & Share.DbLocation & "\Pbsref.mdb'")
            refdb.Execute("Select * into RefLyt IN '" & Share.DbLocation & "\PBSRef.New' from RefLyt IN '" & Share.DbLocation & "\Pbsref.mdb'")
            refdb.Execute("Select * into RefMfg IN '" & Share.DbLocation & "\PBSRef.New' from RefMfg IN '" & Share.DbLocation & "\Pbsref.mdb'")
            refdb.Execute("Select * into Category IN '" & Share.DbLocation & "\PBSRef.New' from Category IN '" & Share.DbLocation & "\Pbsref.mdb'")
            ' RefPart is copied without the preferred supplier's rows (quotes doubled as above).
            refdb.Execute("SELECT * INTO [RefPart] IN '" & Share.DbLocation & "\PBSRef.New' FROM [RefPart] IN '" & Share.DbLocation & "\Pbsref.mdb' where MfgCode <> '" & Strings.Replace(txtPrefSupp.Text, "'", "''") & "'")
            txtCurrentProcess.Text = "Creating Indexes..."
            Application.DoEvents()

            If createRefIndexes(refdb, refnewdb) Then
                ' Both databases are closed and released before pbsref.mdb is overwritten by the
                ' new file.
                refdb.Close()
                refnewdb.Close()
                refdb = Nothing : refnewdb = Nothing
                txtCurrentProcess.Text = "Copying File..."
                Application.DoEvents()
                Copy(Share.DbLocation + "/PBSRef.NEW", Share.DbLocation + "/pbsref.mdb", True)
            Else
                refdb.Close()
                refnewdb.Close()
                MsgBox("Error creating indexes ..." & errorMessage)
                Return False
            End If
        Catch ex As Exception
            If refdb IsNot Nothing Then refdb.Close()
            If refnewdb IsNot Nothing Then refnewdb.Close()
            MsgBox(ex.Message)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Rebuilds indexes in the new file from the old one. For each table it compares index names
    ''' case-insensitively and appends any index the new table lacks, with the same name, fields and
    ''' uniqueness. Any error, such as a table missing from the new file, is stored in errorMessage
    ''' and returns False.
    ''' </summary>
    Public Function createRefIndexes(ByVal refdb As Microsoft.Office.Interop.Access.Dao.Database, refnewdb As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Dim idxFound As Boolean
        Dim end1, end21, idxCount As Integer
        Dim tTable As String
        Dim lastTable As Integer
        Dim tCnt, idxEnd, startid, tint As Integer
        Dim tIndex As String
        Dim idx As Microsoft.Office.Interop.Access.Dao.Index

        Try
            'first compare all missing indexes and ADD them
            lastTable = refdb.TableDefs.Count - 1
            For tint = 0 To lastTable
                tTable = refdb.TableDefs(tint).Name
                ' Skips tables whose names start with "MS" in any case, which covers Access system
                ' tables.
                If UCase(Mid(tTable, 1, 2)) = "MS" Then GoTo skipMS
                end1 = refdb.TableDefs(tint).Indexes.Count - 1
                end21 = refnewdb.TableDefs(tTable).Indexes.Count
                idxEnd = refdb.TableDefs(tTable).Indexes.Count
                idxCount = 0
                For tCnt = 0 To idxEnd - 1
                    idxFound = False
                    tIndex = refdb.TableDefs(tTable).Indexes(tCnt).Name
                    For startid = 0 To end21 - 1
                        If UCase(refnewdb.TableDefs(tTable).Indexes(startid).Name) = UCase(tIndex) Then
                            idxFound = True
                        End If
                    Next
                    If idxFound = False Then
                        idxCount = idxCount + 1
                        idx = refnewdb.TableDefs(tTable).CreateIndex()
                        idx.Name = refdb.TableDefs(tTable).Indexes(tCnt).Name
                        idx.Fields = refdb.TableDefs(tTable).Indexes(tCnt).Fields
                        idx.Unique = refdb.TableDefs(tTable).Indexes(tCnt).Unique
                        refnewdb.TableDefs(tTable).Indexes.Append(idx)
                        txtCurrentProcess.Text = "Adding Index: " & tTable & " : " & idx.Name
                        Application.DoEvents()
                    End If
                Next
skipMS:
            Next
            ' Makes sure the new file has MfgOEM on (MfgCode, OEM), the index Form1_Load checks
            ' for on the next start.
            If indexExists(Share.DbLocation + "\PBSRef.New", "RefPart", "MfgOEM") = False Then
                refnewdb.Execute("CREATE  INDEX MfgOEM ON REFPART (MfgCode, OEM)")
                txtCurrentProcess.Text = "Adding Index: MfgOEM"
                Application.DoEvents()
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
