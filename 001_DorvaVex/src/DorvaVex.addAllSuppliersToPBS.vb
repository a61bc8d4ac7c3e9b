Imports System.Drawing.Color
Imports System.IO
Imports System.Math
Imports Microsoft.Office.Interop
Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

#Region "Global Variables"


#End Region

    Public Sub addAllSuppliersToPBS()
        ' Get all the Suppliers in the Reference database and add to PBS - just one time check so no need to make very pretty..

        Try

            Dim SqlStmt As String
            Dim dsRef As New DataSet
            Dim ReturnDS As DataSet
            Dim p As DataRow
            Dim ResultCode As String
            Dim Updates As Boolean

            txtCurrentProcess.Text = " Checking Suppliers ..."
            Application.DoEvents()

            SqlStmt = "select mfgcode as suppcode, name from refmfg order by mfgcode"

            dsRef = NetObj.GetPBSData(SqlStmt, "RefMfg", DbLocation, "pbsref.mdb", 0, False, "", "", False, "")

            ' Any table count of zero, or a DataSet name starting with "!", is treated as a failed
            ' read. Both tests are always evaluated because Or does not short-circuit.
            If dsRef.Tables.Count = 0 Or Mid(dsRef.DataSetName, 1, 1) = "!" Then
                Throw New Exception("Error getting Suppliers from Reference File.")
            End If

            If dsRef.Tables(0).Rows.Count > 0 Then

                ' Change Table name - typically part is the ".Code" value
                dsRef.Tables(0).TableName = "Supplier"

                ' Add extra columns
                dsRef.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                dsRef.Tables(0).Columns.Add("RptCode", Type.GetType("System.String"))
                dsRef.Tables(0).Columns.Add("TaxInc", Type.GetType("System.Boolean"))
                dsRef.Tables(0).Columns.Add("GSTEligible", Type.GetType("System.Boolean"))
                dsRef.Tables(0).Columns.Add("MarkupYn", Type.GetType("System.Boolean"))
                dsRef.Tables(0).Columns.Add("Active", Type.GetType("System.Boolean"))
                dsRef.Tables(0).Columns.Add("CreateDate", Type.GetType("System.DateTime"))

                ' Get Table schema from Supplier table in Master PBS file
                ReturnDS = New DataSet
                ReturnDS = NetObj.GetXDS(dsRef, DbLocation & "\pbs.mdb", "Supplier", "SuppCode", "")

                If ReturnDS.Tables.Count = 0 Or Mid(ReturnDS.DataSetName, 1, 1) = "!" Then
                    Throw New Exception("Error comparing Suppliers from Reference File to Master file. " & ReturnDS.DataSetName)
                End If

                '  Fill in some missing data with defaults..
                Updates = False
                Dim k As Integer = 0
                For k = 0 To ReturnDS.Tables(0).Rows.Count - 1
                    p = ReturnDS.Tables(0).Rows(k)
                    ' Only rows whose UID is null, empty or zero get the new-supplier defaults.
                    ' Val on the concatenated value turns DBNull into 0.
                    If Val(p.Item("UID") & "") = 0 Then
                        p.Item("UID") = 0 ' get this updated automatically on saving
                        p.Item("RptCode") = "ABSYNC"
                        p.Item("TaxInc") = True
                        p.Item("GSTEligible") = True
                        p.Item("MarkupYn") = True
                        p.Item("Active") = True
                        ' The string is converted back by the DateTime column, so the time of day
                        ' is dropped.
                        p.Item("CreateDate") = Format(Now, "dd/MMM/yyyy")
                        Updates = True
                    End If
                    ' This also back-fills existing master rows whose CreateDate is blank, not
                    ' only new ones.
                    If Trim(p.Item("CreateDate") & "") = "" Then
                        p.Item("CreateDate") = Format(Now, "dd/MMM/yyyy")
                    End If
                    ' If Name is null, rptcode is null for some reason, assign defaults - won't be to a master row 
                    If p.Item("name") Is DBNull.Value Then
                        p.Item("name") = "[Enter Details]"
                    End If
                    If p.Item("rptcode") Is DBNull.Value Then
                        p.Item("rptcode") = "AB"
                    End If

                Next k

                ' files ready for saving to PBS Master data file
                If Updates = True Then

                    txtCurrentProcess.Text = " Updating Suppliers ..."
                    Application.DoEvents()

                    ' creates a simple document of the new and changed data properties (should only be new entries) - NO actual data is attached 
                    Dim sDx As String = NetObj.CreateDXFromDataSet(ReturnDS)

                    ' need to pass in RptCode so that the supplier gets created within the master file
                    ResultCode = NetObj.UpdatePbsDataDX(sDx, "Supplier", DbLocation, "pbs.mdb", "", False, "")

                    ' A result starting with "!" signals failure, the same convention as the
                    ' DataSet name checks.
                    If Mid(ResultCode, 1, 1) = "!" Then
                        Throw New Exception("Error Saving New Suppliers to Master file. " & ResultCode)
                    End If

                    '' Refresh Data to avoid Key exists Errors - Refresh dtPBSSuppliers Datatabe in case there were any changes

                    dtPBSSuppliers.Reset()
                    SqlStmt = "Select SuppCode, Name from Supplier order by suppcode"

                    dtPBSSuppliers = NetObj.GetPBSData(SqlStmt, "Supplier", DbLocation, "Pbs.mdb", 0, False, "", "", False, "").Tables(0)

                    If dtPBSSuppliers.Rows.Count > 0 Then
                        Try
                            ' Setting PrimaryKey throws when SuppCode holds duplicate values, and
                            ' that exception is the duplicate check.
                            pbsSuppKey(0) = dtPBSSuppliers.Columns("SuppCode")
                            dtPBSSuppliers.PrimaryKey = pbsSuppKey
                            ' Exit when no dups found
                        Catch ex As Exception
                            Dim exMessage As String = ex.Message
                            ' catch specific exception
                            Dim DuplicateSupplier As String = ""
                            ' Only this exact message text leads to the duplicate listing. Any
                            ' other failure shows the raw exception message.
                            If exMessage = "These columns don't currently have unique values." Then ' allow if not default??
                                ' dataset has changed (probably by settings initialised to false)
                                ' Get duplicates
                                Dim query = (From row As DataRow In dtPBSSuppliers _
                                            Select row, SuppCode = row.Field(Of String)("SuppCode") _
                                            Group row By SuppCode Into g = Group _
                                                Where g.Count > 1 _
                                                Select g)

                                ' Each duplicated code is listed once per occurrence, so a code
                                ' held by three rows appears three times.
                                For Each x In query
                                    For Each y In x
                                        DuplicateSupplier = DuplicateSupplier & Trim(CStr(y.Field(Of String)("SuppCode")) & "") & vbCrLf
                                    Next
                                Next
                                exMessage = "Duplicate Supplier Codes found when adding new suppliers, please delete duplicates and try again..."
                                exMessage = exMessage & vbCrLf & vbCrLf & "Duplicated Supplier Codes: " & vbCrLf & DuplicateSupplier
                            End If
                            MsgBox(exMessage, vbExclamation)
                            ' Leaving here keeps dtPBSSuppliers loaded but without a primary key.
                            Exit Sub
                        End Try
                    End If

                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
        End Try

    End Sub
    Public Sub initialiseSKUs()

        ' Added/Removed SKUs during previous days in case some key data was incorrectly added from Exact site
        ' OK to remove once this recovery has been completed
        ' it is assumed that there are no core range items in AB sku file unless specifically added 

        Dim pbsMasterCodePrefSupp As String
        Dim suppX As Integer = 0
        Dim suppU As Integer = 0
        Dim suppN As Integer = 0
        Dim suppA As Integer = 0
        Dim suppBcode As String = ""
        Dim suppProd As String = ""
        Dim suppProdComp As String = ""
        Dim m2PerBox As String = ""
        Dim rsProduct As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsProdAlt As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsProdAlt2 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsRefPart As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim oem As String = ""
        Dim pbsProd As String = ""
        Dim pbsProdComp As String = ""
        Dim cnt As Integer

        ' Create an indexed/sorted Record set of the Pbsdb.ProdAlt table
        rsProdAlt = Pbsdb.OpenRecordset("ProdAlt")
        rsProdAlt.Index = "SupProd"

        ' MoveLast on an empty recordset raises an error, hence the guard.
        If rsProdAlt.RecordCount > 0 Then
            rsProdAlt.MoveLast()
            rsProdAlt.MoveFirst()
        End If

        ' A second recordset on ProdAlt with the ProdSupp index lets the XREF Seek run without
        ' moving rsProdAlt's position during the alternate-part loop.
        rsProdAlt2 = Pbsdb.OpenRecordset("ProdAlt")
        rsProdAlt2.Index = "ProdSupp"

        '' Create an indexed/sorted Record set of the Product table
        rsProduct = Pbsdb.OpenRecordset("Product")
        rsProduct.Index = "Barcode"

        If rsProduct.RecordCount > 0 Then
            rsProduct.MoveLast()
            rsProduct.MoveFirst()
        End If

        rsRefPart = PbsRefDb.OpenRecordset("RefPart")
        ' The MFGBarcode index is sought with two values, MFG code then barcode, so the key order
        ' at each Seek must stay the same.
        rsRefPart.Index = "MFGBarcode"

        ' Delete all TEMP SuperSession Super code related items
        txtCurrentProcess.Text = " Cleaning SuperSessions ..."
        Application.DoEvents()

        Dim partSuppCode As String = ""
        Dim k As Integer = 0
        Do Until rsProdAlt.EOF
            k = k + 1
            Try
                ' Progress is shown every 100 rows. DoEvents keeps the form repainting during the
                ' long pass.
                If k Mod 100 = 0 Then
                    txtCurrentProcess.Text = " Cleaning SuperSessions ..." & Str(k)
                    Application.DoEvents()
                End If
                partSuppCode = Trim(rsProdAlt.Fields("SuppCode").Value & "")

                ' And binds tighter than Or, so "S/S" and "REF" rows are always deleted, but "AB
                ' S/S" rows only while MfgOEMIndexCreated is False.
                If partSuppCode = "S/S" Or partSuppCode = "REF" Or MfgOEMIndexCreated = False And partSuppCode = "AB S/S" Then
                    ' Errors on a single row are swallowed, so one bad record does not stop the
                    ' cleaning pass.
                    DeleteRec(rsProdAlt)
                End If
            Catch ex As Exception

            End Try
            ' After a delete the current record is no longer valid. MoveNext still advances to the
            ' following row.
            rsProdAlt.MoveNext()
        Loop


        ' After all references to products in the SuperSessions have been removed - the SKUs can be checked..

        txtCurrentProcess.Text = " Checking SKU ..."
        Application.DoEvents()

        suppProd = ""
        suppBcode = ""
        oem = ""
        m2PerBox = ""
        ' The preferred supplier is upper-cased and trimmed because it is the first key of every
        ' RefPart Seek and is compared to MFGCode.
        pbsMasterCodePrefSupp = UCase(Trim(txtPrefSupp.Text))
        pbsProd = ""
        pbsProdComp = ""
        cnt = 0
        suppProdComp = ""

        Do Until rsProduct.EOF
            cnt = cnt + 1
            Try


                If devMode Then
                    If Trim(rsProduct.Fields("Part").Value & "") = pbsProd Or Trim(rsProduct.Fields("Part").Value & "") = pbsProdComp Then
                        MsgBox("!")
                    End If
                End If


                ' SKU ex-catalogue database
                ' Need to check for primary supplier being aftermarket first and if not assign accordingly

                If cnt Mod 10 = 0 Then
                    txtCurrentProcess.Text = " Checking SKU ..." & Str(cnt)
                    Application.DoEvents()
                End If

                'SKU initialisation from Exact site
                If rsProduct.Fields("Autumn").Value = True Then
                    EditRec(rsProduct)
                    rsProduct.Fields("Autumn").Value = False
                    UpdateRec(rsProduct)
                End If

                'SKU initialisation from Exact site
                If rsProduct.Fields("Winter").Value = True Then
                    EditRec(rsProduct)
                    rsProduct.Fields("Winter").Value = False
                    UpdateRec(rsProduct)
                End If

                'SKU initialisation from Exact site
                If rsProduct.Fields("Summer").Value = True Then
                    EditRec(rsProduct)
                    rsProduct.Fields("Summer").Value = False
                    UpdateRec(rsProduct)
                End If


                'SKU initialisation from Exact site
                If rsProduct.Fields("Core").Value = True Then
                    ' This must run after the Summer reset above, otherwise core items would lose
                    ' the Summer flag again. The result for core items is Summer True and Core
                    ' False.
                    EditRec(rsProduct)
                    rsProduct.Fields("Summer").Value = True
                    UpdateRec(rsProduct)
                End If

                'SKU initialisation from Exact site
                If rsProduct.Fields("Core").Value = True Then
                    EditRec(rsProduct)
                    rsProduct.Fields("Core").Value = False
                    UpdateRec(rsProduct)
                End If

                oem = Trim(rsProduct.Fields("OEM").Value & "")
                suppBcode = Trim(rsProduct.Fields("Barcode").Value & "")
                suppProd = fnCompressPart(Trim(rsProduct.Fields("Part").Value & ""))
                m2PerBox = Trim(rsProduct.Fields("M2PerBox").Value & "")

                ' OEM is cleared only when M2PerBox is empty, unless the checkbox forces it.
                ' Matched products therefore keep their OEM on later runs, because a match fills
                ' M2PerBox.
                If m2PerBox = "" Or chkInitialiseSKU.Checked Then
                    ' SKU initialisation from Exact site
                    If oem > "" Then
                        ' Review SKUs...
                        EditRec(rsProduct)
                        rsProduct.Fields("OEM").Value = DBNull.Value ' oem = null
                        oem = ""
                        UpdateRec(rsProduct)
                    End If
                End If

                ' Only set PrimarySupplier when master Primary Supplier is empty
                If oem = "" Then

                    Dim found As Boolean = False
                    Dim MasterCodeFound As Boolean = False

                    If suppBcode > "" Then

                        ' look up Product agasint the PbsRefDb.RefPart table
                        rsRefPart.Seek(">=", pbsMasterCodePrefSupp, suppBcode)
                        If Not rsRefPart.NoMatch Then
                            MasterCodeFound = True
                            Do Until rsRefPart.EOF

                                ' Leave loop when Master Supplier Code no longer matches that of the Primary Supplier or Product no longer matches that of PBS
                                If Not (suppBcode = Trim(rsRefPart.Fields("Barcode").Value & "")) Or Not (pbsMasterCodePrefSupp = Trim(rsRefPart.Fields("MFGCode").Value & "")) Then
                                    Exit Do
                                End If

                                ' Every matching reference part is applied, so with several
                                ' matches the last one wins, and suppA counts each of them.
                                If suppProd = fnCompressPart(Trim(rsRefPart.Fields("Part").Value & "")) Then

                                    ' Update master file product record
                                    ' Data entry just needs to confirm these details are correct...
                                    EditRec(rsProduct)
                                    rsProduct.Fields("OEM").Value = Trim(rsRefPart.Fields("OEM").Value & "")
                                    ' M2PerBox gets the first 10 characters of the OEM. For
                                    ' example, OEM "ABCDEFGHIJKL" gives "ABCDEFGHIJ".
                                    rsProduct.Fields("M2PerBox").Value = Mid((Trim(rsRefPart.Fields("OEM").Value & "")), 1, 10)
                                    UpdateRec(rsProduct)
                                    found = True
                                    suppA = suppA + 1
                                End If

                                rsRefPart.MoveNext()

                            Loop

                        End If

                    End If

                    Dim ProdFound As Boolean = False

                    If found = False Then

                        ' look up Product against the PbsRefDb.RefPart table by Part & SupplierCode in Pbsdb.ProdAlt 
                        rsProdAlt.Seek(">=", Trim(rsProduct.Fields("Part").Value & ""))
                        If Not rsProdAlt.NoMatch Then

                            Do While Not rsProdAlt.EOF AndAlso Trim(rsProdAlt.Fields("SuppProd").Value & "") = Trim(rsProduct.Fields("Part").Value & "")

                                suppBcode = Trim(rsProdAlt.Fields("SuppBCode").Value & "")
                                suppProd = fnCompressPart(Trim(rsProdAlt.Fields("SuppPart").Value & ""))
                                ' When the alternate row has no barcode, the product's own barcode
                                ' is used for the lookup.
                                If suppBcode = "" Then
                                    suppBcode = Trim(rsProduct.Fields("Barcode").Value & "")
                                End If

                                If suppBcode > "" Then

                                    ' Only update Barcode when we have a match on BarCode as a Primary Supplier
                                    ' In the future, this may not be the case...

                                    rsRefPart.Seek(">=", pbsMasterCodePrefSupp, suppBcode) ' 20130101 - only change supplier part when we have a match on the part for the primary barcode

                                    If Not rsRefPart.NoMatch Then
                                        MasterCodeFound = True
                                        Do Until rsRefPart.EOF

                                            ' Leave loop when Master Supplier Code no longer matches that of the Primary Supplier or Product no longer matches that of PBS
                                            If Not (suppBcode = Trim(rsRefPart.Fields("Barcode").Value & "")) Or Not (pbsMasterCodePrefSupp = Trim(rsRefPart.Fields("MFGCode").Value & "")) Then
                                                Exit Do
                                            End If

                                            If suppProd = fnCompressPart(Trim(rsRefPart.Fields("Part").Value & "")) Then
                                                suppN = suppN + 1
                                                ' Exit loop when alternate product has been found

                                                ' Update master file product record
                                                ' Data entry just needs to confirm these details are correct...
                                                EditRec(rsProduct)
                                                rsProduct.Fields("OEM").Value = Trim(rsRefPart.Fields("OEM").Value & "")
                                                rsProduct.Fields("M2PerBox").Value = Mid((Trim(rsRefPart.Fields("OEM").Value & "")), 1, 10)
                                                UpdateRec(rsProduct)
                                                found = True
                                                suppU = suppU + 1
                                                ProdFound = True
                                                ' This leaves only the RefPart loop. ProdFound then
                                                ' ends the alternate-part loop.
                                                Exit Do
                                            End If

                                            rsRefPart.MoveNext()

                                        Loop

                                    End If

                                End If
                                If ProdFound Then Exit Do
                                rsProdAlt.MoveNext()

                            Loop

                        End If

                    End If
                    ' suppBcode here holds the barcode from the alternate row that matched.
                    If ProdFound And suppBcode > "" Then

                        ' barcodes are the same, just the part number has changed - need to check for cases when aftermarket barcode changes are have been made
                        If Trim(rsProduct.Fields("BarCode").Value & "") > "" And Not (suppBcode = Trim(rsProduct.Fields("BarCode").Value & "")) Then ' Pref Supp entered and no alternate Barcode...
                            If Trim(rsProduct.Fields("BarCode").Value & "") > "" Then
                                ' This module is almost at the end - so can afford to add barcodes to refpart. (for now)...
                                partSuppCode = "XREF" ' this is not part of the reference suppliers and is just for saving the existing barcode

                                ' ProdSupp is sought on part and supplier code, so a part has at
                                ' most one XREF row: it is edited if present, otherwise added.
                                rsProdAlt2.Seek("=", (rsProduct.Fields("Part").Value), partSuppCode)
                                If Not rsProdAlt2.NoMatch Then
                                    EditRec(rsProdAlt2)
                                Else
                                    AddNewRec(rsProdAlt2)
                                End If

                                ' Values are cut to the field Size so that long parts or barcodes
                                ' do not fail the update.
                                rsProdAlt2.Fields("SuppProd").Value = Mid(Trim(rsProduct.Fields("Part").Value & ""), 1, rsProdAlt2.Fields("SuppProd").Size)
                                rsProdAlt2.Fields("SuppCode").Value = Mid(Trim(partSuppCode), 1, rsProdAlt2.Fields("SuppCode").Size)
                                rsProdAlt2.Fields("SuppBcode").Value = Mid(Trim(rsProduct.Fields("BarCode").Value & ""), 1, rsProdAlt2.Fields("SuppBcode").Size)
                                rsProdAlt2.Fields("LastModified").Value = Now.Date
                                UpdateRec(rsProdAlt2)

                            End If
                            EditRec(rsProduct)
                            rsProduct.Fields("Barcode").Value = suppBcode
                            UpdateRec(rsProduct)

                        End If

                    End If

                    '! Change primary supplier as well as SKU attributes
                    If found = False And MasterCodeFound Then
                        suppX = suppX + 1
                        EditRec(rsProduct)
                        rsProduct.Fields("Winter").Value = True
                        UpdateRec(rsProduct)
                    End If

                End If

            Catch ex As Exception
            End Try

            rsProduct.MoveNext()

        Loop

        rsProdAlt.Close()
        rsProduct.Close()
        rsRefPart.Close()
        rsProdAlt2.Close()

    End Sub
End Class
