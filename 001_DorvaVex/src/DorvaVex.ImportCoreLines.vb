' Imports reference parts with profile CORE into the product recordset, creating new products or
' updating ones matched by OEM, assigning preferred suppliers by the first letter of the reference
' status, and keeping a product-supplier row in ProdAltSet. ImportCoreLines walks the DAO
' recordset while the form-level Valid flag stays True. CoreLineError runs on any exception and
' may set Valid to False, which ends the loop. lastRefFileDate gives the newest reference update
' date for the supplier in txtPrefSupp when quick sync is selected, or a fixed fallback string.
' shortPart removes separator characters from a part string.
Imports System.Data.SqlClient
Imports PeachOnlineServer
Imports Microsoft.Office.Interop.Access

Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

    Public Sub ImportCoreLines()
        Dim DtRow As DataRow
        Dim Dint As String = ""
        If chkCoreLines.Checked Then
            Dim RefSet As DAO.Recordset
            Me.Cursor = Cursors.WaitCursor
            Dim RefSql As String
            Dim Indx As Integer
            txtCurrentProcess.Text = " Importing Core Products..."
            txtCurrentProcess.BackColor = Color.Cyan
            txtCurrentProcess.ForeColor = Color.Black
            ' DoEvents lets the cyan status text repaint before the long loop blocks the UI
            ' thread.
            Application.DoEvents()
            RefSql = "Select * from Refpart where Profile = 'CORE' Order by Part"
            RefSet = PbsRefDb.OpenRecordset(RefSql)
            ProdSet.Index = "OEM"
            Try
                ' A DAO RecordCount counts only the records already visited, so moving last then
                ' first makes it the full count. An empty set has BOF and EOF both True, is
                ' skipped here, and leaves RecordCount at zero so the loop never runs.
                If Not (RefSet.BOF And RefSet.EOF) Then
                    RefSet.MoveLast()
                    RefSet.MoveFirst()
                End If
                prgStatus.Value = 0
                prgStatus.Maximum = RefSet.RecordCount
                Indx = 0
                Valid = True
                ' The loop ends after RecordCount rows or as soon as CoreLineError sets Valid to
                ' False.
                Do While Indx < RefSet.RecordCount And Valid
                    Indx = Indx + 1
                    Try
                    ' Every 100th row refreshes the status, e.g. row 300 shows " Importing Core
                    ' Lines ... 300", where Str adds the leading space.
                    If Indx Mod 100 = 0 Then
                        txtCurrentProcess.Text = " Importing Core Lines ..." & Str(Indx)
                        Application.DoEvents()
                    End If
                    Dim NewRec As Boolean
                    Dim MatchProd As Boolean
                    Dim FoundOEM As Boolean = False
                    ProdSet.Index = "OEM"
                    ' Matching goes by OEM first, and only when the reference OEM is not blank.
                    ' Part is tried only if OEM found nothing.
                    If Trim(RefSet.Fields("OEM").Value & "") > "" Then
                        ProdSet.Seek("=", RefSet.Fields("OEM").Value)
                        If Not ProdSet.NoMatch Then FoundOEM = True
                    End If
                    MatchProd = False
                    If Not FoundOEM Then
                        ProdSet.Index = "Part"
                        ProdSet.Seek("=", RefSet.Fields("Part").Value)
                        If Not ProdSet.NoMatch Then MatchProd = True
                    End If
                    ' An OEM match edits that product and no match at all adds a new one. A row
                    ' whose Part matches but whose OEM does not is skipped entirely.
                    If Not MatchProd Then

                        NewRec = False
                        If Not FoundOEM Then
                            AddNewRec(ProdSet)
                            NewRec = True
                        Else
                            EditRec(ProdSet)
                        End If

                        ' The preferred supplier may change only for new records or when
                        ' chkPrefSuppALL is ticked, and FixedSupplier = True blocks it in every
                        ' case.
                        Dim PrefSupChanged As Boolean = False
                        If chkPrefSuppALL.Checked Then PrefSupChanged = True
                        If NewRec Then PrefSupChanged = True
                        If ProdSet.Fields("FixedSupplier").Value = True Then PrefSupChanged = False
                        If PrefSupChanged Then
                            ' Status 'S' makes txtPrefSupp the preferred supplier. The old
                            ' PrefSupp moves to PrefSupp2 unless PrefSupp2 already holds the new
                            ' code. Mid cuts each value to the target field's Size.
                            If Trim(Mid(Trim(RefSet.Fields("Status").Value & ""), 1, 1)) = "S" Then
                                If UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) <> UCase(txtPrefSupp.Text) Then
                                    If Trim(ProdSet.Fields("PrefSupp").Value & "") > "" Then
                                        If UCase(Trim(ProdSet.Fields("PrefSupp2").Value & "")) <> UCase(Trim(txtPrefSupp.Text)) Then
                                            ProdSet.Fields("PrefSupp2").Value = Mid(Trim(ProdSet.Fields("PrefSupp").Value & ""), 1, ProdSet.Fields("PrefSupp2").Size)
                                        End If
                                    End If
                                    ProdSet.Fields("PrefSupp").Value = Mid(UCase(txtPrefSupp.Text), 1, ProdSet.Fields("PrefSupp").Size) & ""
                                End If
                            End If
                            If chkDTSSupp.Checked Then
                                If Trim(Mid(Trim(RefSet.Fields("Status").Value & ""), 1, 1)) = "D" Then
                                    Dint = Trim(RefSet.Fields("SupplierCode").Value & "")
                                    ' Supplier codes not found in dtPBSSuppliers are added through
                                    ' AddSupplierToPBSdb before the product points at them.
                                    DtRow = dtPBSSuppliers.Rows.Find(Dint)

                                    If IsNothing(DtRow) Then
                                        AddSupplierToPBSdb(Dint)
                                    End If
                                    ' The current supplier is demoted to PrefSupp2 only when it is
                                    ' set, differs from the new code and is not already in
                                    ' PrefSupp2. Otherwise PrefSupp2 keeps its value.
                                    If Trim(ProdSet.Fields("PrefSupp").Value & "") > "" And Trim(ProdSet.Fields("PrefSupp").Value & "") <> Dint Then
                                        If Trim(ProdSet.Fields("PrefSupp2").Value & "") <> Dint Then
                                            ProdSet.Fields("PrefSupp2").Value = Mid(Trim(ProdSet.Fields("PrefSupp").Value & ""), 1, ProdSet.Fields("PrefSupp2").Size)
                                        End If
                                    End If
                                    ProdSet.Fields("PrefSupp").Value = Mid(Dint, 1, ProdSet.Fields("PrefSupp").Size) & ""
                                End If
                            End If
                            If chkORDSupp.Checked Then
                                If Trim(Mid(Trim(RefSet.Fields("Status").Value & ""), 1, 1)) = "O" Then
                                    Dint = Trim(RefSet.Fields("SupplierCode").Value & "")
                                    ' The same replacement of 101270 is made again before the
                                    ' ProdSupp seek below, so the product and its supplier row use
                                    ' one code.
                                    If Dint = "101270" Then Dint = UCase(txtPrefSupp.Text)
                                    DtRow = dtPBSSuppliers.Rows.Find(Dint)

                                    If IsNothing(DtRow) Then
                                        AddSupplierToPBSdb(Dint)
                                    End If
                                    If Trim(ProdSet.Fields("PrefSupp").Value & "") > "" And Trim(ProdSet.Fields("PrefSupp").Value & "") <> Dint Then
                                        If Trim(ProdSet.Fields("PrefSupp2").Value & "") <> Dint Then
                                            ProdSet.Fields("PrefSupp2").Value = Mid(Trim(ProdSet.Fields("PrefSupp").Value & ""), 1, ProdSet.Fields("PrefSupp2").Size)
                                        End If
                                    End If
                                    ProdSet.Fields("PrefSupp").Value = Mid(Dint, 1, ProdSet.Fields("PrefSupp").Size) & ""
                                End If
                            End If
                        End If

                        ' Description, groups, OEM, barcode, Price1, the three costs, dates and
                        ' tax code are set only on new records. Existing products keep theirs. Val
                        ' of a blank field gives 0.
                        If NewRec Then
                            ProdSet.Fields("Part").Value = Mid(Trim(RefSet.Fields("Part").Value & ""), 1, ProdSet.Fields("Part").Size) & ""
                            ProdSet.Fields("Descr").Value = Trim(Mid(Trim(RefSet.Fields("Desc").Value & ""), 1, ProdSet.Fields("Descr").Size)) & ""
                            ' PrefSupp can still be blank here, for example when FixedSupplier is
                            ' set or the status is not S, D or O. It then falls back to
                            ' txtPrefSupp.
                            If Trim(ProdSet.Fields("PrefSupp").Value & "") = "" Then ProdSet.Fields("PrefSupp").Value = Mid(UCase(txtPrefSupp.Text), 1, ProdSet.Fields("PrefSupp").Size) & ""
                            ' Groups come from the reference row when chkCoreGroups is ticked.
                            ' Otherwise they are forced to ZZ and CORE.
                            If chkCoreGroups.Checked Then
                                If Trim(RefSet.Fields("[Group]").Value & "") > "" Then ProdSet.Fields("GrpCode").Value = Mid(Trim(RefSet.Fields("[Group]").Value & ""), 1, ProdSet.Fields("GrpCode").Size) & ""
                                If Trim(RefSet.Fields("SubGroup").Value & "") > "" Then ProdSet.Fields("SubGroup").Value = Mid(Trim(RefSet.Fields("SubGroup").Value & ""), 1, ProdSet.Fields("SubGroup").Size) & ""
                            Else
                                ProdSet.Fields("GrpCode").Value = "ZZ"
                                ProdSet.Fields("SubGroup").Value = "CORE"
                            End If
                            If Trim(RefSet.Fields("OEM").Value & "") > "" Then ProdSet.Fields("OEM").Value = Mid(Trim(RefSet.Fields("OEM").Value & ""), 1, ProdSet.Fields("OEM").Size) & ""
                            If Trim(RefSet.Fields("Barcode").Value & "") > "" Then
                                ProdSet.Fields("Barcode").Value = Mid(Trim(RefSet.Fields("Barcode").Value & ""), 1, ProdSet.Fields("Barcode").Size) & ""
                            End If
                            ProdSet.Fields("Price1").Value = Val(RefSet.Fields("PriceA").Value & "")
                            ProdSet.Fields("CurrCost").Value = Val(RefSet.Fields("Cost").Value & "")
                            ProdSet.Fields("LastCost").Value = Val(RefSet.Fields("Cost").Value & "")
                            ProdSet.Fields("AveCost").Value = Val(RefSet.Fields("Cost").Value & "")
                            ProdSet.Fields("PriceUpdated").Value = Today.ToShortDateString
                            ProdSet.Fields("CreateDate").Value = Now.Date
                            ProdSet.Fields("TaxCode").Value = "G"
                        End If
                        ' From here on, fields are written for both new and edited products.
                        ProdSet.Fields("SupplierGrpCode").Value = Mid(Trim(RefSet.Fields("SubCategory").Value & ""), 1, ProdSet.Fields("SupplierGrpCode").Size)
                        If Trim(RefSet.Fields("Status").Value & "") > "" Then ProdSet.Fields("Status").Value = Mid(Trim(RefSet.Fields("Status").Value & ""), 1, ProdSet.Fields("Status").Size) & ""
                        If Trim(RefSet.Fields("Brand").Value & "") > "" Then ProdSet.Fields("Brand").Value = Mid(Trim(RefSet.Fields("Brand").Value & ""), 1, ProdSet.Fields("Brand").Size) & ""
                        ' IgnorePack ends True only when chkUsePackSize is ticked and the status
                        ' is not a D or O row whose own supplier checkbox is unticked. For
                        ' example, status 'D' with chkDTSSupp unticked gives False, and the pack
                        ' fields are left alone.
                        Dim IgnorePack As Boolean = False
                        If chkUsePackSize.Checked Then IgnorePack = True
                        If Not chkDTSSupp.Checked And Trim(Mid(Trim(RefSet.Fields("Status").Value & ""), 1, 1)) = "D" Then IgnorePack = False
                        If Not chkORDSupp.Checked And Trim(Mid(Trim(RefSet.Fields("Status").Value & ""), 1, 1)) = "O" Then IgnorePack = False
                        If IgnorePack Then
                            ' ROUnitQty decides whether the pack goes to UnitQty or PackSize. The
                            ' target is cleared first and filled only for packs above 1, so a pack
                            ' of 1 leaves it null. A blank ROUnitQty makes CBool throw, and the
                            ' per-row handler catches that.
                            Dim ROUnitQty As Boolean = CBool(Trim(PbsInfoSet.Fields("ROUnitQty").Value & ""))
                            If ROUnitQty Then
                                ProdSet.Fields("UnitQty").Value = DBNull.Value
                                If Val(RefSet.Fields("PackSize").Value & "") > 1 Then ProdSet.Fields("UnitQty").Value = Trim(Mid(Trim(RefSet.Fields("PackSize").Value & ""), 1, ProdSet.Fields("UnitQty").Size)) & ""
                            Else
                                ProdSet.Fields("PackSize").Value = DBNull.Value
                                If Val(RefSet.Fields("PackSize").Value & "") > 1 Then ProdSet.Fields("PackSize").Value = Trim(Mid(Trim(RefSet.Fields("PackSize").Value & ""), 1, ProdSet.Fields("PackSize").Size)) & ""
                            End If
                        End If
                        ' Price6 follows PriceA on every run, while Price1 is set only when the
                        ' product is created.
                        ProdSet.Fields("Price6").Value = Val(RefSet.Fields("PriceA").Value & "")
                        ' CurrCost is refreshed for existing products only when chkCurrCost is
                        ' ticked, FixFOB is off and the preferred supplier is the txtPrefSupp
                        ' code.
                        If chkCurrCost.Checked Then
                            If ProdSet.Fields("FixFOB").Value = False Then
                                If UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) = UCase(txtPrefSupp.Text) Then
                                    ProdSet.Fields("CurrCost").Value = Val(RefSet.Fields("Cost").Value & "")
                                End If
                            End If
                        End If

                        ProdSet.Fields("Core").Value = True
                        ProdSet.Fields("Active").Value = True
                        ProdSet.Fields("LastModified").Value = Now.Date
                        ' After the save, the OEM seek positions ProdSet on a product again. The
                        ' supplier row is written only if that seek succeeds.
                        UpdateRec(ProdSet)
                        ProdSet.Index = "OEM"
                        ProdSet.Seek("=", RefSet.Fields("OEM").Value)
                        If Not ProdSet.NoMatch Then
                            Dint = Trim(RefSet.Fields("SupplierCode").Value & "")
                            If Dint = "101270" Then Dint = UCase(txtPrefSupp.Text)
                            ProdAltSet.Index = "ProdSupp"
                            ' ProdSupp is keyed on product part plus supplier code, so an existing
                            ' pair is edited and otherwise added, leaving one row per pair.
                            ProdAltSet.Seek("=", ProdSet.Fields("Part").Value & "", Dint)
                            If Not ProdAltSet.NoMatch Then EditRec(ProdAltSet) Else AddNewRec(ProdAltSet)
                            ProdAltSet.Fields("SuppProd").Value = Mid(Trim(ProdSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppProd").Size)
                            ProdAltSet.Fields("SuppPart").Value = Mid(Trim(RefSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppPart").Size)
                            ProdAltSet.Fields("SuppCode").Value = Mid(Dint, 1, ProdAltSet.Fields("SuppCode").Size)
                            If Trim(ProdSet.Fields("BarCode").Value & "") > "" Then ProdAltSet.Fields("SuppBcode").Value = Mid(Trim(ProdSet.Fields("BarCode").Value & ""), 1, ProdAltSet.Fields("SuppBcode").Size)
                            ' SuppFob and RefPrice copy the product's saved cost and Price1, not
                            ' the raw reference values.
                            ProdAltSet.Fields("SuppFob").Value = Val(ProdSet.Fields("CurrCost").Value & "")
                            ProdAltSet.Fields("RefPrice").Value = Val(ProdSet.Fields("Price1").Value & "")
                            UpdateRec(ProdAltSet)
                        End If
                    End If
                    Catch Ex As Exception
                        ' A failing row is reported. The loop then carries on to MoveNext unless
                        ' Valid was cleared.
                        CoreLineError(Ex)
                    End Try
                    ' MoveNext sits outside the per-row Try, so a row that threw is still passed
                    ' over rather than retried forever.
                    RefSet.MoveNext()
                Loop
            Catch Ex As Exception
                ' The loop has already been left here, whatever the answer.
                CoreLineError(Ex)
            End Try
            ' The reference recordset is closed whether the loop finished, was stopped or hit the
            ' outer handler.
            RefSet.Close()
        End If
    End Sub

    ' Unattended runs log the error and stop. Interactive runs ask whether to go on.
    Private Sub CoreLineError(ByVal Ex As Exception)
        If AutoStart Then
            ' Errors are logged with the prefix "UpdateProducts:". Clearing Valid ends the loop at
            ' its next test.
            WriteAction("UpdateProducts: " & Ex.Message, True)
            Valid = False
        Else
            If MsgBox(Ex.Message & ". Continue ?", vbYesNo, "Error...") = vbNo Then
                Valid = False
            End If
        End If
        ' DoEvents lets the form repaint after the message box or the log write.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns the text form of a date for the supplier in txtPrefSupp. It is an empty string until
    ''' one of the branches below sets it.
    ''' </summary>
    Public Function lastRefFileDate() As String
        lastRefFileDate = ""
        If radQuickSync.Checked Then
            Dim RefDs As New DataSet
            Dim RefSql As String
            ' Apostrophes in the supplier code are doubled so the code stays inside the SQL string
            ' literal. Top 1 with a descending sort returns only the most recent dateUpdated.
            RefSql = "Select Distinct top 1 dateUpdated FROM RefPart where MfgCode='" & txtPrefSupp.Text.Replace("'", "''") & "' Order by dateUpdated Desc"
            RefDs = NetObj.GetPBSData(RefSql, "RefPart", DbLocation, "pbsref.mdb", 0, False, "", "", False, "")
            ' With no table or no rows, the result stays empty and falls through to the fallback
            ' below.
            If RefDs.Tables.Count > 0 Then
                If RefDs.Tables(0).Rows.Count > 0 Then
                    Dim RefDate As Date = RefDs.Tables(0).Rows(0).Item(0)
                    ' The MMM month abbreviation follows the current culture, so the text can vary
                    ' between machines.
                    lastRefFileDate = RefDate.ToString("dd/MMM/yyyy")
                End If
            End If
        End If
        ' Covers both quick sync being off and no matching reference rows, so the caller always
        ' receives a date string.
        If lastRefFileDate = "" Then lastRefFileDate = "01/Jan/2000"
    End Function

    Public Function shortPart(ByVal part As String) As String
        ' Removes dots, hyphens, slashes, spaces and non-breaking spaces (Chr 160), e.g. "AB-12/3
        ' .4" becomes "AB1234". Letter case is left unchanged, and a Nothing part throws.
        Return part.Replace(".", "").Replace("-", "").Replace("/", "").Replace(" ", "").Replace(Chr(160), "")
    End Function

End Class
