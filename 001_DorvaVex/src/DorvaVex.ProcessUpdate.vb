' Runs a store data sync and records its outcome. ProcessUpdate resets the panel, opens two Access
' databases and their recordsets, then calls the update steps in order; a full sync adds
' UpdateReferenceFile before UpdateProducts and ImportCoreLines. Valid is shared with the Cancel
' button, and each step after the first runs only while Valid stays true. After a completed run,
' UpdateCustomerDate reads the newest RefPart date and saves run duration and sync dates into
' dsCustomerStats.
Imports Microsoft.Office.Interop.Access

Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

    Public Sub ProcessUpdate(ByVal FullSync As Boolean)

        'when cancel button is clicked the update is determinded via the valid variable (becomes false)
        Valid = True

        ' Cancel is enabled and focused so the run can be stopped, and Update is disabled so a
        ' second run cannot start over this one.
        btnCancel.Enabled = True
        btnCancel.Text = "Cancel   "
        btnCancel.Select()
        btnUpdate.Enabled = False

        ' The counter is reset so each run starts from zero.
        changedBarcodes = 0

        'clear panel
        txtCurrentProcess.Clear()
        txtFinishTime.Clear()
        txtStartTime.Clear()
        txtPartsScanned.Clear()
        txtBarcodeMatch.Clear()
        txtBarCodeNoMatch.Clear()

        'set start time and initialise status 
        txtStartTime.Text = Now
        txtCurrentProcess.Text = "Retrieving Store Details..."
        txtCurrentProcess.BackColor = Color.Yellow
        ' DoEvents repaints the status box and lets a pending Cancel click be handled before the
        ' databases open.
        Application.DoEvents()

        PbsRefDb = DBEngine.OpenDatabase(DbLocation + "\pbsref.mdb")
        ProdRefSet = PbsRefDb.OpenRecordset("RefPart")
        ' The Index chooses which key a Seek on this table-type recordset uses.
        ProdRefSet.Index = "MfgBarCode"

        Pbsdb = DBEngine.OpenDatabase(DbLocation + "\pbs.mdb")
        ProdSet = Pbsdb.OpenRecordset("Product")
        ProdSet.Index = "Part"

        ProdAltSet = Pbsdb.OpenRecordset("ProdAlt")
        ProdAltSet.Index = "ProdSupp"

        InfoSet = Pbsdb.OpenRecordset("Info")

        PbsInfoSet = Pbsdb.OpenRecordset("PbsInfo")

        ' ProdDuplicates is read once, from the current PbsInfo record, before any step runs.
        ProdDuplicates = PbsInfoSet.Fields("ProdDuplicates").Value

        ' The options frame is locked so settings cannot change mid-run.
        fraOptions.Enabled = False

        ' A step that clears Valid makes the remaining steps skip.
        If FullSync Then
            UpdateReferenceFile()

            If Valid Then
                UpdateProducts()
            End If

            If Valid Then
                ImportCoreLines()
            End If

        Else
            UpdateProducts()
            If Valid Then
                ImportCoreLines()
            End If
        End If

        ' A leading "!" in the status text marks an error. Either way the buttons and options
        ' are re-enabled and the recordsets and databases closed.
        If Mid(txtCurrentProcess.Text, 1, 1) = "!" Then
            Me.Cursor = Cursors.Default
            txtCurrentProcess.BackColor = Color.Orange
        Else
            Me.Cursor = Cursors.Default

            If Valid Then
                If nomatchCnt > 0 Then
                    ' Str puts a leading space before positive numbers, so 5 unmatched products
                    ' show as " 5".
                    WriteAction("ABSync Update has Completed... " + Str(nomatchCnt) + "  products are not matched by Primary Part and Barcode and have Preferred Supplier Code : *" + txtPrefSupp.Text + " . Please run a report for this new supplier code to rectify any errors.", False)
                    Application.DoEvents()
                End If

                txtCurrentProcess.BackColor = Color.LightGreen

                prgStatus.Value = 0
                btnCancel.Text = "Close   "

                txtCurrentProcess.Text = " Completed..."
                txtBarcodeMatch.Text = Str(matchCnt)
                txtBarCodeNoMatch.Text = Str(nomatchCnt)
                txtPartsScanned.Text = "Total Parts Scanned: " + Str(pcnt)
            Else
                txtCurrentProcess.Text = " User Stopped Update Process..."
                Application.DoEvents()

                txtCurrentProcess.BackColor = Color.OrangeRed
                btnCancel.Text = "Close   "
            End If

            ' The format gives a day, a short month name and a four-digit year.
            txtLastUpd.Text = Now.ToString("dd/MMM/yyyy")
            ' UpdateCustomerDate parses both time boxes back with CDate, so it must run after this
            ' line.
            txtFinishTime.Text = Now
            If Valid Then UpdateCustomerDate()
        End If
        btnUpdate.Enabled = True
        btnCancel.Enabled = True
        fraOptions.Enabled = True

        ' The recordsets are closed before their databases, on the error, cancel and success paths
        ' alike.
        InfoSet.Close()
        PbsInfoSet.Close()
        ProdRefSet.Close()
        ProdSet.Close()
        ProdAltSet.Close()
        Pbsdb.Close()
        PbsRefDb.Close()
    End Sub


    Public Sub UpdateCustomerDate()

        Dim d As New DataSet

        Dim query As String = "SELECT Distinct  top 1 dateUpdated FROM RefPart order by dateUpdated Desc"

        d = NetObj.GetPBSData(query, "RefPart", DbLocation, "pbsref.mdb", 0, False, "", "", False, "")

        Dim datevar As Date

        If d.Tables.Count > 0 Then

            If d.Tables(0).Rows.Count > 0 Then

                ' If the value is not a date, datevar keeps its default Date value and that is
                ' what gets saved.
                If IsDate(d.Tables(0).Rows(0)(0)) Then
                    datevar = CDate(d.Tables(0).Rows(0)(0))

                End If

                Dim starttime As Date = CDate(txtStartTime.Text)
                Dim Endtime As Date = CDate(txtFinishTime.Text)
                ' For a start of 10:00:00 and a finish of 10:02:30, TotalSeconds is 150.
                Dim TimeDiff As TimeSpan = Endtime - starttime

                ' Results go into the first row of the first table of dsCustomerStats.
                dsCustomerStats.Tables(0).Rows(0).Item("LastDuration") = TimeDiff.TotalSeconds
                dsCustomerStats.Tables(0).Rows(0).Item("LastActualSyncDate") = Now.ToShortDateString
                dsCustomerStats.Tables(0).Rows(0).Item("LastDataSyncDate") = datevar

                Dim Status As String
                Status = pws.UpdateDS(dsCustomerStats, Me.WebRefFileLcn + "\bradezastats.mdb")

                If AutoStart Then WriteAction("Duration: " & Str(TimeDiff.TotalSeconds) & " Seconds", False)

                ' A status beginning with "!" is treated as an error and logged with the True
                ' flag.
                If Mid(Status, 1, 1) = "!" Then WriteAction(Status, True)

            Else
                WriteAction("No Parts in Reference File...", True)


            End If

        Else
            WriteAction("Error reading Reference File...", True)

        End If


    End Sub


End Class
