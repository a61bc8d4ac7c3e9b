' Resets stock counts for a stocktake and supplies path and schema helpers. initialiseStocktake
' opens pbs.mdb and pbo.mdb and selects products, optionally for one warehouse area and filter
' fields taken from the encoded dxGenerate string. For each product it copies the in-stock
' quantity into Count and NewCount, optionally writes an ST transaction that zeroes the stock, and
' for an area rebuilds the product total from its area rows. It then advances the batch number and
' LastPostingUID and, unless processingPBSPostLog is set, appends a line recording the call to the
' post log. getLocation normalises a location argument, and getTableNames and getIndexNames list
' names as comma-separated strings.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Int32

Partial Public Class JalneRio

#Region "globalVariables"
#End Region

#Region "utilityFunctions"
    ''' <summary>
    ''' Returns "Success" or "!" plus the error message, and the read-lock check runs before
    ''' anything is opened. Stock transactions go to the Stktrans table in pbs.mdb unless
    ''' BusInfo.Activated999 is true, in which case the one in pbo.mdb is used.
    ''' </summary>
    Friend Function initialiseStocktake(ByVal dbLocation As String, ByVal WHArea As String, ByVal dxGenerate As String, ByVal zeroStock As Boolean, Optional ByVal enteredby As String = "") As String
        dbLocation = getLocation(dbLocation)
        Dim trn As Boolean
        Dim numField As Double
        Dim sParams() As String
        Dim rsCsgnArea As Microsoft.Office.Interop.Access.Dao.Recordset 'incase of bulk bins
        Dim rsCount As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsPBSInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsbusInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsStkTrans As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsCsgn As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim dbPBO As Microsoft.Office.Interop.Access.Dao.Database
        Dim sql As String
        Dim swe, we, awe As String
        Dim existStatus As String = getLockStatus(dbLocation, "READ", "")
        If Mid(existStatus, 1, 1) = "!" Then
            Return existStatus
        End If

        ' The dx separators "~~", "~_" and "~|" are mapped to the characters with codes 149, 151
        ' and 155 before the string is split into records on the "~|" mapping; "~~" is replaced
        ' first so that "~~_" is not read as "~" followed by "~_".
        swe = Chr(149)
        awe = Chr(151)
        we = Chr(155)
        dxGenerate = dxGenerate.Replace("~~", swe)
        dxGenerate = dxGenerate.Replace("~_", awe)
        dxGenerate = dxGenerate.Replace("~|", we)
        ' The filters PrefSupp, GrpCode, SubGroup, Location and ActiveOnly are read with PBS.getO
        ' from the record at index 1 of sParams; a blank value adds no condition.
        sParams = dxGenerate.Split(we)
        ' Both databases and every table recordset are opened before the Try, so an error here
        ' reaches the caller as an exception rather than as a "!" string.
        dbPBO = DBEngine.OpenDatabase(dbLocation + "\pbs.mdb", False, False, ";pwd=" & dbPwd)
        db = DBEngine.OpenDatabase(dbLocation & "\pbo.mdb", False, False, ";pwd=" & dbPwd)
        ' Product and ProdCsgn are opened as table recordsets on their Part index, so Seek can
        ' find a product, or in ProdCsgn a product and area pair, directly.
        rsCount = dbPBO.OpenRecordset("Product")
        rsCount.Index = "Part"
        rsCsgn = dbPBO.OpenRecordset("ProdCsgn")
        rsCsgn.Index = "Part"
        rsCsgnArea = dbPBO.OpenRecordset("CsgnArea")
        rsCsgnArea.Index = "Area"
        rsInfo = dbPBO.OpenRecordset("Info")
        rsPBSInfo = dbPBO.OpenRecordset("PBSInfo")
        rsbusInfo = dbPBO.OpenRecordset("BusInfo")
        trn = rsbusInfo.Fields("Activated999").Value
        If Not trn Then
            rsStkTrans = dbPBO.OpenRecordset("Stktrans")
        Else
            rsStkTrans = db.OpenRecordset("Stktrans")
        End If
        Try
            sql = ""
            ' With an area, the query joins that area's ProdCsgn rows so InstkQty is the area's
            ' quantity; without one it reads the Product totals.
            If WHArea > "" Then
                sql = "Select Product.Part,Product.Descr,Product.AveCost,ProdCsgn.InstkQty,ProdCsgn.Count,ProdCsgn.newCount from ProdCsgn "
                sql += " inner join Product on (Product.Part=ProdCsgn.Part and ProdCsgn.Area = '" & Replace(WHArea, "'", "''") & "')"
            Else
                sql = "Select Product.Part,Product.Descr,Product.InstkQty,Product.AveCost,Product.Count,Product.newCount from Product "
            End If
            ' Only part codes that sort after "." are included, and rows come back in part order.
            sql += " where product.part > '.' "
            If Trim(PBS.getO(sParams, 1, "PrefSupp")) > "" Then
                sql += " and Product.PrefSupp = '" & Replace(Trim(PBS.getO(sParams, 1, "PrefSupp")), "'", "''") & "'"
            End If
            If Trim(PBS.getO(sParams, 1, "GrpCode")) > "" Then
                sql += " and Product.GrpCode = '" & Replace(Trim(PBS.getO(sParams, 1, "GrpCode")), "'", "''") & "'"
            End If
            If Trim(PBS.getO(sParams, 1, "SubGroup")) > "" Then
                sql += " and Product.SubGroup = '" & Replace(Trim(PBS.getO(sParams, 1, "SubGroup")), "'", "''") & "'"
            End If
            If Trim(PBS.getO(sParams, 1, "Location")) > "" Then
                sql += " and Product.Location = '" & Replace(Trim(PBS.getO(sParams, 1, "Location")), "'", "''") & "'"
            End If

            If PBS.fnTrue(PBS.getO(sParams, 1, "ActiveOnly")) Then
                sql += " and Product.active = true  "
            End If
            sql += " Order by Product.Part"
            rs = dbPBO.OpenRecordset(sql)
            ' Every ST transaction in this run shares one batch number, RecBatchNo + 1; Info
            ' itself is advanced afterwards only if at least one transaction was written.
            numField = Val(rsInfo.Fields("RecBatchNo").Value & "") + 1
            Dim dDate As Date
            dDate = rsInfo.Fields("PbsDate").Value
            Dim xF As String
            xF = ""
            Dim suppStock As Double
            suppStock = 0
            Dim rVal As Double
            rVal = 0

            Dim ctr As Integer
            ctr = 0
            While Not rs.EOF
                xF = Trim(rs.Fields("Part").Value & "")
                'changes to count
                rsCount.Seek("=", xF)
                If Not rsCount.NoMatch Then
                    ' suppStock holds the product's total in-stock quantity, which later becomes
                    ' the balance written on the transaction.
                    suppStock = Val(rsCount.Fields("InStkQty").Value & "")
                    ' Count snapshots the pre-stocktake quantity, in Product when no area is given
                    ' and in the area's ProdCsgn row otherwise.
                    If WHArea = "" Then
                        EditRec(rsCount)
                        rsCount.Fields("Count").Value = Val(rsCount.Fields("Instkqty").Value & "")
                        UpdateRec(rsCount)
                    Else
                        rsCsgn.Seek("=", xF, WHArea)
                        If Not rsCsgn.NoMatch Then
                            EditRec(rsCsgn)
                            rsCsgn.Fields("Count").Value = Val(rsCsgn.Fields("Instkqty").Value & "")
                            UpdateRec(rsCsgn)
                        End If
                    End If
                    ' With zeroStock, each non-zero quantity gets a negating ST transaction, after
                    ' which the quantity and value are set to 0. Example: an area quantity of 5 at
                    ' AveCost 2 with a product total of 12 writes Supp -5, Nett -10 and Instkqty
                    ' 12 - 5 = 7.
                    If zeroStock Then
                        If Val(rs.Fields("InstkQty").Value & "") <> 0 Then
                            rVal = Val(rs.Fields("InstkQty").Value & "")
                            ctr += 1
                            AddNewRec(rsStkTrans)
                            ' The ID is "ST" followed by the new record's UID, cut to the size of
                            ' the field.
                            rsStkTrans.Fields("ID").Value = Left("ST" & Trim(rsStkTrans.Fields("UID").Value & ""), rsStkTrans.Fields("ID").Size)
                            rsStkTrans.Fields("Part").Value = rs.Fields("Part").Value & ""
                            If WHArea > "" Then rsStkTrans.Fields("FromArea").Value = WHArea
                            If Trim(rs.Fields("Descr").Value & "") > "" Then rsStkTrans.Fields("Desc").Value = Left(rs.Fields("Descr").Value & "", rsStkTrans.Fields("Desc").Size)
                            If WHArea > "" Then rsStkTrans.Fields("OrderNo").Value = Left(WHArea, 10)
                            rsStkTrans.Fields("Reference").Value = "STOCKTAKE"
                            ' When GLSalesYN is set, the reference becomes "STOCKTAKE+" and the
                            ' row is marked with GLStatus "PBS".
                            If rsPBSInfo.Fields("GLSalesYN").Value = True Then
                                rsStkTrans.Fields("Reference").Value = "STOCKTAKE+"
                                rsStkTrans.Fields("GLStatus").Value = "PBS"
                            End If
                            rsStkTrans.Fields("BatchNo").Value = numField
                            rsStkTrans.Fields("Supp").Value = rVal * -1
                            rsStkTrans.Fields("Price").Value = Val(rs.Fields("AveCost").Value & "")
                            rsStkTrans.Fields("Nett").Value = rsStkTrans.Fields("Supp").Value * Val(rs.Fields("AveCost").Value & "")
                            rsStkTrans.Fields("TrnType").Value = "ST"
                            rsStkTrans.Fields("PartsLabour").Value = "P"
                            rsStkTrans.Fields("DueDate").Value = dDate
                            rsStkTrans.Fields("RefNote").Value = "INITIALISE"
                            rsStkTrans.Fields("EnteredFrom").Value = "ST"
                            If WHArea > "" Then rsStkTrans.Fields("WHQty").Value = 0
                            rsStkTrans.Fields("Instkqty").Value = suppStock - rVal

                            If enteredby > "" Then
                                rsStkTrans.Fields("SalesMan").Value = Left(enteredby, rsStkTrans.Fields("SalesMan").Size)
                            End If
                            UpdateRec(rsStkTrans)
                        End If
                        If WHArea = "" Then
                            rsCount.Seek("=", xF)
                            If Not rsCount.NoMatch Then
                                EditRec(rsCount)
                                rsCount.Fields("InStkQty").Value = 0
                                rsCount.Fields("InStkVal").Value = 0
                                UpdateRec(rsCount)
                            End If
                        Else
                            rsCsgn.Seek("=", xF, WHArea)
                            If Not rsCsgn.NoMatch Then
                                EditRec(rsCsgn)
                                rsCsgn.Fields("InStkQty").Value = 0
                                rsCsgn.Fields("InStkVal").Value = 0
                                UpdateRec(rsCsgn)
                            End If
                        End If
                    End If
                    ' NewCount is read from InStkQty after any zeroing, so it is 0 with zeroStock
                    ' and otherwise equals Count.
                    If WHArea = "" Then
                        rsCount.Seek("=", xF)
                        If Not rsCount.NoMatch Then
                            EditRec(rsCount)
                            rsCount.Fields("NewCount").Value = Val(rsCount.Fields("Instkqty").Value & "")
                            UpdateRec(rsCount)
                        End If
                    Else
                        rsCsgn.Seek("=", xF, WHArea)
                        If Not rsCsgn.NoMatch Then
                            EditRec(rsCsgn)
                            rsCsgn.Fields("NewCount").Value = Val(rsCsgn.Fields("Instkqty").Value & "")
                            UpdateRec(rsCsgn)
                        End If
                    End If

                    ' For an area, the product total is rebuilt from all of that product's
                    ' ProdCsgn rows, skipping bulk-bin areas whose name contains "#" and areas
                    ' that are flagged Exclude or missing from CsgnArea. InStkVal is then
                    ' recalculated at AveCost. Example: rows for a just-zeroed area at 0, another
                    ' at 3 and a "#" area at 4 give InStkQty 3.
                    If WHArea > "" Then
                        suppStock = 0
                        ' Seeking ">=" with the part and Null lands on the first index entry for
                        ' this part; the loop stops at the first row that belongs to another part
                        ' or at EOF.
                        rsCsgn.Seek(">=", xF, DBNull.Value)
                        If Not rsCsgn.NoMatch Then
                            While Trim(rsCsgn.Fields("Part").Value & "") = Trim(xF)
                                If InStr(rsCsgn.Fields("Area").Value, "#") = 0 Then '  Not Bulk Bins
                                    rsCsgnArea.Seek("=", rsCsgn.Fields("Area").Value)
                                    If Not rsCsgnArea.NoMatch Then
                                        If rsCsgnArea.Fields("Exclude").Value = False Then
                                            suppStock = suppStock + Val(rsCsgn.Fields("InStkQty").Value & "")
                                        End If
                                    End If
                                End If
                                rsCsgn.MoveNext()
                                If rsCsgn.EOF Then Exit While
                            End While
                        End If

                        rsCount.Seek("=", xF)
                        If Not rsCount.NoMatch Then
                            EditRec(rsCount)
                            rsCount.Fields("InStkQty").Value = suppStock
                            rsCount.Fields("InStkVal").Value = suppStock * Val(rsCount.Fields("AveCost").Value & "")
                            UpdateRec(rsCount)
                        End If
                    End If
                End If

                rs.MoveNext()
            End While
            ' RecBatchNo advances only when transactions were written, so a run that writes none
            ' leaves the next batch number unchanged.
            If ctr > 0 Then
                If EditRec(rsInfo) = False Then
                    Throw New Exception("Error EditRec Info - " & errorMessage)
                End If
                rsInfo.Fields("recBatchNo").Value = Val(rsInfo.Fields("RecBatchNo").Value & "") + 1
                If UpdateRec(rsInfo) = False Then
                    Throw New Exception("Error UpdateRec Info - " & errorMessage)
                End If
            End If
            closeRS(rsCount)
            closeRS(rs)
            closeRS(rsCsgn)
            closeRS(rsCsgnArea)
            closeRS(rsInfo)
            closeRS(rsPBSInfo)
            closeRS(rsbusInfo)
            closeRS(rsStkTrans)
            ' pbo.mdb is closed here, but pbs.mdb stays open to increment LastPostingUID, which
            ' numbers the post-log entry.
            closeDB(db)
            Dim LastPostingUID As Double
            LastPostingUID = 0
            Dim sUID As String
            rsbusInfo = dbPBO.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rsbusInfo)
            rsbusInfo.Fields("LastPostingUID").Value = Val(rsbusInfo.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rsbusInfo.Fields("LastPostingUID").Value
            UpdateRec(rsbusInfo)
            rsbusInfo.Close()
            dbPBO.Close()
            ' The log line holds the time, "FNX", the UID right-aligned in 10 characters, "FX"
            ' padded to 10, and the call's parameters as a query string with line breaks removed;
            ' dxGenerate is logged with its separators already converted.
            If Not processingPBSPostLog Then
                Dim sPostLog As String
                Dim LRef As String
                sUID = RSet(Str(LastPostingUID), 10)
                LRef = LSet("FX", 10)
                Dim RestOfCmnd As String
                RestOfCmnd = "f=initialisestocktake&dblocation=" + dbLocation + "&wharea=" + WHArea + "&dxgenerate=" + dxGenerate + "&zerostock=" & zeroStock & "&enteredby=" + enteredby
                sPostLog = Now.ToString("dd/MM/yyyy HH:mm") + " FNX " & sUID + " " + LRef + " " + RestOfCmnd.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, sPostLog)
            End If
            Return "Success"
        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, e.Message)
            closeRS(rs)
            closeRS(rsCount)
            closeRS(rsCsgn)
            closeRS(rsCsgnArea)
            closeRS(rsInfo)
            closeRS(rsPBSInfo)
            closeRS(rsbusInfo)
            closeRS(rsStkTrans)
            closeDB(db)
            closeDB(dbPBO)
            Return "!" & e.Message
        End Try

    End Function

    ''' <summary>
    ''' Normalises a location. "." and "./sub" resolve under the base directory; a name with no
    ''' backslash has its dots turned into backslashes, with a leading "\" when it has no dot; an
    ''' empty value becomes c:\pbsvb; a trailing "\" is added unless the value contains "sql".
    ''' Examples: "./data/x" becomes base + "data\x\", "a.b" becomes "a\b\" and "abc" becomes
    ''' "\abc\".
    ''' </summary>
    Private Function getLocation(ByVal dblocation As String) As String
        If dblocation = "." Then dblocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dblocation, 2) = "./" Then
            dblocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dblocation, 3, Len(dblocation) - 2)
            dblocation = dblocation.Replace("/", "\")
        End If
        If dblocation > "" And InStr(dblocation, "\") = 0 Then
            If InStr(dblocation, ".") = 0 Then
                dblocation = "\" & dblocation
            End If
            dblocation = dblocation.Replace(".", "\")
        End If
        If dblocation = "" Then dblocation = "c:\pbsvb"
        If Right(dblocation, 1) <> "\" And InStr(LCase(dblocation), "sql") = 0 Then
            dblocation = dblocation & "\"
        End If
        Return dblocation
    End Function

    ''' <summary>
    ''' Joins every table name with commas, skipping any whose name contains "~tmp"; other tables,
    ''' including system tables, are not filtered, and a failure returns "!" plus the message.
    ''' </summary>
    Friend Function getTableNames(ByVal dbLocation As String, ByVal db As String) As String
        Try
            Dim xdb As Microsoft.Office.Interop.Access.Dao.Database
            xdb = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            Dim sCnt As Integer
            sCnt = xdb.TableDefs.Count
            Dim s As String
            Dim tableName As String
            s = ""
            tableName = ""
            For t As Integer = 0 To sCnt - 1
                tableName = xdb.TableDefs(t).Name
                If InStr(LCase(tableName), "~tmp") = 0 Then
                    If s > "" Then s = s & ","
                    s = s & tableName
                End If
            Next
            xdb.Close()
            Return s
        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, e.Message)
            Return ("!" & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gives the same comma-separated form for the indexes of one table; an unknown table name
    ''' raises an error, and the database is closed before "!" plus the message is returned.
    ''' </summary>
    Friend Function getIndexNames(ByVal dbLocation As String, ByVal db As String, ByVal tableName As String) As String
        Dim xdb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            xdb = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            Dim sCnt As Integer
            sCnt = xdb.TableDefs(tableName).Indexes.Count
            Dim s As String
            s = ""
            For t As Integer = 0 To sCnt - 1
                If s > "" Then s = s & ","
                s = s & xdb.TableDefs(tableName).Indexes(t).Name
            Next
            xdb.Close()
            Return s
        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, e.Message)
            closeDB(xdb)
            Return ("!" & e.Message)
        End Try
    End Function
#End Region
End Class
