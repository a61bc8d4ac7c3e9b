' Renames or merges a product part number in the pbs.mdb Access database through DAO, and returns
' "Success" or a message that starts with "!". After a write-lock check and opening the database,
' it reads a few settings (the consignment flag, the system date, the Activated999 switch) that
' steer the later steps. Without merging, the Product row is renamed and the dependent tables are
' repointed by UPDATE statements. With merging, the source part's graph, product and consignment
' figures are folded into the existing target part, the source rows are deleted and statistics are
' regenerated. Both paths end by writing a change transaction into StkTrans and a log row into
' ProdAlt.
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class WelriNia

#Region "DB Administration"


    ''' <summary>
    ''' The result is either "Success" or a "!"-prefixed message. Early failures leave through Exit
    ''' Try, which skips the "Success" assignment after the If block, so only a run that completes
    ''' both checks and all writes reports success.
    ''' </summary>
    Friend Function changePartNumber(ByVal partFrom As String, ByVal partTo As String, ByVal mergeYN As Boolean, ByVal DBLocation As String) As String

        Dim myresult As String
        Dim tmpSQL = ""

        ' Caret and backtick in the incoming values become & and < before any lookup, so Seek,
        ' field writes and SQL all use the restored part numbers.
        partFrom = partFrom.Replace("^", "&").Replace("`", "<")
        partTo = partTo.Replace("^", "&").Replace("`", "<")

        'Quoted copies of the part numbers for use inside SQL text
        Dim sqlPartFrom As String = partFrom.Replace("'", "''")
        ' Only the SQL text uses these doubled-quote copies; Seek and direct field assignments
        ' keep the raw values. For example, O'RING becomes O''RING inside the literals.
        Dim sqlPartTo As String = partTo.Replace("'", "''")
        Dim PBSDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try
            ' A lock status beginning with "!" is passed straight back as the result, before the
            ' database is opened.
            Dim lockstatus As String = getLockStatus(DBLocation, "WRITE", "")

            If Mid(lockstatus, 1, 1) = "!" Then
                myresult = lockstatus
                Exit Try
            End If
            Dim DB = "pbs.mdb"

            ' The path is lowercased, and a leading "./" is resolved against the application base
            ' directory with slashes turned into backslashes. For example, "./Data/Co1" becomes
            ' the base directory followed by "data\co1".
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' Opens pbs.mdb in shared, read-write mode with the dbPwd password. The same handle
            ' also runs the statements that reach other databases by prefix.
            PBSDB = DBEngine.OpenDatabase(DBLocation & "\" & DB, False, False, ";pwd=" & dbPwd)

            Dim tmpRS As Microsoft.Office.Interop.Access.Dao.Recordset = PBSDB.OpenRecordset("Info")
            Dim csgnActive = tmpRS.Fields("CsgnYN").Value
            ' PbsDate becomes the date stamped on the change transaction and on the ProdAlt log
            ' row.
            Dim recDate As Date = tmpRS.Fields("PbsDate").Value
            tmpRS.Close()

            ' Activated999 decides whether the change transaction goes into pbo.StkTrans or
            ' pbs.StkTrans.
            tmpRS = PBSDB.OpenRecordset("Select Activated999 from BusInfo")
            Dim Activated999 As Boolean = tmpRS.Fields("Activated999").Value
            tmpRS.Close()

            tmpRS = PBSDB.OpenRecordset("Select PictureDB from PbsInfo")
            Dim pictureDB = "PBS"
            If Trim(tmpRS.Fields("PictureDB").Value & "") > "" Then
                If File.Exists(pictureDB & ".mdb") Then
                    pictureDB = Trim(tmpRS.Fields("PictureDB").Value & "")
                End If
            End If
            tmpRS.Close()

            Dim TableName = "Product"
            Dim tmpfile As Microsoft.Office.Interop.Access.Dao.Recordset = PBSDB.OpenRecordset(TableName)
            ' A table-type recordset with the Part index is what allows the Seek calls below to
            ' locate products by part number.
            tmpfile.Index = "Part"
            Dim tmpprodAltfile As Microsoft.Office.Interop.Access.Dao.Recordset = PBSDB.OpenRecordset("ProdAlt")

            ' In both modes the source part must already exist.
            tmpfile.Seek("=", partFrom)
            If tmpfile.NoMatch Then
                tmpfile.Close()
                PBSDB.Close()
                myresult = "!Part: " & partFrom & " not found..."
                Exit Try
            End If

            ' Rename path: partTo must not exist, and the Product row itself is relabelled rather
            ' than copied.
            If Not CBool(mergeYN) Then

                tmpfile.Seek("=", partTo)
                If Not tmpfile.NoMatch Then
                    tmpfile.Close()
                    PBSDB.Close()
                    myresult = "!Part: " & partTo & " already exists and merge was not selected..."
                    Exit Try
                Else
                    ' After an unmatched Seek, DAO leaves the current record undefined, so the
                    ' source row is located again before it is edited.
                    tmpfile.Seek("=", partFrom)

                    EditRec(tmpfile)
                    tmpfile.Fields("Part").Value = partTo
                    ' OEM is renamed too, but only when it held the old part number (compared
                    ' after trimming).
                    If Trim(tmpfile.Fields("OEM").Value & "") = Trim(partFrom) Then tmpfile.Fields("OEM").Value = partTo

                    UpdateRec(tmpfile)

                    tmpSQL = "UPDATE pbo.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    ' Statements that name a table through a database prefix (pbo., pbs., Pbstrn.)
                    ' pass through setDBOpenString with the location before they run. Statements
                    ' on local tables run as written.
                    tmpSQL = setDBOpenString(tmpSQL, DBLocation)
                    PBSDB.Execute(tmpSQL)
                    tmpSQL = "UPDATE pbs.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    tmpSQL = setDBOpenString(tmpSQL, DBLocation)
                    PBSDB.Execute(tmpSQL)

                    ' The following UPDATEs repoint each dependent table's part column to the new
                    ' number. Kit is updated twice so that both component and kit references
                    ' follow the rename.
                    tmpSQL = "UPDATE ProdLcn Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)

                    tmpSQL = "UPDATE ProdGrph Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)

                    tmpSQL = "UPDATE ProdALT Set SuppProd = '" & sqlPartTo & "' WHERE SuppProd = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)
                    tmpSQL = "UPDATE Kit Set KitPart = '" & sqlPartTo & "' WHERE KitPart = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)
                    tmpSQL = "UPDATE Kit Set KitCode = '" & sqlPartTo & "' WHERE KitCode = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)
                    tmpSQL = "UPDATE CustPrce Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)

                    tmpSQL = "UPDATE ProdCsgn Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)
                    tmpSQL = "UPDATE CsgnGrph Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)
                    tmpSQL = "UPDATE CsgnStat Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)

                    tmpSQL = "UPDATE ProdStat Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    PBSDB.Execute(tmpSQL)

                    ' The change transaction's due date goes into a Jet # date literal using a
                    ' month name, so day and month cannot be confused. Desc records "Change:" plus
                    ' the old part number.
                    If Activated999 Then
                        tmpSQL = "Insert into pbo.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                        tmpSQL = tmpSQL & "('STChange', 'ST',#" & recDate.ToString("dd/MMM/yyyy") & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                    Else
                        tmpSQL = "Insert into pbs.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                        tmpSQL = tmpSQL & "('STChange', 'ST',#" & recDate.ToString("dd/MMM/yyyy") & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                    End If
                    tmpSQL = setDBOpenString(tmpSQL, DBLocation)
                    PBSDB.Execute(tmpSQL)

                    'Log Part Change
                    AddNewRec(tmpprodAltfile)
                    tmpprodAltfile.Fields("SuppProd").Value = partTo
                    tmpprodAltfile.Fields("SuppPart").Value = partFrom
                    tmpprodAltfile.Fields("SuppBCode").Value = "Change:" & recDate.ToString("dd/MM/yy")
                    UpdateRec(tmpprodAltfile)
                    'Log Part Change

                    tmpfile.Close()
                    tmpprodAltfile.Close()
                    PBSDB.Close()
                End If

            Else
                'Merge so full consolidation - no duplicates
                If UCase(partFrom) = UCase(partTo) Then
                    tmpfile.Close()
                    PBSDB.Close()
                    myresult = "!Part: " & partFrom & " cannot be merged into itself..."
                    Exit Try
                End If
                ' Unlike the rename path, merging requires the target part to already exist.
                tmpfile.Seek("=", partTo)
                If tmpfile.NoMatch Then
                    tmpfile.Close()
                    PBSDB.Close()
                    myresult = "!Part: " & partTo & " not found..."
                    Exit Try
                End If
                'Product Graph File
                Dim tmpProdGrphFile As Microsoft.Office.Interop.Access.Dao.Recordset = PBSDB.OpenRecordset("Select * from Prodgrph where Part ='" & sqlPartFrom & "'")
                Dim tmpProdGrphFileTo As Microsoft.Office.Interop.Access.Dao.Recordset = PBSDB.OpenRecordset("Prodgrph")
                tmpProdGrphFileTo.Index = "Part"
                If tmpProdGrphFile.RecordCount > 0 Then
                    tmpProdGrphFile.MoveFirst()
                    While Not tmpProdGrphFile.EOF
                        Dim tmpMonth As Integer = tmpProdGrphFile.Fields("Month").Value
                        Dim tmpYear As Integer = tmpProdGrphFile.Fields("Year").Value
                        tmpProdGrphFileTo.Seek("=", partTo, tmpYear, tmpMonth)
                        If tmpProdGrphFileTo.NoMatch Then
                            AddNewRec(tmpProdGrphFileTo)
                            tmpProdGrphFileTo.Fields("Part").Value = partTo
                            tmpProdGrphFileTo.Fields("Year").Value = tmpYear
                            tmpProdGrphFileTo.Fields("Month").Value = tmpMonth
                        Else
                            EditRec(tmpProdGrphFileTo)
                        End If

                        ' Every column except uid, part, month and year is summed into the target.
                        ' For example, a source value of 3 and a target value of 5 give 8. A newly
                        ' added row starts empty, and Val("") is 0, so it simply takes the source
                        ' value.
                        For i = 0 To tmpProdGrphFileTo.Fields.Count - 1
                            If LCase(tmpProdGrphFileTo.Fields(i).Name) <> "uid" And LCase(tmpProdGrphFileTo.Fields(i).Name) <> "part" _
                                And LCase(tmpProdGrphFileTo.Fields(i).Name) <> "month" And LCase(tmpProdGrphFileTo.Fields(i).Name) <> "year" Then
                                tmpProdGrphFileTo.Fields(tmpProdGrphFileTo.Fields(i).Name).Value = Val(tmpProdGrphFile.Fields(tmpProdGrphFileTo.Fields(i).Name).Value & "") + Val(tmpProdGrphFileTo.Fields(i).Value & "")
                            End If
                        Next
                        UpdateRec(tmpProdGrphFileTo)
                        tmpProdGrphFile.MoveNext()
                    End While
                End If

                'Consolidate ProdStat Figures
                Dim genStat = New GenerateStatistics
                Dim tmpStr = partTo
                ' The last character of partTo is replaced by the character one code lower, so
                ' "AB12" becomes "AB11". That string and partTo are then passed to
                ' GenerateProdStat24SQL.
                Dim tmpStr1 = Mid(tmpStr, Len(tmpStr), 1)
                Mid(tmpStr, Len(tmpStr), 1) = Trim(Chr(Asc(tmpStr1) - 1))
                genStat.GenerateProdStat24SQL(DBLocation, False, tmpStr, partTo, 1, "") 'this will erase any prodstats after the change
                'Consolidate ProdStat Figures

                'Update the Product file for consistency
                tmpfile.Seek("=", partFrom)
                ' The source Product row is captured as trimmed strings with matching field names
                ' before the recordset moves to the target. The arrays get one spare slot because
                ' VB array bounds are inclusive.
                Dim AttCount = tmpfile.Fields.Count
                Dim AttsFrom(AttCount) As String
                Dim AttsTo(AttCount) As String
                Dim tmpfield As String = ""
                For i = 0 To tmpfile.Fields.Count - 1
                    AttsFrom(i) = Trim(tmpfile.Fields(i).Value & "")
                    AttsTo(i) = tmpfile.Fields(i).Name
                Next
                ' The source's quantity and cost are kept separately for the weighted average cost
                ' worked out after the field merge.
                Dim InstkQty As Double = Val(tmpfile.Fields("InStkQty").Value & "")
                Dim AveCost As Double = Val(tmpfile.Fields("AveCost").Value & "")

                tmpfile.Seek("=", partTo)
                EditRec(tmpfile)
                Dim InstkQtyTo As Double = Val(tmpfile.Fields("InStkQty").Value & "")
                Dim AveCostTo As Double = Val(tmpfile.Fields("AveCost").Value & "")

                For i = 0 To tmpfile.Fields.Count - 1
                    tmpfield = AttsTo(i)
                    ' DAO type codes 5, 6 and 7 are Currency, Single and Double. Columns whose
                    ' names contain QTY or VAL are added together. Other numeric columns take the
                    ' source value only when the source is positive and the target is 0. For
                    ' example, a target price of 0 and a source price of 12.5 give 12.5.
                    If tmpfile.Fields(tmpfield).Type = 5 Or tmpfile.Fields(tmpfield).Type = 6 Or tmpfile.Fields(tmpfield).Type = 7 Then
                        If InStr(UCase(tmpfield), "QTY") + InStr(UCase(tmpfield), "VAL") > 0 Then 'this array contains Val values
                            tmpfile.Fields(tmpfield).Value = Val(tmpfile.Fields(tmpfield).Value & "") + Val(AttsFrom(i) & "")
                        Else
                            If Val(AttsFrom(i) & "") > 0 And Val(tmpfile.Fields(tmpfield).Value & "") = 0 Then 'this array contains Val values
                                tmpfile.Fields(tmpfield).Value = Val(AttsFrom(i) & "")
                            End If
                        End If
                    ElseIf tmpfile.Fields(tmpfield).Type = 8 Or tmpfile.Fields(tmpfield).Type = 10 Then
                        If Trim(AttsFrom(i) & "") > "" And Trim(tmpfile.Fields(tmpfield).Value & "") = "" Then
                            tmpfile.Fields(tmpfield).Value = Trim(AttsFrom(i) & "")
                        End If
                    End If
                Next

                'average cost - qty of InstkQty & AveCost in "to" part has to be renewed with that of the "from" record
                Dim NewInStkQty As Double = 0
                ' InStkQty has already been summed by the loop, so this is a quantity-weighted
                ' average. For example, 10 at 2.00 plus 30 at 4.00 gives (20 + 120) / 40 = 3.50.
                ' When the merged quantity is 0 or less, AveCost is set to 0. Despite its name,
                ' NewInStkQty holds that cost.
                If Val(tmpfile.Fields("InStkQty").Value & "") > 0 Then
                    NewInStkQty = ((InstkQty * AveCost) + (InstkQtyTo * AveCostTo)) / (Val(tmpfile.Fields("InStkQty").Value & ""))
                End If
                tmpfile.Fields("AveCost").Value = NewInStkQty
                'average cost - qty of InstkQty & AveCost in "to" part has to be renewed with that of the "from" record

                tmpfile.Fields("Active").Value = True
                UpdateRec(tmpfile)

                'Update the Product file for consistency

                tmpSQL = "UPDATE pbo.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                tmpSQL = setDBOpenString(tmpSQL, DBLocation)
                PBSDB.Execute(tmpSQL)
                tmpSQL = "UPDATE pbs.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                tmpSQL = setDBOpenString(tmpSQL, DBLocation)
                PBSDB.Execute(tmpSQL)

                tmpSQL = "UPDATE ProdALT Set SuppProd = '" & sqlPartTo & "' WHERE SuppProd = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)

                tmpSQL = "UPDATE Kit Set KitPart = '" & sqlPartTo & "' WHERE KitPart = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)
                tmpSQL = "UPDATE Kit Set KitCode = '" & sqlPartTo & "' WHERE KitCode = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)

                tmpSQL = "UPDATE CustPrce Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)

                tmpSQL = "UPDATE ProdCsgn Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)
                ' Str always writes a period as the decimal separator, so the numeric literal does
                ' not depend on regional settings.
                tmpSQL = "UPDATE ProdCsgn Set AveCost = " & Str(NewInStkQty) & " WHERE Part = '" & sqlPartTo & "'"
                PBSDB.Execute(tmpSQL)
                PBSDB.Execute(tmpSQL)

                ' The source's statistics, graph and Product rows are deleted only after their
                ' figures have been folded into the target above.
                tmpSQL = "DELETE from ProdStat WHERE Part = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)
                tmpSQL = "DELETE from ProdGrph WHERE Part = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)
                tmpSQL = "DELETE from Product WHERE Part = '" & sqlPartFrom & "'"
                PBSDB.Execute(tmpSQL)

                ' The Pbstrn StkTrans table is updated only when pbstrn.mdb is present in the
                ' database folder.
                If File.Exists(DBLocation & "\pbstrn.mdb") Then
                    tmpSQL = "UPDATE Pbstrn.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                    tmpSQL = setDBOpenString(tmpSQL, DBLocation)
                    PBSDB.Execute(tmpSQL)
                End If

                If Activated999 Then
                    tmpSQL = "Insert into pbo.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    tmpSQL = tmpSQL & "('STChange', 'ST',#" & recDate.ToString("dd/MMM/yyyy") & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                Else
                    tmpSQL = "Insert into pbs.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    tmpSQL = tmpSQL & "('STChange', 'ST',#" & recDate.ToString("dd/MMM/yyyy") & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                End If
                tmpSQL = setDBOpenString(tmpSQL, DBLocation)
                PBSDB.Execute(tmpSQL)

                'Log Part Change
                AddNewRec(tmpprodAltfile)
                tmpprodAltfile.Fields("SuppProd").Value = partTo
                tmpprodAltfile.Fields("SuppPart").Value = partFrom
                tmpprodAltfile.Fields("SuppBCode").Value = "Change:" & recDate.ToString("dd/MM/yy")
                UpdateRec(tmpprodAltfile)

                ' The consignment step runs only when CsgnYN is set in Info. It walks the ProdCsgn
                ' rows of partTo in a dynaset, while a second, indexed table recordset receives
                ' the totals.
                If csgnActive = True Then

                    TableName = "Prodcsgn"
                    Dim tmpListFile As Microsoft.Office.Interop.Access.Dao.Recordset
                    Dim tmpTable = "Select * from prodcsgn where Part = '" & sqlPartTo & "'"
                    tmpListFile = PBSDB.CreateDynaset(tmpTable)

                    Dim tmpCsgnFile As Microsoft.Office.Interop.Access.Dao.Recordset = PBSDB.OpenTable(TableName)
                    tmpCsgnFile.Index = "Part"
                    Dim tmpPart As String = ""
                    Dim tmpArea As String = ""
                    tmpPart = partFrom 'Some functions use the tmpPart to select and delete all the recs that fall within the selection, when removed from the list.
                    If tmpListFile.RecordCount > 0 Then
                        tmpListFile.MoveFirst()

                        ' Each listed row is compared with the part and area remembered from the
                        ' last row that did not match, starting from partFrom and an empty area.
                        ' On a match, the seeked Part/Area record gets the row's quantities and
                        ' values added to it, and the listed row is then deleted. Otherwise the
                        ' remembered part and area move to this row.
                        Do While Not tmpListFile.EOF
                            If Trim(tmpListFile.Fields("Part").Value & "") = tmpPart And Trim(tmpListFile.Fields("Area").Value & "") = tmpArea Then
                                tmpCsgnFile.Seek("=", tmpPart, tmpArea)
                                If Not tmpCsgnFile.NoMatch Then
                                    EditRec(tmpCsgnFile)
                                    tmpCsgnFile.Fields("InStkQty").Value = Val(tmpCsgnFile.Fields("InStkQty").Value & "") + Val(tmpListFile.Fields("InStkQty").Value & "")
                                    tmpCsgnFile.Fields("SalQtyMtd").Value = Val(tmpCsgnFile.Fields("SalQtyMtd").Value & "") + Val(tmpListFile.Fields("SalQtyMtd").Value & "")
                                    tmpCsgnFile.Fields("SalQtyYtd").Value = Val(tmpCsgnFile.Fields("SalQtyYtd").Value & "") + Val(tmpListFile.Fields("SalQtyYtd").Value & "")
                                    tmpCsgnFile.Fields("PurQtyMtd").Value = Val(tmpCsgnFile.Fields("PurQtyMtd").Value & "") + Val(tmpListFile.Fields("PurQtyMtd").Value & "")
                                    tmpCsgnFile.Fields("PurQtyYtd").Value = Val(tmpCsgnFile.Fields("PurQtyYtd").Value & "") + Val(tmpListFile.Fields("PurQtyYtd").Value & "")
                                    tmpCsgnFile.Fields("SalValMtd").Value = Val(tmpCsgnFile.Fields("SalValMtd").Value & "") + Val(tmpListFile.Fields("SalValMtd").Value & "")
                                    tmpCsgnFile.Fields("SalValYtd").Value = Val(tmpCsgnFile.Fields("SalValYtd").Value & "") + Val(tmpListFile.Fields("SalValYtd").Value & "")
                                    tmpCsgnFile.Fields("PurValMtd").Value = Val(tmpCsgnFile.Fields("PurValMtd").Value & "") + Val(tmpListFile.Fields("PurValMtd").Value & "")
                                    tmpCsgnFile.Fields("PurValYtd").Value = Val(tmpCsgnFile.Fields("PurValYtd").Value & "") + Val(tmpListFile.Fields("PurValYtd").Value & "")
                                    tmpCsgnFile.Fields("PftValMtd").Value = Val(tmpCsgnFile.Fields("PftValMtd").Value & "") + Val(tmpListFile.Fields("PftValMtd").Value & "")
                                    tmpCsgnFile.Fields("PftValYtd").Value = Val(tmpCsgnFile.Fields("PftValYtd").Value & "") + Val(tmpListFile.Fields("PftValYtd").Value & "")
                                    UpdateRec(tmpCsgnFile)
                                End If
                                DeleteRec(tmpListFile)
                            Else
                                tmpPart = Trim(tmpListFile.Fields("Part").Value & "")
                                tmpArea = Trim(tmpListFile.Fields("Area").Value & "")
                            End If
                            tmpListFile.MoveNext()
                        Loop
                    End If
                    tmpListFile.Close()
                    tmpCsgnFile.Close()
                End If

                ' The recordsets opened in the merge branch are closed before the database, and
                ' the result is set to "Success" only after this point.
                tmpfile.Close()
                tmpprodAltfile.Close()
                tmpProdGrphFile.Close()
                tmpProdGrphFileTo.Close()
                PBSDB.Close()
            End If
            myresult = "Success"

        Catch ex As Exception
            Dim MsgTest = ex.Message
            ' Errors are logged with this method's name and returned as "!" plus the message.
            ' closeDB then releases the database if it was opened.
            LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            myresult = "!" & ex.Message
            closeDB(PBSDB)
        End Try

        Return myresult
    End Function

#End Region


End Class
