' Rebuilds the monthly opening and closing balances of general ledger accounts for the current and
' previous financial year, and works out an account balance at a given date. CreateGLOB opens the
' shared recordsets, hands off to CreateGLOBalances and then closes them. CreateGLOBalances needs
' GLInfoSet, GLTrnSet, GLGrphSet and Pbsdb to be open already. For each chosen account it walks
' twelve months from YearStartDate, carries each month's closing balance into the next month's
' opening balance, and upserts one "BT" opening-balance transaction per month. calcGLBalance opens
' and closes the recordsets itself, while writeD writes a guarded SQL statement to w.
Imports System.Data.SqlClient
Imports System.IO

Partial Friend Class UpdateGL

    ''' <summary>
    ''' CreateGLOBalances catches its own exceptions, so closeRecordSets always runs here; the
    ''' result is "Success" or "!" followed by the error message.
    ''' </summary>
    Friend Function CreateGLOB(ByVal DBLocation As String, Optional ByVal fromdate As String = "", Optional ByVal GLCode As String = "ALL") As String
        OpenRecordsets(DBLocation, False)
        Dim results As String = CreateGLOBalances(DBLocation, fromdate, GLCode)
        closeRecordSets(False)
        Return results
    End Function
    ''' <summary>
    ''' Callers must have opened the recordsets first, because this reads GLInfoSet, GLTrnSet,
    ''' GLGrphSet and Pbsdb without opening them.
    ''' </summary>
    Friend Function CreateGLOBalances(ByVal DBLocation As String, Optional ByVal fromdate As String = "", Optional ByVal GLCode As String = "ALL") As String
        Dim ryear As Integer
        Dim rmonth As Integer
        Dim u As Integer
        ' With the default "ALL", the split gives the single element "ALL", which the first branch
        ' below catches.
        Dim glcodes As String() = GLCode.Split(","c)
        'GLCode: "6079,781,1212,6094,2079,8001,8850' - code is comma seperated list 
        Dim GLSet1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            Dim GLbal As Double
            ' More than ten codes also selects every account, so a list of eleven codes rebuilds
            ' the whole ledger and not just those eleven.
            If GLCode = "ALL" Or glcodes.Length > 10 Then
                strSQL = "Select * from GLedger Order By GLCode"
            ElseIf glcodes.Length = 1 Then
                ' Single quotes are doubled so a code containing a quote cannot end the SQL
                ' literal.
                strSQL = "Select * from GLedger where GLCode ='" & Replace(GLCode, "'", "''") & "'"
            Else
                Dim g As Integer
                Dim sql As String = ""
                ' Builds an OR chain; for example "6079,781" gives "(GLCode = '6079' or GLCode =
                ' '781')".
                For g = 0 To glcodes.Length - 1
                    ' The string comparison is true once sql is non-empty, so " or " only goes
                    ' between terms.
                    If sql > "" Then sql &= " or "
                    sql &= "GLCode = '" & Replace(glcodes(g), "'", "''") & "'"
                Next
                sql = "(" & sql & ")"
                strSQL = "Select * from GLedger where " & sql
            End If
            GLSet1 = Pbsdb.OpenRecordset(strSQL)
            ' balbf keeps the opening balance of the month being processed, for use in the
            ' transaction reference text.
            Dim balbf As Double = 0
            While Not GLSet1.EOF
                GLbal = Val(GLSet1.Fields("OBalYtd").Value & "")
                ryear = Year(CDate(GLInfoSet.Fields("YearStartDate").Value & ""))
                ' rmonth starts one below the start month because the loop increments it first;
                ' for a start date in July 2023, the months run 7/2023 to 12/2023, wrap to 1/2024
                ' and end at 6/2024.
                rmonth = Month(CDate(GLInfoSet.Fields("YearStartDate").Value & "")) - 1
                'seek out first entry for gl code - deleted to get balance forward
                GLTrnSet.Seek("=", "BTOPEN", Trim(GLSet1.Fields("GLCode").Value & ""))
                ' Removes at most one existing BTOPEN transaction per account on each run; the
                ' previous-year pass below does not do this.
                If Not GLTrnSet.NoMatch Then DeleteRec(GLTrnSet)
                For u = 1 To 12
                    rmonth = rmonth + 1
                    If rmonth > 12 Then
                        rmonth = 1
                        ryear += 1
                    End If
                    GLGrphSet.Seek("=", GLSet1.Fields("GLCode").Value & "", rmonth, ryear)
                    ' A month with no graph row gets zero movements and a closing balance equal to
                    ' its opening, so the running balance passes through unchanged.
                    If GLGrphSet.NoMatch Then
                        AddNewRec(GLGrphSet)
                        GLGrphSet.Fields("GLCode").Value = GLSet1.Fields("GLCode").Value & ""
                        GLGrphSet.Fields("Year").Value = ryear
                        GLGrphSet.Fields("Month").Value = rmonth
                        GLGrphSet.Fields("OpenBal").Value = GLbal
                        balbf = GLbal
                        GLGrphSet.Fields("Pmt").Value = 0
                        GLGrphSet.Fields("Inv").Value = 0
                        GLGrphSet.Fields("Rcpt").Value = 0
                        GLGrphSet.Fields("Jnl").Value = 0
                        GLGrphSet.Fields("Nett").Value = 0
                        GLGrphSet.Fields("Balance").Value = GLbal
                        UpdateRec(GLGrphSet)
                    Else
                        EditRec(GLGrphSet)
                        GLGrphSet.Fields("OpenBal").Value = GLbal
                        balbf = GLbal
                        ' For an existing row, the closing balance is the opening plus Nett; for
                        ' example, opening 1000 with Nett 250 gives 1250, which becomes next
                        ' month's OpenBal.
                        GLbal = GLbal + Val(GLGrphSet.Fields("Nett").Value & "")
                        GLGrphSet.Fields("Balance").Value = GLbal
                        UpdateRec(GLGrphSet)
                    End If
                    '********************************
                    'update gltrn table
                    '********************************
                    Dim gltrnID As String
                    ' Str puts a leading space before positive numbers and Trim removes it;
                    ' single-digit months are then zero-padded.
                    Dim idmonth As String = Trim(Str(rmonth))
                    If Len(idmonth) = 1 Then idmonth = "0" & idmonth
                    Dim idyear As String = Trim(Str(ryear))
                    idyear = Mid(idyear, 3, 2)
                    ' Mid keeps the last two digits of a four-digit year, so July 2023 gives
                    ' "BTOpen0723".
                    gltrnID = "BTOpen" & idmonth & idyear
                    ' Seeking by ID and code makes a re-run update the month's transaction instead
                    ' of adding a duplicate.
                    GLTrnSet.Seek("=", gltrnID, Trim(GLSet1.Fields("GLCode").Value & ""))
                    If GLTrnSet.NoMatch Then
                        AddNewRec(GLTrnSet)
                        GLTrnSet.Fields("ID").Value = gltrnID
                        GLTrnSet.Fields("GLCode").Value = Trim(GLSet1.Fields("GLCode").Value & "")
                    Else
                        EditRec(GLTrnSet)
                    End If
                    ' The format gives, for example, 1234.5 as "1,234.50"; a zero balance still
                    ' shows ".00" because of the "0" placeholders.
                    GLTrnSet.Fields("Reference").Value = "Opening Balance: $" & balbf.ToString("###,###,###.#0")
                    GLTrnSet.Fields("DueDate").Value = "01/" & getMonthName(CInt(Val(idmonth))) & "/" & idyear
                    GLTrnSet.Fields("Date").Value = "01/" & getMonthName(CInt(Val(idmonth))) & "/" & idyear
                    GLTrnSet.Fields("TrnType").Value = "BT"
                    UpdateRec(GLTrnSet)
                Next
                GLSet1.MoveNext()
            End While
            ' Rewinds for the second pass; this is skipped when no accounts matched, because DAO
            ' raises an error on MoveFirst with no records.
            If GLSet1.RecordCount > 0 Then GLSet1.MoveFirst()
            'REPEAT for last year
            While Not GLSet1.EOF
                ' The previous-year pass starts from OBalLY one year earlier; it uses the same ID
                ' scheme, so its IDs differ only in the year digits.
                GLbal = Val(GLSet1.Fields("OBalLY").Value & "")
                ryear = Year(CDate(GLInfoSet.Fields("YearStartDate").Value & "")) - 1
                rmonth = Month(CDate(GLInfoSet.Fields("YearStartDate").Value & "")) - 1
                For u = 1 To 12
                    rmonth = rmonth + 1
                    If rmonth > 12 Then
                        rmonth = 1
                        ryear += 1
                    End If
                    GLGrphSet.Seek("=", GLSet1.Fields("GLCode").Value & "", rmonth, ryear)
                    If GLGrphSet.NoMatch Then
                        AddNewRec(GLGrphSet)
                        GLGrphSet.Fields("GLCode").Value = GLSet1.Fields("GLCode").Value & ""
                        GLGrphSet.Fields("Year").Value = ryear
                        GLGrphSet.Fields("Month").Value = rmonth
                        GLGrphSet.Fields("OpenBal").Value = GLbal
                        balbf = GLbal
                        GLGrphSet.Fields("Pmt").Value = 0
                        GLGrphSet.Fields("Inv").Value = 0
                        GLGrphSet.Fields("Rcpt").Value = 0
                        GLGrphSet.Fields("Jnl").Value = 0
                        GLGrphSet.Fields("Nett").Value = 0
                        GLGrphSet.Fields("Balance").Value = GLbal
                        UpdateRec(GLGrphSet)
                    Else
                        EditRec(GLGrphSet)
                        GLGrphSet.Fields("OpenBal").Value = GLbal
                        balbf = GLbal
                        GLbal = GLbal + Val(GLGrphSet.Fields("Nett").Value & "")
                        GLGrphSet.Fields("Balance").Value = GLbal
                        UpdateRec(GLGrphSet)
                    End If
                    '********************************
                    'update gltrn table
                    '********************************
                    Dim gltrnID As String
                    Dim idmonth As String = Trim(Str(rmonth))
                    If Len(idmonth) = 1 Then idmonth = "0" & idmonth
                    Dim idyear As String = Trim(Str(ryear))
                    idyear = Mid(idyear, 3, 2)
                    gltrnID = "BTOpen" & idmonth & idyear
                    GLTrnSet.Seek("=", gltrnID, Trim(GLSet1.Fields("GLCode").Value & ""))
                    If GLTrnSet.NoMatch Then
                        AddNewRec(GLTrnSet)
                        GLTrnSet.Fields("ID").Value = gltrnID
                        GLTrnSet.Fields("GLCode").Value = Trim(GLSet1.Fields("GLCode").Value & "")
                    Else
                        EditRec(GLTrnSet)
                    End If
                    GLTrnSet.Fields("Reference").Value = "Opening Balance: $" & balbf.ToString("###,###,###.#0")
                    GLTrnSet.Fields("DueDate").Value = "01/" & getMonthName(CInt(Val(idmonth))) & "/" & idyear
                    GLTrnSet.Fields("Date").Value = "01/" & getMonthName(CInt(Val(idmonth))) & "/" & idyear
                    GLTrnSet.Fields("TrnType").Value = "BT"
                    UpdateRec(GLTrnSet)
                Next

                GLSet1.MoveNext()
            End While
            ' On success GLSet1 is closed here, and the Catch block closes it through closeRS on
            ' failure.
            GLSet1.Close()
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeRS(GLSet1)
            ' Errors are returned with a "!" prefix instead of being thrown, so callers must check
            ' the first character of the result.
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored opening balance of the month containing GlDte, plus that month's
    ''' transactions up to the date when IncludeDay is True; errors are logged and rethrown.
    ''' </summary>
    Friend Function calcGLBalance(ByVal DBLocation As String, ByVal GLCode As String,
                                  ByVal GlDte As String, ByVal IncludeDay As Boolean) As Double
        Dim glDateValue As Date = CDate(GlDte)
        Dim gltrnbal As Double = 0
        Dim FinalGLbal As Double = 0
        ' Relative paths are resolved against the application base directory; "./data/x.mdb"
        ' becomes the base directory followed by "data\x.mdb".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        Dim GLTrnSet1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            OpenRecordsets(DBLocation, False)
            GLSet.Seek("=", GLCode)
            GLTypeSet.Seek("=", GLSet.Fields("Type").Value & "")

            ' When the account type is not found, the account is treated as a debit account.
            Dim Debitgl As Boolean = True
            Dim BSgl As Boolean = True
            If GLTypeSet.NoMatch = False Then
                Debitgl = GLTypeSet.Fields("Debit").Value
                BSgl = GLTypeSet.Fields("BS").Value
            End If

            'find open balance for current month, 
            '     adjust for additional transactions to date 
            GLGrphSet.Seek("=", GLCode, Month(glDateValue), Year(glDateValue))

            ' If no graph row exists for that month and year, the opening balance stays 0.
            If GLGrphSet.NoMatch = False Then
                FinalGLbal = Val(GLGrphSet.Fields("OpenBal").Value & "")
            End If
            Dim idate As Date
            Dim dy As Integer
            idate = glDateValue
            If IncludeDay = False Then
                dy = Day(glDateValue)
                If dy > 1 Then
                    idate = DateAdd("d", -1, glDateValue)
                End If
            End If
            ' For 15 Mar 2024, transactions with a DueDate from 01/Mar/2024 to 15/Mar/2024
            ' inclusive are summed as Debit minus Credit.
            If IncludeDay Then
                'this calculation takes day into account by adding/deduceting transactions prior to entered date
                'This date is used on the GL Financial Statements, account reports
                Dim strSQL As String = ""
                strSQL = "Select * from GLTRN where DueDate >=#" + Format(idate, "01/MMM/yyyy") + "# and  DueDate <=#" + Format(idate, "dd/MMM/yyyy") + "# "
                strSQL &= " and GLCode ='" & Replace(GLCode, "'", "''") & "'"
                strSQL = setDBOpenString(strSQL, DBLocation)
                GLTrnSet1 = Pbsdb.OpenRecordset(strSQL)
                ' The RecordCount check avoids calling MoveFirst on an empty recordset.
                If GLTrnSet1.RecordCount > 0 Then
                    GLTrnSet1.MoveFirst()
                    While GLTrnSet1.EOF = False
                        gltrnbal += Val(GLTrnSet1.Fields("Debit").Value & "") - Val(GLTrnSet1.Fields("Credit").Value & "")
                        GLTrnSet1.MoveNext()
                    End While
                End If
                GLTrnSet1.Close()
                ' Debit accounts add net debits and credit accounts subtract them; net debits of
                ' 300 on a credit account opening at 1000 give 700.
                If Debitgl Then FinalGLbal += gltrnbal Else FinalGLbal -= gltrnbal
            End If

            ' Unlike CreateGLOBalances, this closes the shared recordsets on both paths and
            ' rethrows errors instead of returning a message.
            closeRecordSets(False)
            Return FinalGLbal
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeRS(GLTrnSet1)
            closeRecordSets(False)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns True once the statement is written with a trailing semicolon, and False if it was
    ''' rejected or the write failed.
    ''' </summary>
    Private Function writeD(ByVal sql As String) As Boolean
        Try
            ' The test is a case-insensitive substring match, so any statement containing "update"
            ' or "delete" without "where" is rejected unless it contains "info" anywhere,
            ' including inside a column or table name.
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And
                 InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then
                ' The exception only routes control to the Catch block, which turns it into a
                ' False result.
                Throw New Exception("Where statement missing in Update Command ...")
            End If
            w.WriteLine(sql & ";")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
