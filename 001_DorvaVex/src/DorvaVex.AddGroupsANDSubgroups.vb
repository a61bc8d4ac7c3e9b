' Assigns product groups and subgroups from the reference parts database, then refreshes the local
' Group and SubGroup tables from rows returned by a web service call. It can also rebuild a
' customer price matrix stored under the fixed customer code ABMATRIX. The bulk routine opens the
' DAO databases and recordsets itself and closes them all at its end, whatever happens in its
' second stage. Errors from the NetObj helpers are detected by a leading "!" in the returned text.
' Small form event handlers, a log writer and a query-to-DataSet helper complete the file.
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When GrpCodeOnly is set, the group level takes the subgroup codes: products get the
    ''' reference SubGroup as their GrpCode, and the Group table gets the web ProductGroup codes.
    ''' IncMatrix adds the price matrix import. The second stage (web import) runs even if the
    ''' product loop stopped early.
    ''' </summary>
    Public Sub AddGroupsANDSubgroups(ByVal GrpCodeOnly As Boolean, ByVal IncMatrix As Boolean)
        Dim iNeedsExpanding As Boolean
        Dim TblCode, TblName, StrMsg, PartNo, str5, WebCustCode As String
        Cursor = Cursors.WaitCursor
        toolStatus.Text = "Assigning Groups & Subgroups to Products..."
        Application.DoEvents()
        'open PbsRef Database
        PbsRefDb = DBEngine.OpenDatabase(Share.DbLocation & "\pbsref.mdb", False, False)
        ' Products are matched to reference parts by OEM. The "MfgBarCode" index set here is
        ' replaced by "OEM" inside the loop before any Seek.
        ProdRefSet = PbsRefDb.OpenRecordset("RefPart")
        ProdRefSet.Index = "MfgBarCode"
        Pbsdb = DBEngine.OpenDatabase(Share.DbLocation & "\pbs.mdb", False, False)
        ProdSet = Pbsdb.OpenRecordset("Product")
        ProdSet.Index = "Part"
        ProdAltSet = Pbsdb.OpenRecordset("ProdAlt")
        ProdAltSet.Index = "ProdSupp"
        'Update Products
        Dim GrpSet As Recordset = Pbsdb.OpenRecordset("Group")
        GrpSet.Index = "Code"
        Dim SubGrpSet As Recordset = Pbsdb.OpenRecordset("SubGroup")
        SubGrpSet.Index = "Code"
        Dim CustPrceSet As Recordset = Pbsdb.OpenRecordset("CustPrce")
        CustPrceSet.Index = "CustCode"
        ' The MoveLast/MoveFirst pair makes RecordCount cover the whole recordset before it is
        ' used as the progress bar maximum. It is skipped on an empty table, where MoveLast would
        ' fail.
        If Not ProdSet.EOF Then
            ProdSet.MoveLast(0)
            ProdSet.MoveFirst()
        End If
        Dim lineCount As Long = 0
        PartNo = ""
        StrMsg = ""
        toolProgress.Value = 0
        toolProgress.Maximum = ProdSet.RecordCount
        iNeedsExpanding = False
        If SubGrpSet.Fields("Code").Size < 6 Then iNeedsExpanding = True
        If GrpSet.Fields("Code").Size < 6 Then iNeedsExpanding = True
        If ProdSet.Fields("GrpCode").Size < 6 Then iNeedsExpanding = True
        If ProdSet.Fields("SubGroup").Size < 6 Then iNeedsExpanding = True
        If CustPrceSet.Fields("SubGroup").Size < 6 Then iNeedsExpanding = True
        If CustPrceSet.Fields("Group").Size < 6 Then iNeedsExpanding = True
        If iNeedsExpanding = True Then
        End If
        Do While Not ProdSet.EOF
            Try
                lineCount += 1
                pcnt += 1
                ' The guard keeps Value within Maximum, because assigning a value above Maximum to
                ' a progress bar throws.
                If lineCount <= toolProgress.Maximum Then toolProgress.Value = lineCount
                ' Repainting and pumping messages only every 100 records keeps the UI responsive
                ' without slowing the loop much.
                If lineCount Mod 100 = 0 Then
                    toolStatus.Text = " Updating Product File ..." + Str(lineCount)
                    Application.DoEvents()
                End If
                Dim match As Boolean = False
                'find Matching PbsRef Stock
                ProdRefSet.Index = "OEM"
                ' Appending "" turns a Null OEM into an empty string. Blank OEMs are never sought,
                ' so they stay unmatched.
                If Trim(ProdSet.Fields("OEM").Value & "") > "" Then
                    ProdRefSet.Seek("=", ProdSet.Fields("OEM").Value)
                    If Not ProdRefSet.NoMatch Then
                        match = True
                    End If
                End If
                'And Then if Match = true 
                If match = True Then
                    matchCnt = matchCnt + 1
                    EditRec(ProdSet)

                    If GrpCodeOnly Then
                        ' Mid truncates to the field's declared size. For example, a reference
                        ' SubGroup "ABCD12" with a GrpCode size of 4 stores "ABCD". The outer Trim
                        ' also removes any space left at the cut.
                        ProdSet.Fields("GrpCode").Value = Trim(Mid(Trim((ProdRefSet.Fields("SubGroup").Value & "")), 1, ProdSet.Fields("GrpCode").Size)) & ""
                    Else
                        ProdSet.Fields("GrpCode").Value = Trim(Mid(Trim((ProdRefSet.Fields("[Group]").Value & "")), 1, ProdSet.Fields("GrpCode").Size)) & ""
                        ProdSet.Fields("SubGroup").Value = Trim(Mid(Trim((ProdRefSet.Fields("SubGroup").Value & "")), 1, ProdSet.Fields("SubGroup").Size)) & ""
                    End If

                    UpdateRec(ProdSet)
                End If
                ' MoveNext is reached only when no exception occurred. The Catch block advances
                ' separately so that a failing record is not retried forever.
                ProdSet.MoveNext()

            Catch ex As Exception
                ' In unattended (AutoStart) mode, the first error is logged and the product loop
                ' ends. Interactively, the user chooses whether to skip the record and go on.
                If Share.AutoStart Then
                    Share.WriteAction("UpdateProducts: " & ex.Message, True)
                    Exit Do
                Else
                    If MsgBox("Line: " & Str(lineCount) & " -  Part: " & PartNo & " - " & ex.Message & ". Continue ?", MsgBoxStyle.YesNo, "Error...") = MsgBoxResult.No Then Exit Do
                    ProdSet.MoveNext()
                End If
                Application.DoEvents()
            End Try
        Loop
        toolProgress.Value = toolProgress.Maximum
        Application.DoEvents()

        Try
            toolStatus.Text = "WebCall for Groups & Subgroups..."
            Application.DoEvents()
            toolProgress.Value = 0
            Dim DS As New DataSet
            ' The query returns one row per distinct combination of report group and product
            ' group. The report group feeds the Group table, and the product group feeds SubGroup,
            ' or Group when GrpCodeOnly is set.
            DS = pws.GetCDS("select distinct ReportGroup, ReportGroupname, ProductGroup, ProductGroupName from Product", "Product", WebRefFileLcn, db)
            If DS.Tables.Count = 0 Then
                Share.WriteAction("No Groups / Subgroups from WebHost", True)
                toolStatus.Text = "No Groups / Subgroups from WebHost"
                Application.DoEvents()
                ' Exit Try skips the rest of the import, but the recordsets and databases are
                ' still closed after End Try.
                Exit Try
            Else
                If DS.Tables(0).Rows.Count > 0 Then
                    toolProgress.Maximum = DS.Tables(0).Rows.Count
                    For i As Integer = 0 To DS.Tables(0).Rows.Count - 1
                        toolStatus.Text = "Importing Groups & Subgroups... " & i
                        Application.DoEvents()
                        toolProgress.Value = i
                        Dim r As DataRow = DS.Tables(0).Rows(i)
                        TblCode = UCase(Trim((r("ReportGroup") & "")))
                        ' vbProperCase capitalises each word. For example, "HAND TOOLS" becomes
                        ' "Hand Tools". Codes are upper-cased instead so that Seek on the Code
                        ' index matches consistently.
                        TblName = StrConv(Trim(r("ReportGroupname") & ""), vbProperCase)
                        WebCustCode = UCase(Trim(r("ProductGroup") & ""))
                        str5 = StrConv(Trim(r("ProductGroupName") & ""), vbProperCase)

                        ' Rows missing either code are ignored, so a half-filled web row creates
                        ' no group or subgroup.
                        If TblCode > "" And WebCustCode > "" Then
                            If GrpCodeOnly Then
                                ' Seek then AddNew or Edit makes this an upsert: an existing code
                                ' keeps its record and only its name is refreshed. The same
                                ' product group seen on several rows is simply rewritten.
                                GrpSet.Seek("=", WebCustCode)
                                If GrpSet.NoMatch Then
                                    AddNewRec(GrpSet)
                                Else
                                    EditRec(GrpSet)
                                End If
                                ' Code and Name are truncated to the local field sizes. A code
                                ' longer than the field is therefore stored shortened.
                                GrpSet.Fields("Code").Value = Mid(WebCustCode, 1, GrpSet.Fields("Code").Size)
                                GrpSet.Fields("Name").Value = Mid(str5, 1, GrpSet.Fields("Name").Size)
                                UpdateRec(GrpSet)
                            Else
                                GrpSet.Seek("=", TblCode)
                                If GrpSet.NoMatch Then
                                    AddNewRec(GrpSet)
                                Else
                                    EditRec(GrpSet)
                                End If
                                GrpSet.Fields("Code").Value = Mid(TblCode, 1, GrpSet.Fields("Code").Size)
                                GrpSet.Fields("Name").Value = Mid(TblName, 1, GrpSet.Fields("Name").Size)
                                UpdateRec(GrpSet)

                                SubGrpSet.Seek("=", WebCustCode)
                                If SubGrpSet.NoMatch Then
                                    AddNewRec(SubGrpSet)
                                Else
                                    EditRec(SubGrpSet)
                                End If
                                SubGrpSet.Fields("Code").Value = Mid(WebCustCode, 1, SubGrpSet.Fields("Code").Size)
                                SubGrpSet.Fields("Name").Value = Mid(str5, 1, SubGrpSet.Fields("Name").Size)
                                UpdateRec(SubGrpSet)
                            End If
                        End If
                    Next

                    toolProgress.Value = toolProgress.Maximum
                    Application.DoEvents()
                    'Group & Subgroup Matrix
                    If IncMatrix = True Then
                        toolStatus.Text = "Importing Matrix... "
                        Application.DoEvents()
                        Dim DS2 As New DataSet
                        DS2 = pws.GetCDS("select * from Subgroup", "Subgroup", WebRefFileLcn, db)
                        If DS2.Tables.Count = 0 Then
                            Share.WriteAction("No Matrix from WebHost", True)
                            toolStatus.Text = "No Matrix from WebHost"
                            Application.DoEvents()
                            Exit Try
                        Else
                            If DS2.Tables(0).Rows.Count > 0 Then
                                ' The web Subgroup rows are reshaped to the local CustPrce layout.
                                ' Columns are added, SubGrpName is dropped, and Matrix and Code
                                ' are renamed to Disc and Subgroup. The table is renamed so the
                                ' generated DX targets CustPrce.
                                DS2.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                                DS2.Tables(0).Columns.Add("Group", Type.GetType("System.String"))
                                DS2.Tables(0).Columns.Add("CustCode", Type.GetType("System.String"))
                                DS2.Tables(0).Columns.Add("Note", Type.GetType("System.String"))
                                DS2.Tables(0).Columns.Remove("SubGrpName")
                                DS2.Tables(0).Columns("Matrix").ColumnName = "Disc"
                                DS2.Tables(0).Columns("Code").ColumnName = "Subgroup"

                                DS2.Tables(0).TableName = "CustPrce"
                                For lineCount = 0 To DS2.Tables(0).Rows.Count - 1
                                    Dim w As DataRow = DS2.Tables(0).Rows(lineCount)
                                    w("UID") = 0
                                    w("CustCode") = "ABMATRIX"
                                    ' Group is the first four characters of the subgroup code. For
                                    ' example, "ABCD12" gives "ABCD".
                                    w("Group") = Trim(Mid(w("Subgroup"), 1, 4) & "")
                                    w("Note") = "**ABSync Matrix"
                                Next
                                ' In group-only mode, the subgroup code becomes the row's Group,
                                ' matching how products were assigned in the loop above.
                                If GrpCodeOnly Then
                                    DS2.Tables(0).Columns.Remove("Group")
                                    DS2.Tables(0).Columns("Subgroup").ColumnName = "Group"
                                End If
                                ' Existing ABMATRIX price rows are deleted before the insert, so
                                ' re-running the import replaces the matrix instead of duplicating
                                ' it. If the delete fails, nothing new is written.
                                Dim SQL As String = "Delete * from custprce where custcode = 'ABMATRIX'"
                                Dim errMess As String = NetObj.UpdateSQL(SQL, Share.DbLocation, "pbs.mdb", "", False, "")
                                If Mid(errMess, 1, 1) = "!" Then
                                    Share.WriteAction(errMess, True)
                                    Exit Try
                                Else
                                    Dim Dx As String
                                    ' The reshaped DataSet is serialised to DX text and then
                                    ' written into Custprce in pbs.mdb.
                                    Dx = NetObj.CreateDXFromDataSet(DS2)
                                    errMess = NetObj.UpdatePbsDataDX(Dx, "Custprce", Share.DbLocation, "pbs.mdb", "", False, "")
                                    If Mid(errMess, 1, 1) = "!" Then
                                        Share.WriteAction(errMess, True)
                                        Exit Try
                                    End If
                                End If
                                'Check Customer File is correct for Price Matric 
                                Dim QDS As New DataSet
                                ' The customer record the price rows belong to is created only
                                ' when the lookup returns a table with no rows. If no table comes
                                ' back, nothing is inserted.
                                QDS = NetObj.GetPBSData("Select CustCode, name from customer where custcode = 'ABMATRIX'", "Customer", Share.DbLocation, "pbs.mdb", 0, False, "", "", False, "")
                                If QDS.Tables.Count > 0 Then
                                    If QDS.Tables(0).Rows.Count = 0 Then
                                        errMess = NetObj.UpdateSQL("Insert into Customer(CustCode, Name) Values('ABMATRIX', '**ABLog Price Matrix') ", Share.DbLocation, "pbs.mdb", "", False, "")
                                        If Mid(errMess, 1, 1) = "!" Then
                                            Share.WriteAction(errMess, True)
                                            Exit Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    Share.WriteAction("No Group or Subgroups available..!", True)
                End If
                toolStatus.Text = "Completed..."
                toolProgress.Value = 0
                Application.DoEvents()

            End If

        Catch ex As Exception
            Share.WriteAction("Group: " & ex.Message, True)
            toolStatus.Text = ">>>> Finished with Errors..."
            toolProgress.Value = 0
            Application.DoEvents()
        End Try

        ' Cleanup runs after both stages, including after an early Exit Do or Exit Try. It is not
        ' reached if an exception escapes the unprotected opening steps or the product loop's
        ' Catch block.
        ProdSet.Close()
        ProdAltSet.Close()
        ProdRefSet.Close()
        GrpSet.Close()
        SubGrpSet.Close()
        CustPrceSet.Close()
        Pbsdb.Close()
        PbsRefDb.Close()
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Appends a timestamped line only while chkSaveDX is checked. The "f" format gives the full
    ''' date with a short time. Any file error is swallowed, so logging can never interrupt the
    ''' caller.
    ''' </summary>
    Public Sub WriteDxEntry(ByVal str As String)
        Try
            If chkSaveDX.Checked = True Then
                Dim fs As New System.IO.FileStream("c:\pbsvb\DorvaVexDXLog.pbs", IO.FileMode.Append)
                Dim sw As New System.IO.StreamWriter(fs)
                sw.WriteLine(Now.ToString("f") & " : " & str)
                sw.Close()
                fs.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtPwd_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtPwd.TextChanged
        ' The advanced options unlock only while the trimmed, lower-cased text equals one of two
        ' fixed words. Any other text, including a partial entry, disables them and restores the
        ' lighter panel colour.
        If Trim(LCase(txtPwd.Text)) = "pbsadmin" Or Trim(LCase(txtPwd.Text)) = "iwaswarned" Then
            grpAdvance.Enabled = True
            Panel3.BackColor = Color.Silver
            Panel4.BackColor = Color.Silver
            chkUsePackSize.Enabled = True
            chkOptimise.Enabled = True
        Else
            grpAdvance.Enabled = False
            Panel3.BackColor = Color.WhiteSmoke
            Panel4.BackColor = Color.WhiteSmoke
            chkUsePackSize.Enabled = False
            chkOptimise.Enabled = False
        End If
    End Sub
    Private Sub pckFromDate_ValueChanged(sender As System.Object, e As System.EventArgs) Handles pckFromDate.ValueChanged
        ' Picking either date implies a custom period, so the report-period option is selected
        ' automatically.
        radReportPeriod.Checked = True
    End Sub

    Private Sub pckToDate_ValueChanged(sender As System.Object, e As System.EventArgs) Handles pckToDate.ValueChanged
        radReportPeriod.Checked = True
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start("http://www.vendor.example/downloads/ablog/absuppliers.pdf")
    End Sub

    Private Sub PictureBox1_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox1.Click
        My.Forms.AboutBox.ShowDialog()
    End Sub

    Private Sub chkCurrCost_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkCurrCost.CheckedChanged

    End Sub
    ''' <summary>
    ''' Runs SrchSQL against the database file at path db and returns a DataSet holding one table
    ''' named SrchTbl. The DataSet's name carries the outcome: "dsPBS" plus the record count on
    ''' success (for example, "dsPBS3"), or "!" plus at most 100 characters of the error message on
    ''' failure.
    ''' </summary>
    Public Function GetDS(ByVal SrchSQL As String, ByVal db As String, ByVal SrchTbl As String) As DataSet
        Dim ds As New DataSet
        Dim DsName As String
        ' This creates its own DAO engine, separate from the form's DBEngine field.
        Dim ABDBEngine As DBEngine
        ' A private DBEngine instance keeps this lookup independent of the form's open databases.
        ABDBEngine = New DBEngine()

        ' First table for Table Name
        Dim dt1 As New DataTable("ServerMessage")
        Dim col1, col2, col3, col4 As DataColumn
        col1 = New DataColumn("Success", GetType(Boolean))
        col2 = New DataColumn("Note", GetType(String))
        col3 = New DataColumn("SQL", GetType(String))
        col4 = New DataColumn("Records", GetType(Integer))

        Dim DbName As Database = Nothing
        Dim PBS As Recordset = Nothing
        Try
            ' The third argument opens the file read-only, so this helper cannot change data.
            DbName = ABDBEngine.OpenDatabase(db, , True, "")
            PBS = DbName.OpenRecordset(SrchSQL)

            ' For a query recordset, DAO's RecordCount is only exact after moving to the last
            ' record. The count used in the DataSet name depends on this.
            If PBS.RecordCount > 0 Then
                PBS.MoveLast()
                PBS.MoveFirst()
            End If

            DsName = "dsPBS" & PBS.RecordCount.ToString
            ds = New DataSet(DsName)
            Dim dt2 As New DataTable(SrchTbl)
            Dim fName As String
            Dim ft As Integer
            Dim FLD As Field
            For Each FLD In PBS.Fields
                ft = FLD.Type
                fName = FLD.Name
                Dim colX As DataColumn = New DataColumn(fName)
                ' Each column defaults to String. Only DAO types 8 (date), 4 to 7 (numeric) and 1
                ' (Yes/No) get typed columns, so other types, such as text or memo, arrive as
                ' strings.
                colX.DataType = Type.GetType("System.String")
                If ft = 8 Then
                    colX.DataType = Type.GetType("System.DateTime")
                ElseIf ft = 4 Or PBS.Fields(fName).Type = 5 Or PBS.Fields(fName).Type = 6 Or PBS.Fields(fName).Type = 7 Then '4=long 5=currency 6=single 7=double
                    colX.DataType = Type.GetType("System.Double")
                ElseIf ft = 1 Then '1=Yes/No(bit)
                    colX.DataType = Type.GetType("System.Boolean")
                End If
                colX.ColumnName = fName
                dt2.Columns.Add(colX)

            Next

            ds.Tables.Add(dt2)
            Dim i As Integer = 0
            Dim FLS As Field
            ' An empty result still returns the table with its columns, under the name "dsPBS0".
            If PBS.RecordCount > 0 Then
                PBS.MoveFirst()
                Do Until PBS.EOF
                    i += 1
                    Dim row As DataRow
                    row = dt2.NewRow

                    For Each FLS In PBS.Fields
                        fName = FLS.Name
                        ' Values are copied by field name, which works because the columns were
                        ' created from the same recordset's field names.
                        row(fName) = PBS.Fields(fName).Value
                    Next

                    dt2.Rows.Add(row)
                    PBS.MoveNext()
                Loop
            Else
            End If
            PBS.Close()
            DbName.Close()
            Return ds
        Catch ex As Exception
            ' Each Close is wrapped separately, so a failure closing the recordset still lets the
            ' database be closed. Neither failure hides the original error.
            Try
                If PBS IsNot Nothing Then PBS.Close()
            Catch
            End Try
            Try
                If DbName IsNot Nothing Then DbName.Close()
            Catch
            End Try
            Dim xx As String
            xx = ex.Message
            ' Callers detect failure by checking whether DataSetName starts with "!". This is the
            ' same convention the NetObj results above use.
            ds.DataSetName = "!" & Mid(xx, 1, 100)
            Return ds
        End Try
    End Function
End Class
