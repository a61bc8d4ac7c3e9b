' Imports a pipe-delimited parts file into the reference database and posts supplier and group
' records alongside it. UpdateReferenceFile reads PeachPro.txt twice: once to count lines for the
' progress bar, then again to parse each line. For each part it inserts or updates a RefPart row,
' collects manufacturer and group pairs, and registers suppliers through AddSupplierToRefFile. A
' marker row in RefPart, keyed "SyncDate", holds the newest line date; in incremental mode, older
' lines are skipped on the next run. AddSupplierToPBSdb copies one supplier from RefMfg into the
' Supplier table and the in-memory supplier list.
Imports System.IO
Imports System.Data.OleDb
Imports PeachOnlineServer
Imports System.Net.Mail
Imports Microsoft.Office.Interop
Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Updates RefPart rows from the file, then upserts Category rows for every manufacturer and
    ''' group pair seen. The three RefPart recordsets differ only in their index: OEM for lookups,
    ''' BarCode, and UID for positioning the row to edit.
    ''' </summary>
    Sub UpdateReferenceFile()
        Dim i As Integer
        Dim Found As Double
        Dim NEOMfgCode As String = ""
        Dim NEOMfgName As String = ""
        Dim NeoGroupNo As String = ""
        Dim NeoSubGrp As String = ""
        Dim NeoCategory As String = ""
        Dim NeoSubCategory As String = ""
        Dim OEMPart As String = ""
        Dim BarCode As String = ""
        Dim Desc As String = ""
        Dim Brand As String = ""
        Dim Supplier As String = ""
        Dim SuppCode As String = ""
        Dim BuyingGroupNo As String = ""
        Dim BuyingGroupName As String = ""
        Dim Cost As Single = 0
        Dim Price As Single = 0
        Dim MinLevel As Single = 0
        Dim MaxLevel As Single = 0
        Dim HSC As String = ""
        Dim KITPart As String = ""
        Dim UnitSize As Single = 0
        Dim CondPart As String = ""
        Dim TBATS As String = ""
        Dim Brand2 As String = ""
        Dim Counter As Long = 0
        Dim lineStr As String = ""
        Dim j As Integer
        Dim FldValues As String()
        Dim PartDisplayName As String
        Dim POrecommend As String
        Dim CompressedPart As String
        Dim tLoc As String
        Dim tChar As String
        Dim tdate As Date
        Dim tRefparts As Access.Dao.Recordset
        Dim MaxDate As Date = Nothing
        Dim trefFile As Access.Dao.Recordset
        Dim BarCodes As Access.Dao.Recordset
        Dim SyncDate As Date
        Dim MfgDate As Date = Nothing
        Dim ActivitySheet As Boolean = False
        Dim SVB As StreamReader

        txtCurrentProcess.Text = " Updating Reference File ..."
        Application.DoEvents()


        ' This first pass only counts lines so the progress bar gets a maximum. The reader is then
        ' reopened, so parsing starts again from the top.
        SVB = File.OpenText(Share.DbLocation & "/PeachPro.txt")
        Counter = 0
        ' Valid is a shared flag. The error handler below sets it to False when the user stops,
        ' which also ends both read loops.
        Do While Valid
            If lineStr Is Nothing Then Exit Do
            Counter += 1
            lineStr = SVB.ReadLine()
        Loop
        SVB.Close()
        SVB = File.OpenText(Share.DbLocation & "/PeachPro.txt")

        SyncDate = Now.Date.ToShortDateString


        tLoc = ""


        tRefparts = PbsRefDb.OpenRecordset("RefPart")
        tRefparts.Index = "OEM"
        trefFile = PbsRefDb.OpenRecordset("RefPart")
        trefFile.Index = "BarCode"
        BarCodes = PbsRefDb.OpenRecordset("RefPart")
        BarCodes.Index = "UID"


        Dim SupplyCode As String = UCase(txtPrefSupp.Text)
        ' The marker row has "SyncDate" in its OEM column, and its DateUpdated holds the newest
        ' line date from the last completed run. The value read here becomes MfgDate, the cut-off
        ' for incremental mode.
        tRefparts.Seek("=", "SyncDate")
        If Not tRefparts.NoMatch Then
            If IsDate(tRefparts.Fields("DateUpdated").Value) Then
                MfgDate = tRefparts.Fields("DateUpdated").Value
            End If
        End If


        prgStatus.Value = 0
        prgStatus.Minimum = 0
        prgStatus.Maximum = Counter
        Counter = 0


        ' The lists gather distinct "code_name" pairs while lines are read. They are posted to
        ' Category after the loop, and each pair is split back on "_".
        Dim NeoGroups As New List(Of String)
        Dim SubNeoGroups As New List(Of String)
        ' Each line has its own Try: after an error the user chooses whether to go on with the
        ' next line, or to stop, which leaves the sync marker as it was.
            ' The first line is a header and is discarded.
            lineStr = SVB.ReadLine()
            Do While Valid
                lineStr = SVB.ReadLine()
                If lineStr Is Nothing Then Exit Do
                Try
                ' A line needs at least 24 pipe-separated fields. A shorter line throws on
                ' indexing and goes to the Catch. Double quotes are stripped from every field, and
                ' most text fields are upper-cased.
                FldValues = lineStr.Split("|")
                NEOMfgCode = UCase(FldValues(0).ToString.Replace(Chr(34), ""))
                NEOMfgName = UCase(FldValues(1).ToString.Replace(Chr(34), ""))
                NeoGroupNo = UCase(FldValues(2).ToString.Replace(Chr(34), ""))
                NeoSubGrp = UCase(FldValues(3).ToString.Replace(Chr(34), ""))
                NeoCategory = UCase(FldValues(4).ToString.Replace(Chr(34), ""))
                NeoSubCategory = FldValues(5).ToString.Replace(Chr(34), "")
                OEMPart = Trim(UCase(FldValues(6).ToString.Replace(Chr(34), "")))
                BarCode = Trim(FldValues(7).ToString.Replace(Chr(34), ""))
                Desc = Trim(FldValues(8).ToString.Replace(Chr(34), ""))
                Brand = FldValues(9).ToString.Replace(Chr(34), "")
                Supplier = UCase(FldValues(10).ToString.Replace(Chr(34), ""))
                SuppCode = UCase(FldValues(11).ToString.Replace(Chr(34), ""))
                BuyingGroupNo = UCase(FldValues(12).ToString.Replace(Chr(34), ""))
                BuyingGroupName = FldValues(13).ToString.Replace(Chr(34), "")
                Cost = Val(FldValues(14).ToString.Replace(Chr(34), ""))
                Price = Val(FldValues(15).ToString.Replace(Chr(34), ""))
                MinLevel = Val(FldValues(16).ToString.Replace(Chr(34), ""))
                MaxLevel = Val(FldValues(17).ToString.Replace(Chr(34), ""))
                HSC = FldValues(18).ToString.Replace(Chr(34), "")
                KITPart = FldValues(19).ToString.Replace(Chr(34), "")
                UnitSize = Val(FldValues(20).ToString.Replace(Chr(34), ""))
                CondPart = FldValues(21).ToString.Replace(Chr(34), "")
                TBATS = FldValues(22).ToString.Replace(Chr(34), "")
                Brand2 = FldValues(23).ToString.Replace(Chr(34), "")

                ' A description of "deleted" blanks the part number, so such a line is counted but
                ' never written. The same happens for a part of "(blank)".
                If LCase(OEMPart) = "(blank)" Then OEMPart = ""
                If LCase(Desc) = "deleted" Then OEMPart = ""
                If LCase(BarCode) = "(blank)" Then BarCode = ""
                If LCase(BarCode) = "nocode" Then BarCode = ""
                ' Contains keeps each pair once. For example, ten lines for the same manufacturer
                ' code and name add a single entry.
                If Not NeoGroups.Contains(NEOMfgCode + "_" + NEOMfgName) Then NeoGroups.Add(NEOMfgCode + "_" + NEOMfgName)
                If Not SubNeoGroups.Contains(NeoGroupNo + "_" + NeoSubGrp) Then SubNeoGroups.Add(NeoGroupNo + "_" + NeoSubGrp)
                ' Field 23 carries the line's date. MaxDate tracks the latest one, which is saved
                ' as the new sync marker after the loop.
                If IsDate(Brand2) Then
                    If CDate(Brand2) > MaxDate Then MaxDate = CDate(Brand2)
                End If
                ' Called for every line. The lookup in the in-memory supplier table stops a
                ' supplier from being inserted more than once.
                AddSupplierToRefFile(SuppCode, BuyingGroupName)
                Counter += 1
                ' Updating the label and progress bar only every 100 lines keeps UI refreshes
                ' cheap. DoEvents lets the form repaint during the long loop.
                If Counter Mod 100 = 0 Then
                    txtCurrentProcess.Text = "Updating Reference File - " & Str(Counter)
                    prgStatus.Value = Counter
                    Application.DoEvents()
                End If

                ' A dated line older than the stored sync date is skipped. For example, a line
                ' dated 3 May is skipped if the marker says 10 May. Undated lines are always
                ' processed. A full sync processes every line regardless of date.
                ActivitySheet = True
                If IsDate(Brand2) Then
                    If IsDate(MfgDate) Then
                        If CDate(Brand2) < MfgDate Then ActivitySheet = False
                    End If
                End If
                If radFullSync.Checked = True Then ActivitySheet = True

                If OEMPart > "" And ActivitySheet Then

                    Found = 0
                    If Found = 0 Then
                        ' Looks up an existing row by NeoSubCategory on the OEM index. The match
                        ' only counts when shortPart of the file's part equals shortPart of the
                        ' stored part; then that row's UID is kept. Otherwise a new row is added.
                        If Len(Trim(NeoSubCategory)) >= 1 Then
                            tRefparts.Seek("=", Trim(NeoSubCategory))
                            If Not tRefparts.NoMatch Then
                                If shortPart(OEMPart) = shortPart(tRefparts.Fields("Part").Value & "") Then Found = Val(tRefparts.Fields("UID").Value & "")
                            End If
                        End If
                    End If

                    If Found > 0 Then
                        ' Positions the UID-indexed recordset on the matched row, so the field
                        ' writes below go to that row instead of a new one.
                        BarCodes.Seek("=", Found)
                        EditRec(BarCodes)
                    Else
                        AddNewRec(BarCodes)
                    End If
                    ' Each text value is cut to its column's defined Size with Mid, so a long
                    ' value is truncated rather than rejected. Blank inputs leave the existing
                    ' column value untouched.
                    BarCodes.Fields("MfgCode").Value = Mid(txtPrefSupp.Text, 1, BarCodes.Fields("MfgCode").Size)
                    If Trim(NeoSubCategory & "") > "" Then BarCodes.Fields("OEM").Value = Mid(Trim(NeoSubCategory & ""), 1, BarCodes.Fields("OEM").Size)
                    If Trim(OEMPart & "") > "" Then BarCodes.Fields("Part").Value = UCase(Mid(Trim(OEMPart & ""), 1, BarCodes.Fields("Part").Size))
                    If Trim(BarCode & "") > "" Then BarCodes.Fields("BarCode").Value = Mid(Trim(BarCode & ""), 1, BarCodes.Fields("BarCode").Size)
                    If Trim(Desc & "") > "" Then BarCodes.Fields("Desc").Value = Mid(Trim(Desc & ""), 1, BarCodes.Fields("Desc").Size)
                    If Trim(Brand & "") > "" Then BarCodes.Fields("Brand").Value = Mid(Trim(Brand & ""), 1, BarCodes.Fields("Brand").Size)

                    ' Status is chosen from the buying group. For ABLOG, HSC "Y" gives ORD and
                    ' anything else gives STK. Any other buying group gives DTS.
                    PartDisplayName = "STK"
                    If UCase(BuyingGroupNo) = "ABLOG" Then
                        If UCase(HSC) = "Y" Then
                            PartDisplayName = "ORD"
                        Else
                            PartDisplayName = "STK"
                        End If
                    Else
                        PartDisplayName = "DTS"
                    End If
                    If Trim(PartDisplayName & "") > "" Then BarCodes.Fields("Status").Value = Mid(Trim(PartDisplayName & ""), 1, BarCodes.Fields("Status").Size)
                    POrecommend = ""
                    ' Profile is CORE only when TBATS is 1 and both levels are positive. For
                    ' example, TBATS 1 with Min 2 and Max 0 gives NON. TBATS 0, or a blank TBATS
                    ' (Val gives 0), gives NLA.
                    If Val(TBATS) = 1 And MinLevel > 0 And MaxLevel > 0 Then
                        POrecommend = "CORE"
                    ElseIf Val(TBATS) = 0 Then
                        POrecommend = "NLA"
                    Else
                        POrecommend = "NON"
                    End If
                    If Trim(POrecommend & "") > "" Then BarCodes.Fields("Profile").Value = Mid(Trim(POrecommend & ""), 1, BarCodes.Fields("Profile").Size)
                    If Trim(SuppCode & "") > "" Then BarCodes.Fields("SupplierCode").Value = Mid(Trim(SuppCode & ""), 1, BarCodes.Fields("SupplierCode").Size)
                    ' NeoCategory fills both SubGroup and SubCategory.
                    If Trim(NeoGroupNo & "") > "" Then BarCodes.Fields("[Group]").Value = UCase(Mid(Trim(NeoGroupNo & ""), 1, BarCodes.Fields("[Group]").Size))
                    If Trim(NeoCategory & "") > "" Then BarCodes.Fields("SubGroup").Value = UCase(Mid(Trim(NeoCategory & ""), 1, BarCodes.Fields("SubGroup").Size))
                    If Trim(NeoCategory & "") > "" Then BarCodes.Fields("SubCategory").Value = UCase(Mid(Trim(NeoCategory & ""), 1, BarCodes.Fields("SubCategory").Size))
                    ' HSC "Y" marks the part as not stocked, and any other non-blank value marks
                    ' it stocked. A blank HSC leaves Stocked as it was.
                    If Trim(HSC & "") > "" Then
                        If UCase(Trim(HSC & "")) = "Y" Then
                            BarCodes.Fields("Stocked").Value = False
                        Else
                            BarCodes.Fields("Stocked").Value = True
                        End If
                    End If
                    ' The current prices and cost are copied to the Old columns before the new
                    ' values overwrite them. Reversing these steps would store the new price as
                    ' the old one. Both price columns get the same file price.
                    BarCodes.Fields("OldPriceA").Value = Val(BarCodes.Fields("PriceA").Value & "")
                    BarCodes.Fields("OldPriceF").Value = Val(BarCodes.Fields("PriceF").Value & "")
                    BarCodes.Fields("OldCost").Value = Val(BarCodes.Fields("Cost").Value & "")
                    BarCodes.Fields("PriceA").Value = Val(Price & "")
                    BarCodes.Fields("PriceF").Value = Val(Price & "")
                    BarCodes.Fields("Cost").Value = Val(Cost & "")
                    If chkUsePackSize.Checked Then
                        BarCodes.Fields("PackSize").Value = Trim(CondPart & "")
                    Else
                        BarCodes.Fields("PackSize").Value = "1"
                    End If
                    BarCodes.Fields("MinLvl").Value = Val(MinLevel & "")
                    BarCodes.Fields("MaxLvl").Value = Val(MaxLevel & "")
                    BarCodes.Fields("ReportGroup").Value = "ABSync"
                    BarCodes.Fields("TaxRate").Value = 10
                    ' Builds a search key from the stored part, keeping only characters from "0"
                    ' through "Z" after upper-casing. For example, "ab-12 3/x" becomes "AB123X",
                    ' since dash, space and slash sort below "0". If nothing survives, the raw
                    ' part is used.
                    CompressedPart = ""
                    tLoc = BarCodes.Fields("Part").Value & ""
                    For j = 1 To Len(tLoc)
                        tChar = UCase(Mid(tLoc, j, 1))
                        If tChar >= "0" And tChar <= "Z" Then
                            CompressedPart = CompressedPart & tChar
                        End If
                    Next
                    If CompressedPart = "" Then CompressedPart = BarCodes.Fields("Part").Value & ""
                    BarCodes.Fields("CompressedPart").Value = Mid(CompressedPart, 1, BarCodes.Fields("CompressedPart").Size)
                    ' The previous DateUpdated is kept in OldDateUpdated before the line's own
                    ' date replaces it as day/month/year.
                    If IsDate(BarCodes.Fields("DateUpdated").Value) Then BarCodes.Fields("OldDateUpdated").Value = BarCodes.Fields("DateUpdated").Value
                    If IsDate(Brand2) Then
                        tdate = CDate(Brand2)
                        BarCodes.Fields("DateUpdated").Value = Format(tdate, "dd/MM/yyyy")
                    End If
                    UpdateRec(BarCodes)

                Else
                End If
                Catch ex As Exception
                    ' In an unattended run the error is logged and the loop continues.
                    ' Interactively, answering No clears Valid, ending the loop and leaving the
                    ' sync marker unwritten.
                    If Not Share.AutoStart Then
                        If MsgBox(Str(i) & " - " & tLoc & ex.Message & ". Continue ?", MsgBoxStyle.YesNo, "Error...") = MsgBoxResult.No Then
                            Valid = False
                            Application.DoEvents()
                        End If
                    Else
                        Share.WriteAction(Str(i) & " - " & tLoc & " - " & ex.Message, True)
                    End If
                End Try
            Loop

            ' Creates the marker row if it is missing, or edits it, and stores the newest line
            ' date. It is skipped when the user stopped the import, so that run's lines are picked
            ' up again next time.
            If IsDate(MaxDate) And Valid Then
                tRefparts.Seek("=", "SyncDate")
                If tRefparts.NoMatch Then
                    AddNewRec(tRefparts)
                    tRefparts.Fields("OEM").Value = "SyncDate"
                Else
                    EditRec(tRefparts)
                End If
                tRefparts.Fields("DateUpdated").Value = Format(MaxDate, "dd/MMM/yyyy")
                UpdateRec(tRefparts)
            End If

        Dim trefFileGR As Access.Dao.Recordset
        ' The same Category recordset serves both passes; its index is switched between them.
        trefFileGR = PbsRefDb.OpenRecordset("Category")

        Try
            trefFileGR.Index = "GroupCode"
            Dim GroupCode As String = ""
            Dim GroupName As String = ""
            ' Each manufacturer pair upserts on GroupCode, with the name taken from the part after
            ' the first "_".
            For i = 0 To NeoGroups.Count - 1
                GroupCode = NeoGroups(i).Split("_")(0)
                GroupName = NeoGroups(i).Split("_")(1)
                trefFileGR.Seek("=", GroupCode)
                If trefFileGR.NoMatch Then
                    AddNewRec(trefFileGR)
                Else
                    EditRec(trefFileGR)
                End If
                trefFileGR.Fields("GroupCode").Value = GroupCode
                trefFileGR.Fields("GroupName").Value = GroupName
                UpdateRec(trefFileGR)
            Next


            ' Group number and subgroup pairs go to the SubCategory columns, matched on
            ' SubCategoryCode. An error in either pass is shown once and ends the remaining group
            ' posting.
            trefFileGR.Index = "SubCategoryCode"
            For i = 0 To SubNeoGroups.Count - 1
                GroupCode = SubNeoGroups(i).Split("_")(0)
                GroupName = SubNeoGroups(i).Split("_")(1)
                trefFileGR.Seek("=", GroupCode)
                If trefFileGR.NoMatch Then
                    AddNewRec(trefFileGR)
                Else
                    EditRec(trefFileGR)
                End If
                trefFileGR.Fields("SubCategoryCode").Value = GroupCode
                trefFileGR.Fields("SubCategoryName").Value = GroupName
                UpdateRec(trefFileGR)
            Next
        Catch ex As Exception
            MsgBox("Error Posting AB Groups:" & ex.Message, MsgBoxStyle.Exclamation)
        End Try

        ' The recordsets and the reader stay open through both phases and are closed only here.
        trefFileGR.Close()
        tRefparts.Close()
        trefFile.Close()
        BarCodes.Close()
        SVB.Close()
    End Sub
    ''' <summary>
    ''' Adds a supplier code to the in-memory table and to RefMfg only when Rows.Find finds no row
    ''' with that key. Rows.Find needs dtRefSuppliers to have a primary key on the code.
    ''' </summary>
    Sub AddSupplierToRefFile(code As String, name As String)

        Dim rData As DataRow
        rData = Share.dtRefSuppliers.Rows.Find(code)
        If IsNothing(rData) Then
            rData = Share.dtRefSuppliers.NewRow
            rData("MfgCode") = code
            rData("Name") = name
            Share.dtRefSuppliers.Rows.Add(rData)

            ' The in-memory row is added before the database write. If the RefMfg insert fails,
            ' the error is discarded and later calls still see the code as present.
            Dim trefMFg = PbsRefDb.OpenRecordset("RefMfg")
            Try
                AddNewRec(trefMFg)
                trefMFg.Fields("MfgCode").Value = Mid(code, 1, trefMFg.Fields("MfgCode").Size)
                trefMFg.Fields("Name").Value = Mid(name, 1, trefMFg.Fields("Name").Size)
                UpdateRec(trefMFg)
            Catch ex As Exception

            End Try
            trefMFg.Close()
        End If
    End Sub
    ''' <summary>
    ''' Looks up the code in RefMfg by a full scan and, if found, adds it both to the in-memory PBS
    ''' supplier table and as a new Supplier record. New records get fixed flags, the ABSYNC report
    ''' code and today's creation date.
    ''' </summary>
    Sub AddSupplierToPBSdb(code)
        Dim SuppliersRecordSet = PbsRefDb.OpenRecordset("RefMfg")
        Dim SupplierDB = Pbsdb.OpenRecordset("Supplier")
        Dim Found As Boolean
        Dim FoundMfgCode, FoundMfgName As String
        ' Moving to the last record and back fully populates the recordset before the scan starts
        ' at the first row. The check skips this on an empty table.
        If SuppliersRecordSet.RecordCount > 0 Then
            SuppliersRecordSet.MoveLast()
            SuppliersRecordSet.MoveFirst()
        End If


        Found = False
        FoundMfgCode = ""
        FoundMfgName = ""
        Try
            Do While Not SuppliersRecordSet.EOF
                ' The match compares the trimmed stored code with the argument as passed, so the
                ' caller's spacing and case must already agree. The first matching row ends the
                ' scan.
                If Trim(SuppliersRecordSet.Fields("MFGCode").Value & "") = code Then
                    Found = True
                    FoundMfgCode = Trim(SuppliersRecordSet.Fields("MFGCode").Value & "")
                    FoundMfgName = Trim(SuppliersRecordSet.Fields("Name").Value & "")
                    Exit Do
                End If
                SuppliersRecordSet.MoveNext()
            Loop
            If Found Then

                Dim nr As DataRow
                ' The in-memory row uses the caller's code, while the database record uses the
                ' trimmed stored code. Any failure in the scan or the insert is discarded, and
                ' both recordsets are still closed.
                nr = Share.dtPBSSuppliers.NewRow()
                nr("SuppCode") = code
                nr("Name") = FoundMfgName
                Share.dtPBSSuppliers.Rows.Add(nr)

                AddNewRec(SupplierDB)
                SupplierDB.Fields("SuppCode").Value = Mid(FoundMfgCode, 1, SupplierDB.Fields("SuppCode").Size)
                SupplierDB.Fields("Name").Value = Mid(FoundMfgName, 1, SupplierDB.Fields("Name").Size)
                SupplierDB.Fields("GSTEligible").Value = True
                SupplierDB.Fields("Active").Value = True
                SupplierDB.Fields("TaxInc").Value = True
                SupplierDB.Fields("RptCode").Value = "ABSYNC"
                SupplierDB.Fields("CreateDate").Value = Format(Now, "dd/MMM/yyyy")
                UpdateRec(SupplierDB)
            End If

        Catch ex As Exception

        End Try
        SuppliersRecordSet.Close()
        SupplierDB.Close()
    End Sub
End Class
