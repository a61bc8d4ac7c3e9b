' Deletes a product, customer or supplier from the pbs.mdb Access database through DAO, but
' refuses when the record is missing, still holds quantities or balances, has open orders, or has
' transactions dated within the 24 months before PbsDate. All three methods clean up dbLocation
' the same way, open the database, and read PbsDate and Activated999. They then seek the record by
' its index, run the checks in order, and delete. After a delete they increment
' BusInfo.LastPostingUID and, unless processingPBSPostLog is set, append an "FNX" line to the post
' log. Failures, including failed checks, are thrown, caught, logged and returned as "!" plus the
' message.
Imports Microsoft.Office.Interop.Access.Dao
Partial Public Class JalneRio

    Friend Function deleteProduct(ByVal dbLocation As String, ByVal part As String) As String
        Dim pbsDB As Database = Nothing
        Try
            Dim dbName As String = ""
            ' A bare "." means the application's base directory.
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A leading "./" is swapped for the base directory. Mid from position 3 drops those
            ' two characters, so "./data/x" becomes BaseDirectory & "data\x".
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            ' A non-empty location with no backslash is read as a dotted path. "pbsvb" has no dot,
            ' so it becomes "\pbsvb". "c:.pbsvb" becomes "c:\pbsvb" because every "." turns into
            ' "\".
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            ' The trailing backslash is needed because the file name is appended directly. The log
            ' line later records this cleaned-up form of the location.
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            pbsDB = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' Both values come from the first row of this joined query. Activated999 later chooses
            ' between the PBO and PBS transaction tables.
            Dim Q As Recordset = pbsDB.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
            Dim Activated999 As Boolean = Q.Fields("Activated999").Value
            Dim PbsDate As Date = Q.Fields("PbsDate").Value
            Q.Close()
            Dim qP As Recordset = pbsDB.OpenRecordset("Product")
            ' Seek only works on this table-type recordset once Index names an existing index. qP
            ' stays positioned on the found row until DeleteRec.
            qP.Index = "Part"
            qP.Seek("=", part)
            ' Each refusal closes what it opened before throwing, and the Catch turns the thrown
            ' message into the "!" result.
            If qP.NoMatch Then
                qP.Close() : pbsDB.Close()
                Throw New Exception("Product:" & part & "  not found..")
            End If
            ' Appending "" turns a Null field into "", which Val reads as 0. So empty quantities
            ' do not block the delete, but any nonzero value does, including a negative one.
            If Val(qP.Fields("InStkQty").Value & "") <> 0 _
                Or Val(qP.Fields("CustOrdQty").Value & "") <> 0 _
                Or Val(qP.Fields("SuppOrdQty").Value & "") <> 0 _
                Or Val(qP.Fields("BkOrdQty").Value & "") <> 0 Then
                qP.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete a product with stock on hand or active orders...")
            End If
            ' Single quotes are doubled so that a part such as O'Neil stays inside the SQL
            ' literal. Seek and the log line still use the raw part.
            Dim sqlPart As String = Replace(part, "'", "''")
            ' Open orders are stktrans rows with a nonzero ord of type CO, BO or SO. This query
            ' always reads pbo, whatever Activated999 is.
            Dim sql As String = "Select * from pbo.stktrans where Part ='" & sqlPart & "' and ord <>0 and (trntype = 'CO' or trntype = 'BO' or trntype ='SO')"
            sql = setDBOpenString(sql, dbLocation)
            Dim rst As Recordset = pbsDB.OpenRecordset(sql)
            ' Only whether any row exists matters, so a count greater than zero is enough.
            If rst.RecordCount > 0 Then
                rst.Close() : qP.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete a product with active orders...")
            End If
            rst.Close()
            ' The cutoff is 24 months before PbsDate, with the day then forced to 01. For example,
            ' 15 Mar 2024 gives "15/Mar/2022", which becomes "01/Mar/2022", so the window always
            ' starts on the first of a month.
            Dim StartDate As String = Format(DateAdd(DateInterval.Month, -24, PbsDate), "dd/MMM/yyyy")
            ' The Mid statement overwrites the first two characters of StartDate in place. It
            ' relies on the "dd" day always being two digits.
            Mid(StartDate, 1, 2) = "01"
            If Activated999 Then
                ' Only rows with ord > 0 and a due date on or after the cutoff block the delete.
                sql = "Select * from PBO.stktrans where Part ='" & sqlPart & "' and duedate >= #" & StartDate & "# and ord > 0"
            Else
                sql = "Select * from PBS.stktrans where Part ='" & sqlPart & "' and duedate >= #" & StartDate & "# and ord > 0"
            End If
            sql = setDBOpenString(sql, dbLocation)
            rst = pbsDB.OpenRecordset(sql)
            If rst.RecordCount > 0 Then
                rst.Close() : qP.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete Product as there are active transactions for this part within past 24 months.")
            End If
            rst.Close()
            ' Rows in the dependent tables are removed before the product row itself. ProdAlt is
            ' matched on SuppProd, not Part.
            pbsDB.Execute("Delete * from Prodstat where Part = '" & sqlPart & "'")
            pbsDB.Execute("Delete * from ProdLcn where Part = '" & sqlPart & "'")
            pbsDB.Execute("Delete * from ProdCsgn where Part = '" & sqlPart & "'")
            pbsDB.Execute("Delete * from ProdPict where Part = '" & sqlPart & "'")
            pbsDB.Execute("Delete * from ProdAlt where SuppProd = '" & sqlPart & "'")
            ' DeleteRec acts on the current row of qP, which is still the row found by Seek.
            DeleteRec(qP)
            qP.Close()
            Dim PBSuid As Double = 0
            ' LastPostingUID is bumped even though nothing is posted to the ledger. A Null value
            ' reads as 0, so the first delete gets 1, and 41 becomes 42. The new value is the UID
            ' written to the log.
            Dim qB As Recordset = pbsDB.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(qB)
            qB.Fields("LastPostingUID").Value = Val(qB.Fields("LastPostingUID").Value & "") + 1
            PBSuid = qB.Fields("LastPostingUID").Value
            UpdateRec(qB)
            qB.Close()
            ' The database is closed before the log is written, so a logging failure cannot leave
            ' it open.
            pbsDB.Close()
            ' While processingPBSPostLog is set, no new log line is written. The delete itself
            ' still happens.
            If Not processingPBSPostLog Then
                ' Str gives positive numbers a leading space, and RSet right-aligns the result in
                ' 10 characters, so 42 becomes " 42" padded with spaces on the left. LSet pads
                ' "FX" with 8 trailing spaces.
                Dim pUID As String = RSet(Str(PBSuid), 10)
                Dim pFnName As String = LSet("FX", 10)
                ' The payload holds the cleaned-up dbLocation and the raw part, not the
                ' quote-doubled one.
                Dim pJSON As String = "f=deleteproduct&dblocation=" & dbLocation & "&part=" & part
                ' CR and LF are removed so that each delete takes exactly one log line.
                Dim updString As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & pUID & " " & pFnName & " " & pJSON.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, updString)
            End If
            Return "Success"
        Catch EX As Exception
            ' pbsDB can still be Nothing here if OpenDatabase failed, or it may already have been
            ' closed by a refusal branch.
            closeDB(pbsDB)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, EX.Message)
            Return "!" & EX.Message
        End Try

    End Function


    ''' <summary>
    ''' This follows the same path as deleteProduct, keyed on CustCode. It deletes only the Customer
    ''' row and touches no dependent tables.
    ''' </summary>
    Friend Function deleteCustomer(ByVal dbLocation As String, ByVal custcode As String) As String
        Dim pbsDB As Database = Nothing
        Try

            Dim Activated999 As Boolean
            Dim PbsDate As Date
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            pbsDB = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim Q As Recordset = pbsDB.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
            Activated999 = Q.Fields("Activated999").Value
            PbsDate = Q.Fields("PbsDate").Value
            Q.Close()
            Dim Qc As Recordset = pbsDB.OpenRecordset("Customer")
            Qc.Index = "CustCode"
            Qc.Seek("=", custcode)
            If Qc.NoMatch Then
                Qc.Close() : pbsDB.Close()
                Throw New Exception("Customer:" & custcode & "  not found..")
            End If
            ' A customer with a nonzero Total, SalValYtd or RecYtd is refused. Null values count
            ' as 0.
            If Val(Qc.Fields("Total").Value & "") <> 0 Or Val(Qc.Fields("SalValYtd").Value & "") <> 0 Or Val(Qc.Fields("RecYtd").Value & "") <> 0 Then
                Qc.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete a customer with a balance or active statistics ...")
            End If
            Dim sqlCustCode As String = Replace(custcode, "'", "''")
            ' Open customer orders are found through the reference column, for types CO, BO and QT
            ' with a nonzero ord.
            Dim sql As String = "Select * from pbo.stktrans where reference ='" & sqlCustCode & "' and ord <>0 and (trntype = 'CO' or trntype = 'BO' or trntype ='QT')"
            sql = setDBOpenString(sql, dbLocation)
            Dim rElder As Recordset = pbsDB.OpenRecordset(sql)
            If rElder.RecordCount > 0 Then
                rElder.Close() : Qc.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete a customer with active orders...")
            End If
            rElder.Close()
            Dim StartDate As String = Format(DateAdd(DateInterval.Month, -24, PbsDate), "dd/MMM/yyyy")
            Mid(StartDate, 1, 2) = "01"
            If Activated999 Then
                ' Recent activity means pbstrans rows of type IE, CR or TI on or after the cutoff.
                ' Unlike the product check, there is no condition on ord.
                sql = "Select * from PBO.pbstrans where Custcode ='" & sqlCustCode & "' and duedate >= #" & StartDate & "# and (trntype = 'IE' or trntype ='CR' or trntype = 'TI')"
            Else
                sql = "Select * from PBS.pbstrans where Custcode ='" & sqlCustCode & "' and duedate >= #" & StartDate & "# and (trntype = 'IE' or trntype ='CR' or trntype = 'TI')"
            End If
            sql = setDBOpenString(sql, dbLocation)
            Dim rsC As Recordset = pbsDB.OpenRecordset(sql)
            If rsC.RecordCount > 0 Then
                rsC.Close() : Qc.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete Customer as there are active transactions within past 24 months.")
            End If
            rsC.Close()
            ' Qc is still on the row found by Seek, so this deletes that customer.
            DeleteRec(Qc)
            Qc.Close()
            Dim PBSuid As Double = 0
            Dim qB As Recordset = pbsDB.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(qB)
            qB.Fields("LastPostingUID").Value = Val(qB.Fields("LastPostingUID").Value & "") + 1
            PBSuid = qB.Fields("LastPostingUID").Value
            UpdateRec(qB)
            qB.Close()
            pbsDB.Close()
            If Not processingPBSPostLog Then
                Dim pUID As String = RSet(Str(PBSuid), 10)
                Dim pFnName As String = LSet("FX", 10)
                Dim pJSON As String = "f=deletecustomer&dblocation=" & dbLocation & "&custcode=" & custcode
                Dim updString As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & pUID & " " & pFnName & " " & pJSON.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, updString)
            End If
            Return "Success"
        Catch EX As Exception
            closeDB(pbsDB)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, EX.Message)
            Return "!" & EX.Message
        End Try

    End Function

    ''' <summary>
    ''' This follows the same path as deleteCustomer, keyed on SuppCode, and deletes only the
    ''' Supplier row.
    ''' </summary>
    Friend Function deleteSupplier(ByVal dbLocation As String, ByVal suppcode As String) As String
        Dim pbsDB As Database = Nothing
        Try
            Dim Activated999 As Boolean
            Dim PbsDate As Date
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            pbsDB = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim Q As Recordset = pbsDB.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
            Activated999 = Q.Fields("Activated999").Value
            PbsDate = Q.Fields("PbsDate").Value
            Q.Close()
            Dim qs As Recordset = pbsDB.OpenRecordset("Supplier")
            qs.Index = "SuppCode"
            qs.Seek("=", suppcode)
            If qs.NoMatch Then
                qs.Close() : pbsDB.Close()
                Throw New Exception("Supplier:" & suppcode & "  not found..")
            End If
            ' A supplier with a nonzero Total or PurValYtd is refused. Null values count as 0.
            If Val(qs.Fields("Total").Value & "") <> 0 Or Val(qs.Fields("PurValYtd").Value & "") <> 0 Then
                qs.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete a supplier with a balance or active statistics ...")
            End If
            Dim sqlSuppCode As String = Replace(suppcode, "'", "''")
            ' Open supplier orders are stktrans rows of type SO, matched on reference, with a
            ' nonzero ord.
            Dim sql As String = "Select * from pbo.stktrans where reference ='" & sqlSuppCode & "' and ord <>0 and (trntype = 'SO')"
            sql = setDBOpenString(sql, dbLocation)
            Dim rSupp As Recordset = pbsDB.OpenRecordset(sql)
            If rSupp.RecordCount > 0 Then
                rSupp.Close() : qs.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete a supplier with active orders...")
            End If
            rSupp.Close()
            Dim StartDate As String = Format(DateAdd(DateInterval.Month, -24, PbsDate), "dd/MMM/yyyy")
            Mid(StartDate, 1, 2) = "01"
            If Activated999 Then
                ' Recent activity means pbstrans rows of type GI or SP for this SuppCode on or
                ' after the cutoff.
                sql = "Select * from PBO.pbstrans where SuppCode ='" & sqlSuppCode & "' and duedate >= #" & StartDate & "# and (trntype = 'GI' or trntype ='SP')"
            Else
                sql = "Select * from PBS.pbstrans where SuppCode ='" & sqlSuppCode & "' and duedate >= #" & StartDate & "# and (trntype = 'GI' or trntype ='SP')"
            End If
            sql = setDBOpenString(sql, dbLocation)
            Dim rsC As Recordset = pbsDB.OpenRecordset(sql)
            If rsC.RecordCount > 0 Then
                rsC.Close() : qs.Close() : pbsDB.Close()
                Throw New Exception("Cannot delete Supplier as there are active transactions within past 24 months.")
            End If
            rsC.Close()
            DeleteRec(qs)
            qs.Close()
            Dim PBSuid As Double = 0
            Dim qB As Recordset = pbsDB.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(qB)
            qB.Fields("LastPostingUID").Value = Val(qB.Fields("LastPostingUID").Value & "") + 1
            PBSuid = qB.Fields("LastPostingUID").Value
            UpdateRec(qB)
            qB.Close()
            pbsDB.Close()
            If Not processingPBSPostLog Then
                Dim pUID As String = RSet(Str(PBSuid), 10)
                Dim pFnName As String = LSet("FX", 10)
                ' The log payload names deletesupplier with the raw suppcode, alongside the
                ' cleaned-up location.
                Dim pJSON As String = "f=deletesupplier&dblocation=" & dbLocation & "&suppcode=" & suppcode
                Dim updString As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & pUID & " " & pFnName & " " & pJSON.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, updString)
            End If
            Return "Success"
        Catch EX As Exception
            closeDB(pbsDB)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, EX.Message)
            Return "!" & EX.Message
        End Try

    End Function

End Class
