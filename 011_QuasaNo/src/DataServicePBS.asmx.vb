' Renames a part number, or merges one part into another, inside the pbs.mdb Access database
' opened through DAO, and reports the outcome as "Success" or as a message starting with "!".
' Without merge, the Product row is renamed in place and every dependent table is repointed by
' UPDATE statements. With merge, the source part's monthly history, consignment rows and product
' figures are added into the target's rows, and the source rows are then deleted. Both paths write
' an ST stock transaction and a ProdAlt row that record the change. A successful call also
' increments BusInfo.LastPostingUID and, unless processingPBSPostLog is set, appends a line to the
' post log.
Imports System.Web.Services
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Math
Imports System.Data.SqlClient
Imports System.IO
Imports GemBox.Spreadsheet.Charts
Imports GemBox.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Web.Hosting
Partial Public Class JalneRio

    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' With mergeYN False, partTo must not exist yet and partFrom is renamed to it. With mergeYN
    ''' True, partTo must already exist and partFrom is folded into it. Every early exit and every
    ''' caught error returns a string beginning with "!", so callers can test the first character.
    ''' </summary>
    Friend Function changePartNumber(ByVal partFrom As String, ByVal partTo As String, ByVal mergeYN As Boolean, ByVal DBLocation As String) As String
        Dim sqlStr As String = ""
        ' The incoming part numbers carry ^ in place of & and ` in place of <. They are restored
        ' here, before any Seek, field write or SQL text uses them.
        partFrom = partFrom.Replace("^", "&").Replace("`", "<")
        partTo = partTo.Replace("^", "&").Replace("`", "<")
        ' Single quotes are doubled so these copies can sit inside single-quoted SQL literals. The
        ' raw partFrom and partTo are still used for Seek and for direct field assignments, where
        ' no quoting applies.
        Dim sqlFrom As String = partFrom.Replace("'", "''")
        Dim sqlTo As String = partTo.Replace("'", "''")
        Dim result As String
        Dim activated999 As Boolean
        Dim busInfoRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim csgnYN As Object
        Dim dbName As String
        Dim infoRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim pbsDate As Date
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim pbsInfoRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim lastPostingUID As Double
        Dim prodAltRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim productRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim lockStatus As String
        Dim pictureDB As String
        Dim newAveCost As Double
        Dim batchNo As Double
        Dim fieldName As String
        Dim fieldValues() As String
        Dim fieldNames() As String
        Dim monthNo As Integer
        Dim toAveCost As Double
        Dim graphRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim toInStkQty As Double
        Dim fromAveCost As Double
        Dim graphFromRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim fromInStkQty As Double
        Dim yearNo As Integer
        Dim i As Integer
        Dim csgnRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim area As String
        Dim csgnPart As String
        Dim csgnFromRs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim csgnSql As String
        Dim j As Integer
        Dim k As Integer
        Dim n As Integer
        Dim postUser As String
        Dim logLine As String
        Dim postData As String
        Dim postingUID As String
        Dim errMsg As String
        Try
            ' A lock status beginning with "!" is handed back unchanged, and nothing is opened or
            ' written.
            lockStatus = getLockStatus(DBLocation, "WRITE", "")
            If Mid(lockStatus, 1, 1) = "!" Then
                Return lockStatus
            End If
            dbName = "pbs.mdb"
            ' DBLocation is lowercased before anything else uses it. The same lowercased value
            ' reaches PBS.setDBOpenString and the post log.
            DBLocation = LCase(DBLocation)
            ' A path starting with "./" is resolved against the application's base directory and
            ' then converted to backslashes, so that it can be joined with "\pbs.mdb".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            db = DBEngine.OpenDatabase(DBLocation & "\" & dbName, False, False, ";pwd=" & dbPwd)
            ' Info supplies two things: the consignment switch and the date stamped on the change
            ' records.
            infoRs = db.OpenRecordset("Info")
            csgnYN = infoRs.Fields("CsgnYN").Value
            pbsDate = CDate(infoRs.Fields("PbsDate").Value)
            infoRs.Close()
            ' Activated999 decides which StkTrans table receives the new change transaction. The
            ' UPDATEs that follow touch both tables either way.
            busInfoRs = db.OpenRecordset("Select Activated999 from BusInfo")
            activated999 = CBool(busInfoRs.Fields("Activated999").Value)
            busInfoRs.Close()
            pbsInfoRs = db.OpenRecordset("Select PictureDB from PbsInfo")
            pictureDB = "PBS"
            If Trim(pbsInfoRs.Fields("PictureDB").Value & "") > "" Then
                If File.Exists(pictureDB & ".mdb") Then pictureDB = Trim(pbsInfoRs.Fields("PictureDB").Value & "")
            End If
            pbsInfoRs.Close()
            ' Product is opened as a table recordset so that the "Part" index can be used with
            ' Seek. Every later lookup of partFrom and partTo goes through this one cursor.
            productRs = db.OpenRecordset("Product")
            productRs.Index = "Part"
            prodAltRs = db.OpenRecordset("ProdAlt")
            productRs.Seek("=", partFrom)
            If productRs.NoMatch Then
                productRs.Close()
                db.Close()
                Return "!Part: " & partFrom & " not found..."
            End If
            ' The rename path. Duplicate names are refused because renaming onto an existing part
            ' would leave two Product rows with the same Part.
            If Not mergeYN Then
                productRs.Seek("=", partTo)
                If Not productRs.NoMatch Then
                    productRs.Close()
                    db.Close()
                    Return "!Part: " & partTo & " already exists and merge was not selected..."
                End If
                ' The existence check above moved the cursor, so partFrom has to be sought again
                ' before its row is edited.
                productRs.Seek("=", partFrom)
                EditRec(productRs)
                productRs.Fields("Part").Value = partTo
                ' The OEM field is renamed only when it held exactly the old part number (ignoring
                ' surrounding spaces).
                If Trim(productRs.Fields("OEM").Value & "") = Trim(partFrom) Then productRs.Fields("OEM").Value = partTo
                UpdateRec(productRs)
                ' Each of the two StkTrans UPDATEs is passed through PBS.setDBOpenString with
                ' DBLocation before it runs. The local tables below are updated directly.
                sqlStr = "UPDATE pbo.StkTrans Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                sqlStr = PBS.setDBOpenString(sqlStr, DBLocation)
                db.Execute(sqlStr)
                sqlStr = "UPDATE pbs.StkTrans Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                sqlStr = PBS.setDBOpenString(sqlStr, DBLocation)
                db.Execute(sqlStr)
                sqlStr = "UPDATE ProdLcn Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE ProdGrph Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE ProdALT Set SuppProd = '" & sqlTo & "' WHERE SuppProd = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE Kit Set KitPart = '" & sqlTo & "' WHERE KitPart = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE Kit Set KitCode = '" & sqlTo & "' WHERE KitCode = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE CustPrce Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE ProdCsgn Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE CsgnGrph Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE CsgnStat Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE ProdStat Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                ' The change transaction is dated with Info.PbsDate, written as a #dd/MMM/yyyy#
                ' Jet date literal. For example, 5 March 2024 becomes #05/Mar/2024#. A spelled
                ' month avoids day/month ambiguity. The rename path writes no BatchNo.
                If activated999 Then
                    sqlStr = "Insert into pbo.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    sqlStr = sqlStr & "('STChange', 'ST',#" & pbsDate.ToString("dd/MMM/yyyy") & "#,'" & sqlTo & "','Change:" & sqlFrom & "')"
                Else
                    sqlStr = "Insert into pbs.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    sqlStr = sqlStr & "('STChange', 'ST',#" & pbsDate.ToString("dd/MMM/yyyy") & "#,'" & sqlTo & "','Change:" & sqlFrom & "')"
                End If
                sqlStr = PBS.setDBOpenString(sqlStr, DBLocation)
                db.Execute(sqlStr)
                ' The ProdAlt row links the new part number to the old one. SuppBCode holds
                ' "Change:" followed by the date as dd/MM/yy, for example "Change:05/03/24".
                AddNewRec(prodAltRs)
                prodAltRs.Fields("SuppProd").Value = partTo
                prodAltRs.Fields("SuppPart").Value = partFrom
                prodAltRs.Fields("SuppBCode").Value = "Change:" & pbsDate.ToString("dd/MM/yy")
                UpdateRec(prodAltRs)
                productRs.Close()
                prodAltRs.Close()
            Else
                ' The comparison ignores case, so merging "abc" into "ABC" is also rejected.
                If UCase(partFrom) = UCase(partTo) Then
                    productRs.Close()
                    prodAltRs.Close()
                    db.Close()
                    Return "!Part: " & partFrom & " cannot be merged into itself..."
                End If
                productRs.Seek("=", partTo)
                If productRs.NoMatch Then
                    productRs.Close()
                    prodAltRs.Close()
                    db.Close()
                    Return "!Part: " & partTo & " not found..."
                End If
                ' Source history rows come from a query, while target rows are found through the
                ' indexed table. The Seek below passes part, year and month, so the "Part" index
                ' must cover those columns in that order.
                graphFromRs = db.OpenRecordset("Select * from Prodgrph where Part ='" & sqlFrom & "'")
                graphRs = db.OpenRecordset("Prodgrph")
                graphRs.Index = "Part"
                ' MoveFirst is called only when rows exist, which skips the loop cleanly for a
                ' part that has no history.
                If graphFromRs.RecordCount > 0 Then
                    graphFromRs.MoveFirst()
                    Do While Not graphFromRs.EOF
                        monthNo = CInt(Val(graphFromRs.Fields("Month").Value & ""))
                        yearNo = CInt(Val(graphFromRs.Fields("Year").Value & ""))
                        ' A target month that is missing gets a new row with its key fields filled
                        ' in. An existing month is edited. Either way, the loop below adds the
                        ' source figures on top.
                        graphRs.Seek("=", partTo, yearNo, monthNo)
                        If graphRs.NoMatch Then
                            If AddNewRec(graphRs) = False Then Throw New Exception("Error ProdGrph " & errorMessage)
                            graphRs.Fields("Part").Value = partTo
                            graphRs.Fields("Year").Value = yearNo
                            graphRs.Fields("Month").Value = monthNo
                        Else
                            If EditRec(graphRs) = False Then Throw New Exception("Error ProdGrph " & errorMessage)
                        End If
                        ' Every column other than uid, part, month, year and area is summed
                        ' through Val. Blanks and nulls therefore count as 0. For example, a
                        ' source quantity of 5 merged into a target of 7 gives 12.
                        For i = 0 To graphRs.Fields.Count - 1
                            If LCase(graphRs.Fields(i).Name) <> "uid" And LCase(graphRs.Fields(i).Name) <> "part" And LCase(graphRs.Fields(i).Name) <> "month" And LCase(graphRs.Fields(i).Name) <> "year" And LCase(graphRs.Fields(i).Name) <> "area" Then graphRs.Fields(graphRs.Fields(i).Name).Value = Val(graphFromRs.Fields(graphRs.Fields(i).Name).Value & "") + Val(graphRs.Fields(i).Value & "")
                        Next
                        If UpdateRec(graphRs) = False Then Throw New Exception("Error ProdGrph " & errorMessage)
                        graphFromRs.MoveNext()
                    Loop
                End If
                graphFromRs.Close()
                graphRs.Close()
                ' Consignment data is merged only when Info.CsgnYN is true. Otherwise ProdCsgn and
                ' CsgnGrph rows for partFrom are removed only by the DELETEs further down.
                If csgnYN = True Then
                    csgnSql = "Select * from prodcsgn where Part = '" & sqlFrom & "'"
                    csgnFromRs = db.OpenRecordset(csgnSql)
                    csgnRs = db.OpenRecordset("Prodcsgn")
                    csgnRs.Index = "Part"
                    csgnPart = ""
                    area = ""
                    csgnPart = partFrom
                    If csgnFromRs.RecordCount > 0 Then
                        csgnFromRs.MoveFirst()
                        Do While Not csgnFromRs.EOF
                            csgnPart = Trim(csgnFromRs.Fields("Part").Value & "")
                            area = Trim(csgnFromRs.Fields("Area").Value & "")
                            ' A consignment row with a blank Area is not added to any target row,
                            ' but the DeleteRec below still removes it.
                            If area > "" Then
                                csgnRs.Seek("=", partTo, area)
                                If Not csgnRs.NoMatch Then
                                    If EditRec(csgnRs) = False Then Throw New Exception("Error-ProdCsgn Edit " & errorMessage)
                                Else
                                    If AddNewRec(csgnRs) = False Then Throw New Exception("Error-ProdCsgn Edit " & errorMessage)
                                    csgnRs.Fields("Part").Value = partTo
                                    csgnRs.Fields("Area").Value = area
                                End If
                                ' These thirteen quantity and value counters are summed per area.
                                ' AveCost is not summed here; it is overwritten for all of
                                ' partTo's ProdCsgn rows once the product's new average cost is
                                ' known.
                                csgnRs.Fields("InStkQty").Value = Val(csgnRs.Fields("InStkQty").Value & "") + Val(csgnFromRs.Fields("InStkQty").Value & "")
                                csgnRs.Fields("SalQtyMtd").Value = Val(csgnRs.Fields("SalQtyMtd").Value & "") + Val(csgnFromRs.Fields("SalQtyMtd").Value & "")
                                csgnRs.Fields("SalQtyYtd").Value = Val(csgnRs.Fields("SalQtyYtd").Value & "") + Val(csgnFromRs.Fields("SalQtyYtd").Value & "")
                                csgnRs.Fields("PurQtyMtd").Value = Val(csgnRs.Fields("PurQtyMtd").Value & "") + Val(csgnFromRs.Fields("PurQtyMtd").Value & "")
                                csgnRs.Fields("PurQtyYtd").Value = Val(csgnRs.Fields("PurQtyYtd").Value & "") + Val(csgnFromRs.Fields("PurQtyYtd").Value & "")
                                csgnRs.Fields("SalValMtd").Value = Val(csgnRs.Fields("SalValMtd").Value & "") + Val(csgnFromRs.Fields("SalValMtd").Value & "")
                                csgnRs.Fields("SalValYtd").Value = Val(csgnRs.Fields("SalValYtd").Value & "") + Val(csgnFromRs.Fields("SalValYtd").Value & "")
                                csgnRs.Fields("PurValMtd").Value = Val(csgnRs.Fields("PurValMtd").Value & "") + Val(csgnFromRs.Fields("PurValMtd").Value & "")
                                csgnRs.Fields("PurValYtd").Value = Val(csgnRs.Fields("PurValYtd").Value & "") + Val(csgnFromRs.Fields("PurValYtd").Value & "")
                                csgnRs.Fields("PftValMtd").Value = Val(csgnRs.Fields("PftValMtd").Value & "") + Val(csgnFromRs.Fields("PftValMtd").Value & "")
                                csgnRs.Fields("PftValYtd").Value = Val(csgnRs.Fields("PftValYtd").Value & "") + Val(csgnFromRs.Fields("PftValYtd").Value & "")
                                csgnRs.Fields("SuppOrdQty").Value = Val(csgnRs.Fields("SuppOrdQty").Value & "") + Val(csgnFromRs.Fields("SuppOrdQty").Value & "")
                                csgnRs.Fields("CustOrdQty").Value = Val(csgnRs.Fields("CustOrdQty").Value & "") + Val(csgnFromRs.Fields("CustOrdQty").Value & "")
                                If UpdateRec(csgnRs) = False Then Throw New Exception("Error-ProdCsgn Update " & errorMessage)
                            End If
                            ' Each source row is deleted once it has been merged, and the cursor
                            ' then moves on to the next row.
                            If DeleteRec(csgnFromRs) = False Then Throw New Exception("Error-ProdCsgn Delete " & errorMessage)
                            csgnFromRs.MoveNext()
                        Loop
                    End If
                    csgnFromRs.Close()
                    csgnRs.Close()
                    ' CsgnGrph is merged the same way as ProdGrph, except that Area is part of the
                    ' key. The Seek therefore passes part, area, year and month.
                    graphFromRs = db.OpenRecordset("Select * from CsgnGrph where Part ='" & sqlFrom & "'")
                    graphRs = db.OpenRecordset("CsgnGrph")
                    graphRs.Index = "Part"
                    If graphFromRs.RecordCount > 0 Then
                        graphFromRs.MoveFirst()
                        Do While Not graphFromRs.EOF
                            area = Trim(graphFromRs.Fields("Area").Value & "")
                            monthNo = CInt(Val(graphFromRs.Fields("Month").Value & ""))
                            yearNo = CInt(Val(graphFromRs.Fields("Year").Value & ""))
                            graphRs.Seek("=", partTo, area, yearNo, monthNo)
                            If graphRs.NoMatch Then
                                If AddNewRec(graphRs) = False Then Throw New Exception("Error ProdGrph " & errorMessage)
                                graphRs.Fields("Part").Value = partTo
                                graphRs.Fields("Area").Value = area
                                graphRs.Fields("Year").Value = yearNo
                                graphRs.Fields("Month").Value = monthNo
                            Else
                                If EditRec(graphRs) = False Then Throw New Exception("Error ProdGrph " & errorMessage)
                            End If
                            For j = 0 To graphRs.Fields.Count - 1
                                If LCase(graphRs.Fields(j).Name) <> "uid" And LCase(graphRs.Fields(j).Name) <> "part" And LCase(graphRs.Fields(j).Name) <> "month" And LCase(graphRs.Fields(j).Name) <> "year" And LCase(graphRs.Fields(j).Name) <> "area" Then graphRs.Fields(graphRs.Fields(j).Name).Value = Val(graphFromRs.Fields(graphRs.Fields(j).Name).Value & "") + Val(graphRs.Fields(j).Value & "")
                            Next
                            If UpdateRec(graphRs) = False Then Throw New Exception("Error ProdGrph " & errorMessage)
                            graphFromRs.MoveNext()
                        Loop
                    End If
                    graphFromRs.Close()
                    graphRs.Close()
                End If
                ' All source field values and names are copied into arrays first. The same cursor
                ' must then move to partTo, and its current row can hold only one record at a
                ' time.
                productRs.Seek("=", partFrom)
                ReDim fieldValues(productRs.Fields.Count)
                ReDim fieldNames(productRs.Fields.Count)
                fieldName = ""
                For k = 0 To productRs.Fields.Count - 1
                    fieldValues(k) = Trim(productRs.Fields(k).Value & "")
                    fieldNames(k) = productRs.Fields(k).Name
                Next
                ' The quantities and costs of both parts are captured before the merge loop,
                ' because that loop changes the target's InStkQty.
                fromInStkQty = Val(productRs.Fields("InStkQty").Value & "")
                fromAveCost = Val(productRs.Fields("AveCost").Value & "")
                productRs.Seek("=", partTo)
                If EditRec(productRs) = False Then Throw New Exception("Error Product Edit " & errorMessage)
                toInStkQty = Val(productRs.Fields("InStkQty").Value & "")
                toAveCost = Val(productRs.Fields("AveCost").Value & "")
                ' The loop walks fields by position, using names taken from the source row. Both
                ' rows come from the same recordset, so positions and names line up.
                For n = 0 To productRs.Fields.Count - 1
                    fieldName = fieldNames(n)
                    ' Fields with DAO type 5, 6 or 7 are numeric. If the name contains QTY or VAL,
                    ' the two values are added together. Otherwise the source value fills the
                    ' target only when the target is 0 and the source is positive.
                    If productRs.Fields(fieldName).Type = 5 Or productRs.Fields(fieldName).Type = 6 Or productRs.Fields(fieldName).Type = 7 Then
                        If InStr(UCase(fieldName), "QTY") + InStr(UCase(fieldName), "VAL") > 0 Then
                            productRs.Fields(fieldName).Value = Val(productRs.Fields(fieldName).Value & "") + Val(fieldValues(n) & "")
                        Else
                            If Val(fieldValues(n) & "") > 0 And Val(productRs.Fields(fieldName).Value & "") = 0 Then productRs.Fields(fieldName).Value = Val(fieldValues(n) & "")
                        End If
                    Else
                        ' For type 8 and type 10 fields, the source value is used only when the
                        ' target is blank. A non-blank target always wins.
                        If productRs.Fields(fieldName).Type = 8 Or productRs.Fields(fieldName).Type = 10 Then
                            If Trim(fieldValues(n) & "") > "" And Trim(productRs.Fields(fieldName).Value & "") = "" Then productRs.Fields(fieldName).Value = Trim(fieldValues(n) & "")
                        End If
                    End If
                Next
                newAveCost = 0
                ' The new cost is the quantity-weighted mean. For example, 10 units at 2 merged
                ' into 30 units at 4 gives (20 + 120) / 40 = 3.5. When the merged stock is zero or
                ' negative, the cost becomes 0 to avoid dividing by it.
                If Val(productRs.Fields("InStkQty").Value & "") > 0 Then newAveCost = (fromInStkQty * fromAveCost + toInStkQty * toAveCost) / Val(productRs.Fields("InStkQty").Value & "")
                productRs.Fields("AveCost").Value = newAveCost
                ' The surviving part is always left marked Active.
                productRs.Fields("Active").Value = True
                If UpdateRec(productRs) = False Then Throw New Exception("Error Product Update " & errorMessage)
                ' The source's history, statistics, Product and ProdCsgn rows are deleted now that
                ' their figures have been added to partTo. ProdLcn, ProdALT, Kit and CustPrce rows
                ' are not summed; they are repointed to partTo instead.
                sqlStr = "DELETE from ProdGrph WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "DELETE from CsgnGrph WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE ProdLcn Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "DELETE from CsgnStat WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "DELETE from ProdStat WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "DELETE from Product WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "DELETE from ProdCsgn WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE ProdALT Set SuppProd = '" & sqlTo & "' WHERE SuppProd = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE Kit Set KitPart = '" & sqlTo & "' WHERE KitPart = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE Kit Set KitCode = '" & sqlTo & "' WHERE KitCode = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                sqlStr = "UPDATE CustPrce Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                db.Execute(sqlStr)
                ' Str writes newAveCost with a period as the decimal separator whatever the
                ' locale, so the number can be placed straight into the SQL text.
                sqlStr = "UPDATE ProdCsgn Set AveCost = " & Str(newAveCost) & " WHERE Part = '" & sqlTo & "'"
                db.Execute(sqlStr)
                If AddNewRec(prodAltRs) = False Then Throw New Exception("Error ProdAlt Edit " & errorMessage)
                prodAltRs.Fields("SuppProd").Value = partTo
                prodAltRs.Fields("SuppPart").Value = partFrom
                prodAltRs.Fields("SuppBCode").Value = "Change:" & pbsDate.ToString("dd/MM/yy")
                If UpdateRec(prodAltRs) = False Then Throw New Exception("Error ProdAlt Update " & errorMessage)
                productRs.Close()
                prodAltRs.Close()
                ' Info.RecBatchNo is incremented and the new value is read back. Only the merge
                ' path stamps this batch number on its change transaction.
                infoRs = db.OpenRecordset("Info")
                If EditRec(infoRs) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                infoRs.Fields("recBatchNo").Value = Val(infoRs.Fields("RecBatchNo").Value & "") + 1
                batchNo = Val(infoRs.Fields("RecBatchNo").Value & "")
                If UpdateRec(infoRs) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                infoRs.Close()
                ' Stock transactions are moved to partTo before the change transaction is
                ' inserted. That way the new row is not caught by these UPDATEs.
                sqlStr = "UPDATE pbo.StkTrans Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                sqlStr = PBS.setDBOpenString(sqlStr, DBLocation)
                db.Execute(sqlStr)
                sqlStr = "UPDATE pbs.StkTrans Set Part = '" & sqlTo & "' WHERE Part = '" & sqlFrom & "'"
                sqlStr = PBS.setDBOpenString(sqlStr, DBLocation)
                db.Execute(sqlStr)
                If activated999 Then
                    sqlStr = "Insert into pbo.StkTrans (ID, Trntype, DueDate,Part,[Desc],BatchNo) Values "
                    sqlStr = sqlStr & "('STChange', 'ST',#" & pbsDate.ToString("dd/MMM/yyyy") & "#,'" & sqlTo & "','Change:" & sqlFrom & "'," & Trim(Str(batchNo)) & ")"
                Else
                    sqlStr = "Insert into pbs.StkTrans (ID, Trntype, DueDate,Part,[Desc],BatchNo) Values "
                    sqlStr = sqlStr & "('STChange', 'ST',#" & pbsDate.ToString("dd/MMM/yyyy") & "#,'" & sqlTo & "','Change:" & sqlFrom & "'," & Trim(Str(batchNo)) & ")"
                End If
                sqlStr = PBS.setDBOpenString(sqlStr, DBLocation)
                db.Execute(sqlStr)
            End If
            ' The posting counter is incremented on both paths. The new value is used only as the
            ' posting UID in the log line below.
            lastPostingUID = 0
            busInfoRs = db.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(busInfoRs)
            busInfoRs.Fields("LastPostingUID").Value = Val(busInfoRs.Fields("LastPostingUID").Value & "") + 1
            lastPostingUID = CDbl(busInfoRs.Fields("LastPostingUID").Value)
            UpdateRec(busInfoRs)
            busInfoRs.Close()
            db.Close()
            ' Each log line has a fixed layout: the timestamp, "FNX", the posting UID
            ' right-aligned in 10 characters, "FX" padded to 10, and then the call's parameters as
            ' a query string. Carriage returns and line feeds are stripped so each entry stays on
            ' one line.
            If Not processingPBSPostLog Then
                postingUID = RSet(Str(lastPostingUID), 10)
                postUser = LSet("FX", 10)
                postData = "f=changepartnumber&partfrom=" & partFrom & "&partto=" & partTo & "&mergeyn=" & mergeYN & "&dblocation=" & DBLocation
                logLine = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & postingUID & " " & postUser & " " & postData.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, logLine)
            End If
            result = "Success"
        Catch ex As Exception
            errMsg = ex.Message
            Try
                ' Closing the database is attempted but its own failure is ignored, so that the
                ' original error is the one logged and returned.
                If db IsNot Nothing Then db.Close()
            Catch
            End Try
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The "!" prefix matches the early-exit messages, so callers can use one test for
            ' every failure.
            result = "!" & ex.Message
        End Try
        Return result
    End Function

End Class
