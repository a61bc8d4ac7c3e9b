' GLReBuild rebuilds the monthly account totals in GLGrph from the posted rows in GLTrn for a date
' or month range, then calls UpdateGLBalance to recompute balances. With RePostTrading it first
' undoes posting: it resets GLStatus on Pbstrans and Stktrans, deletes the matching GLTrn rows,
' and drops and recreates indexes around these bulk statements. Next it zeroes the GLGrph rows for
' the affected months. It then walks GLTrn in date order, seeking GLedger, GLType and GLGrph rows
' to add journal and cash amounts. DateLiteral builds Access date literals, and ExecQuietly
' restores indexes on the failure path.
Option Explicit On
Imports PeachDataServerSQL
Imports Microsoft.Office.Interop

Namespace Global.GalleVan
Partial Friend Class UpdateGL
    ''' <summary>
    ''' Read from BusInfo on each run; when True, the Pbstrans and Stktrans statements run against
    ''' PBO.Mdb instead of PBS.Mdb.
    ''' </summary>
    Dim Activated999 As Boolean
    Dim DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine
    ''' <summary>
    ''' The recordsets are fields rather than locals so the Catch block can close whichever ones are
    ''' still open.
    ''' </summary>
    Dim Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLTrnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLTypeSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Appended as ";pwd=" to the connect string of both databases.
    ''' </summary>
    Dim dbPwd As String
    ''' <summary>
    ''' Returns "Success", or "!" followed by the error message after logging it; the date strings
    ''' must parse with CDate and contain no "#".
    ''' </summary>
    Friend Function GLReBuild(ByVal DBLocation As String, ByVal GLFromDate As String, Optional ByVal RePostTrading As Boolean = False, Optional ByVal GLToDate As String = "", Optional ByVal SalesOnly As Boolean = False) As String

        Dim I As Integer
        Dim DB As Microsoft.Office.Interop.Access.Dao.Database
        Dim DB999 As Microsoft.Office.Interop.Access.Dao.Database

        Dim Sql As String
        Dim I2 As String
        Dim Debit As Double
        Dim Credit As Double

        Dim OPENBALANCE As Double

        Dim Mth As Integer
        Dim Yr As Integer

        Dim TrnType As String
        Dim Debitbal As Boolean
        Dim BalSheet As Boolean
        Dim GLIDType As String
        Dim GLStatusDropped As Boolean = False
        Dim SqlList As New List(Of String)
        Dim SQL2List As New List(Of String)
        Dim idxr As Integer = 0

        ' SalesOnly hands the whole job to GLRepostTrading and returns its result unchanged.
        If SalesOnly Then Return GLRepostTrading(DBLocation, GLFromDate, GLToDate)

        I = 0

        Sql = ""

        Debit = 0
        Credit = 0

        OPENBALANCE = 0

        Mth = 0

        Yr = 0

        TrnType = ""

        Debitbal = False
        BalSheet = False

        GLIDType = ""

        ' A "./" path is resolved under the application base folder, e.g. "./data/co1" becomes
        ' BaseDirectory & "data\co1".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        ' A path with no backslash is read as dot-separated: "c:.pbs" becomes "c:\pbs", and "co1"
        ' (no dot) becomes "\co1".
        If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            DBLocation = DBLocation.Replace(".", "\")
        End If

        ' An empty location falls back to the default folder.
        If DBLocation = "" Then DBLocation = "c:\pbsvb"

        Try


            ' Both files are opened from the same folder with the same password; the GL tables are
            ' always read from PBS.Mdb.
            DB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            DB999 = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            Businfoset = DB.OpenRecordset("BusInfo")
            Activated999 = Businfoset.Fields("Activated999").Value
            Businfoset.Close()


            'delete all records after this date from GLtrn
            If RePostTrading Then
                'remove the gl index from trnsactions so delete and update can run quicker on large databases
                Sql = "DROP Index GLStatus on PBSTRANS"
                ' The GLStatus index is dropped from whichever file holds the transactions,
                ' matching where the updates below run.
                If Activated999 Then
                    DB999.Execute(Sql)

                Else
                    DB.Execute(Sql)

                End If
                ' Tells the Catch block it must recreate GLStatus if anything fails before it is
                ' put back.
                GLStatusDropped = True

                ' With an end date the range is inclusive at both ends; without one only dates
                ' strictly after GLFromDate are reset, so the from-date itself stays posted.
                If GLToDate > "" Then
                    ' Only rows marked GLC are reset to PBS with batch 0, which makes them
                    ' eligible for posting again.
                    Sql = "Update Pbstrans Set GLStatus = 'PBS', GLBatch=0 Where Duedate>=" & DateLiteral(GLFromDate) & " and  Duedate<=" & DateLiteral(GLToDate) & " and GLSTATUS = 'GLC' "
                    If SalesOnly Then
                        Sql = Sql & " and ID Like 'IE*'"
                    End If
                    If Activated999 Then
                        DB999.Execute(Sql)
                    Else
                        DB.Execute(Sql)
                    End If
                    If Not SalesOnly Then
                        ' Posted stocktake rows are re-marked as STOCKTAKE+ and PBS so they can be
                        ' picked up again.
                        Sql = "UPDATE Stktrans Set GLSTATUS = 'PBS', Reference = 'STOCKTAKE+' where (Reference = 'STOCKTAKE' and GLSTATUS='GLC' and Duedate>=" & DateLiteral(GLFromDate) & " and Duedate<=" & DateLiteral(GLToDate) & ")"
                        If Activated999 Then
                            DB999.Execute(Sql)
                        Else
                            DB.Execute(Sql)
                        End If
                    End If
                Else
                    Sql = "Update Pbstrans Set GLStatus = 'PBS', GLBatch=0 Where Duedate>" & DateLiteral(GLFromDate) & " and GLSTATUS = 'GLC' "
                    If Activated999 Then
                        DB999.Execute(Sql)
                    Else
                        DB.Execute(Sql)
                    End If

                    Sql = "UPDATE Stktrans Set GLSTATUS = 'PBS', Reference = 'STOCKTAKE+' where (Reference = 'STOCKTAKE' and GLSTATUS='GLC' and Duedate>" & DateLiteral(GLFromDate) & ")"
                    If Activated999 Then
                        DB999.Execute(Sql)
                    Else
                        DB.Execute(Sql)
                    End If
                End If


                'put the index back
                Sql = "CREATE Index GLStatus on Pbstrans(GLStatus)"
                ' Recreated as soon as the updates finish so the index is absent only during the
                ' bulk statements.
                If Activated999 Then
                    DB999.Execute(Sql)

                Else
                    DB.Execute(Sql)

                End If


                GLStatusDropped = False
                Dim SqlE As String = ""

                If Not SalesOnly Then
                    ' Every GLTrn index except duedate is recorded (name plus comma-joined field
                    ' list) and dropped; the two lists stay parallel by position, and duedate is
                    ' kept to serve the date filter in the delete.
                    For Each idx As Microsoft.Office.Interop.Access.Dao.Index In DB.TableDefs("GLTrn").Indexes
                        If LCase(idx.Name) <> "duedate" Then
                            SqlList.Add(idx.Name)
                            SqlE = ""
                            For Each fld As Microsoft.Office.Interop.Access.Dao.Field In idx.Fields
                                If SqlE > "" Then SqlE = SqlE & ","
                                SqlE = SqlE & fld.Name
                            Next
                            SQL2List.Add(SqlE)
                            Sql = "DROP Index " & idx.Name & " on GLTrn"
                            DB.Execute(Sql)

                        End If
                    Next
                End If


                If GLToDate > "" Then
                    ' The delete uses the same inclusive-or-strictly-after date rule as the
                    ' Pbstrans reset, so the removed GLTrn rows match the reset transactions.
                    Sql = "Delete * from GLTrn where Duedate>=" & DateLiteral(GLFromDate) & " and Duedate<=" & DateLiteral(GLToDate) & " and GLSTATUS= 'GLC' "
                    If SalesOnly Then
                        Sql = Sql & " and ID like 'GJI*' "
                    End If
                Else
                    Sql = "Delete * from GLTrn where Duedate>" & DateLiteral(GLFromDate) & " and GLSTATUS= 'GLC' "
                End If

                DB.Execute(Sql)

                If Not SalesOnly Then
                    ' idxr counts recreated indexes, so the Catch block recreates only those from
                    ' idxr onward.
                    idxr = 0

                    For Each Ix As String In SqlList
                        Sql = "CREATE Index " & Ix & " on GLTrn(" & SQL2List.Item(idxr) & ")"
                        DB.Execute(Sql)
                        idxr += 1
                    Next

                End If
            End If

            ' GLType, GLInfo and GLedger are opened as tables so Seek can be used on the named
            ' indexes.
            GLTypeSet = DB.OpenRecordset("GLType")
            GLInfoSet = DB.OpenRecordset("GLInfo")
            GLSet = DB.OpenRecordset("GLedger")
            GLSet.Index = "GLCode"
            GLTypeSet.Index = "GLType"
            GLInfoSet.MoveFirst()

            'calculate and store the open balances

            If GLToDate > "" Then
                ' Months are compared as Year*12+Month, e.g. 15 Mar 2023 gives 2023*12+3 = 24279,
                ' so the whole from-month is read even when GLFromDate falls mid-month.
                Sql = "Select * from GLTRN where (Year(DueDate)*12+Month(DueDate)) >= " & Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate))
                Sql = Sql & " and (Year(DueDate)*12+Month(DueDate)) <= " & Year(CDate(GLToDate)) * 12 + Month(CDate(GLToDate))
            Else
                Sql = "Select * from GLTRN where (Year(DueDate)*12+Month(DueDate)) >= " & Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate))
            End If
            Sql = Sql & " Order By DueDate"
            GLTrnSet = DB.OpenRecordset(Sql)

            ' Zeroing first means the loop below rebuilds totals from scratch; without it the
            ' amounts would be added onto the old totals and counted twice.
            Sql = "Update GLGrph Set pmt=0,inv=0,rcpt=0,jnl=0,nett=0,openbal=0,balance=0"
            If GLToDate > "" Then
                Sql = Sql & " where (Year*12+Month) >= " & Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate)) & " and  (Year*12+Month) <= " & Year(CDate(GLToDate)) * 12 + Month(CDate(GLToDate))
            Else
                ' With no end date, the from-date's month and every later month are zeroed.
                Sql = Sql & " where (Year*12+Month) >= " & Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate))
            End If
            DB.Execute(Sql)

            ' The GLCode index is sought with code, month and year in that order.
            GLGrphSet = DB.OpenRecordset("GLGrph")
            GLGrphSet.Index = "GLCode"

            Dim CntAdds As Integer = 0
            Dim cntEdits As Integer = 0


            If Not GLTrnSet.EOF Then
                GLTrnSet.MoveFirst()

                OPENBALANCE = 0
                Debit = 0
                Credit = 0

                '*************************allocate transaction totals to appropriate gl account-month********************
                Do Until GLTrnSet.EOF
                    ' Appending "" turns a Null code into an empty string before Seek.
                    I2 = GLTrnSet.Fields("GLCode").Value & ""

                    'first find out whether the general ledger account (as determined by the CODE)
                    GLSet.Seek("=", I2)
                    ' A GL code with no GLedger account throws and aborts the whole rebuild
                    ' through the Catch block.
                    If Not GLSet.NoMatch Then
                        'parse the date transaction is posted to
                        'add to the total of transactions posted for the month
                        TrnType = GLTrnSet.Fields("TrnType").Value & ""
                        Yr = Year(GLTrnSet.Fields("DueDate").Value & "")
                        Mth = Month(GLTrnSet.Fields("DueDate").Value & "")

                        ' One GLGrph row per code and month: a missing row is added with its key
                        ' fields, an existing one is opened for edit.
                        GLGrphSet.Seek("=", I2, Mth, Yr)
                        If GLGrphSet.NoMatch Then
                            AddNewRec(GLGrphSet)
                            GLGrphSet.Fields("GLCode").Value = I2
                            GLGrphSet.Fields("Year").Value = Yr
                            GLGrphSet.Fields("Month").Value = Mth
                            CntAdds += 1
                        Else

                            EditRec(GLGrphSet)
                            cntEdits += 1
                        End If

                        ' The account type sets the sign rule; an unknown type throws instead of
                        ' using the True defaults.
                        GLTypeSet.Seek("=", GLSet.Fields("Type").Value & "")
                        Debitbal = True
                        BalSheet = True

                        If Not GLTypeSet.NoMatch Then
                            Debitbal = GLTypeSet.Fields("Debit").Value
                            BalSheet = GLTypeSet.Fields("BS").Value
                        Else
                            Throw New Exception("GLType:" & Trim(GLSet.Fields("Type").Value & "") & " not found")
                        End If

                        ' The first two characters of the transaction ID pick which monthly column
                        ' receives the amount.
                        GLIDType = Mid(GLTrnSet.Fields("ID").Value, 1, 2) ' FOR JOURNALS
                        If GLIDType = "GJ" Then

                            If Debitbal = True Then
                                ' Debit-natured accounts add debit minus credit, credit-natured
                                ' ones add credit minus debit: a 100 debit on a credit account
                                ' lowers Nett and Jnl by 100.
                                GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") - Val(GLTrnSet.Fields("Credit").Value & "")
                                GLGrphSet.Fields("Jnl").Value = Val(GLGrphSet.Fields("Jnl").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") - Val(GLTrnSet.Fields("Credit").Value & "")
                            Else
                                GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") - Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                GLGrphSet.Fields("Jnl").Value = Val(GLGrphSet.Fields("Jnl").Value & "") - Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")

                            End If
                            UpdateRec(GLGrphSet)
                        End If

                        ' Cash rows update Nett with the same signed rule, but Pmt, Inv and Rcpt
                        ' add debit plus credit, i.e. the gross amount: a CP row with credit 50
                        ' adds 50 to Pmt whichever side the account is on.
                        If GLIDType = "CP" Or GLIDType = "CI" Or GLIDType = "CR" Then

                            If Debitbal = True Then
                                GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") - Val(GLTrnSet.Fields("Credit").Value & "")
                                If GLIDType = "CP" Then
                                    GLGrphSet.Fields("Pmt").Value = Val(GLGrphSet.Fields("Pmt").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                End If
                                If GLIDType = "CI" Then
                                    GLGrphSet.Fields("Inv").Value = Val(GLGrphSet.Fields("Inv").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                End If
                                If GLIDType = "CR" Then
                                    GLGrphSet.Fields("Rcpt").Value = Val(GLGrphSet.Fields("Rcpt").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "")
                                End If
                            Else
                                GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") - Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                If GLIDType = "CP" Then
                                    GLGrphSet.Fields("Pmt").Value = Val(GLGrphSet.Fields("Pmt").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                End If
                                If GLIDType = "CI" Then
                                    GLGrphSet.Fields("Inv").Value = Val(GLGrphSet.Fields("Inv").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                End If
                                If GLIDType = "CR" Then
                                    GLGrphSet.Fields("Rcpt").Value = Val(GLGrphSet.Fields("Rcpt").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                End If

                            End If
                            UpdateRec(GLGrphSet)
                        End If
                    Else
                        ' Raised for codes not found in GLedger, including empty ones.
                        Throw New Exception("No matching GLCode -" & I2)
                    End If

                    GLTrnSet.MoveNext()

                Loop

            End If

            ' Everything is closed before UpdateGLBalance, which is given the folder path rather
            ' than the open databases.
            GLGrphSet.Close()
            GLTrnSet.Close()
            GLTypeSet.Close()
            GLInfoSet.Close()
            GLSet.Close()
            DB.Close()
            DB999.Close()
            UpdateGLBalance(DBLocation, "ALL", True)
            Return "Success"

        Catch ex As Exception
            ' The log entry names the class and method along with the message.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' Put back any index dropped above and release the open recordsets and databases.
            If GLStatusDropped Then ExecQuietly(If(Activated999, DB999, DB), "CREATE Index GLStatus on Pbstrans(GLStatus)")
            ' Indexes are recreated from idxr onward; ExecQuietly ignores failures, so one that
            ' still exists does not stop the rest of the cleanup.
            For k As Integer = idxr To SqlList.Count - 1
                ExecQuietly(DB, "CREATE Index " & SqlList.Item(k) & " on GLTrn(" & SQL2List.Item(k) & ")")
            Next
            ' closeRS and closeDB are called for every object, opened or not, so they must accept
            ' ones that are Nothing or already closed.
            closeRS(Businfoset)
            closeRS(GLGrphSet)
            closeRS(GLTrnSet)
            closeRS(GLTypeSet)
            closeRS(GLInfoSet)
            closeRS(GLSet)
            closeDB(DB)
            closeDB(DB999)
            ' The "!" prefix is how callers tell a failure from "Success".
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Wraps a date string in # delimiters for Access SQL; a "#" inside the value would end the
    ''' literal early, so such input is rejected.
    ''' </summary>
    Private Shared Function DateLiteral(ByVal value As String) As String
        If value IsNot Nothing AndAlso value.IndexOf("#"c) >= 0 Then
            Throw New ArgumentException("Invalid date: " & value)
        End If
        Return "#" & value & "#"
    End Function

    ''' <summary>
    ''' Runs a statement on the cleanup path, skipping a missing database and discarding any error
    ''' so cleanup continues.
    ''' </summary>
    Private Shared Sub ExecQuietly(ByVal db As Microsoft.Office.Interop.Access.Dao.Database, ByVal sql As String)
        Try
            If db IsNot Nothing Then db.Execute(sql)
        Catch
        End Try
    End Sub

End Class
End Namespace
