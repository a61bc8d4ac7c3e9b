' Rebuilds monthly opening balances for general-ledger codes and reads back a code's balance at a
' date. It uses recordsets shared across the partial class, which OpenRecordsets opens and
' closeRecordSets releases. CreateGLOBalances walks the chosen ledger rows twice, once for the
' current financial year and once for the prior one. For each month it writes a graph row and a
' matching "BT" opening-balance transaction. Every record write goes through the retrying
' AddNewRec, EditRec and UpdateRec helpers, which report failure through the shared errorMessage
' field that callers turn into exceptions.
Imports System.Math
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO

Partial Class UpdateGL
#Region "Header"
#Region "Parameters"

#End Region

    'Databases variables
    'Database recordset variables
#End Region


#Region "GL Stuff"

    ''' <summary>
    ''' Opens the shared recordsets before the rebuild and closes them after it. CreateGLOBalances
    ''' catches its own exceptions and returns text, so closing runs whether the rebuild succeeds or
    ''' reports an error.
    ''' </summary>
    Friend Function CreateGLOB(DBLocation As String, Optional fromdate As String = "", Optional GLCode As String = "ALL") As String
        OpenRecordsets(DBLocation, False)
        CreateGLOB = CreateGLOBalances(DBLocation, fromdate, GLCode)
        closeRecordSets(False)
    End Function

    Friend Function CreateGLOBalances(DBLocation As String, Optional fromdate As String = "", Optional GLCode As String = "ALL") As String
        Dim gls As String = GLCode

        Dim glArray As String() = gls.Split(",")
        Dim glcodesrs As Recordset = Nothing
        Try
            Dim glsql As String
            ' ALL, or a list of more than ten comma-separated codes, selects every ledger row. A
            ' single code gets an equality test, and two to ten codes are joined with OR, e.g.
            ' "100,200" becomes (GLCode = '100' or GLCode = '200'). Quotes are doubled so that a
            ' code containing ' stays inside its literal.
            If GLCode = "ALL" Or glArray.Length > 10 Then
                strSQL = "Select * from GLedger Order By GLCode"
            ElseIf glArray.Length = 1 Then
                strSQL = "Select * from GLedger where GLCode ='" & Replace(GLCode, "'", "''") & "'"
            Else
                glsql = ""
                For i As Integer = 0 To glArray.Length() - 1
                    If glsql > "" Then glsql &= " or "
                    glsql &= "GLCode = '" & Replace(glArray(i), "'", "''") & "'"
                Next
                glsql = "(" & glsql & ")"
                strSQL = "Select * from GLedger where " & glsql
            End If

            glcodesrs = Pbsdb.OpenRecordset(strSQL)
            Dim obal As Double
            Dim balamt As Double
            obal = 0

            While Not glcodesrs.EOF
                ' OBalYtd seeds the running balance. Appending "" turns a Null field into an empty
                ' string, so Val yields 0.
                balamt = Val(glcodesrs.Fields("OBalYtd").Value & "")
                Dim GLyear, glMonth As Integer
                GLyear = Year(GLInfoSet.Fields("YearStartDate").Value & "")
                ' The month starts one before the year start so the loop's first increment lands
                ' on the start month. For a 1 July 2023 start this gives 6, and the loop covers
                ' July 2023 through June 2024 after wrapping at 13.
                glMonth = Month(GLInfoSet.Fields("YearStartDate").Value & "") - 1

                ' The first transaction keyed BTOPEN for this code, if any, is removed before the
                ' per-month BTOpenMMYY rows are written.
                GLTrnSet.Seek("=", "BTOPEN", Trim(glcodesrs.Fields("GLCode").Value & ""))
                If Not GLTrnSet.NoMatch Then DeleteRec(GLTrnSet)

                For i As Integer = 1 To 12
                    glMonth = glMonth + 1
                    If glMonth > 12 Then
                        glMonth = 1
                        GLyear = GLyear + 1
                    End If
                    ' Graph rows are keyed by code, month and year. A missing month is created
                    ' with zero movement, so its balance equals its opening and the running
                    ' balance carries unchanged into the next month.
                    GLGrphSet.Seek("=", glcodesrs.Fields("GLCode").Value & "", glMonth, GLyear)
                    If GLGrphSet.NoMatch Then
                        'need to add a record here

                        If AddNewRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)
                        GLGrphSet.Fields("GLCode").Value = glcodesrs.Fields("GLCode").Value & ""
                        GLGrphSet.Fields("Year").Value = GLyear
                        GLGrphSet.Fields("Month").Value = glMonth
                        GLGrphSet.Fields("OpenBal").Value = balamt
                        ' obal keeps this month's opening balance for the transaction reference
                        ' written below.
                        obal = balamt
                        GLGrphSet.Fields("Pmt").Value = 0
                        GLGrphSet.Fields("Inv").Value = 0
                        GLGrphSet.Fields("Rcpt").Value = 0
                        GLGrphSet.Fields("Jnl").Value = 0
                        GLGrphSet.Fields("Nett").Value = 0
                        GLGrphSet.Fields("Balance").Value = balamt
                        If UpdateRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)

                    Else
                        'need to edit the record
                        If EditRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)
                        ' An existing month keeps its Nett movement. Its opening becomes the
                        ' carried balance and the carried balance grows by Nett, e.g. opening 500
                        ' with Nett 120 stores Balance 620, and the next month opens at 620.
                        GLGrphSet.Fields("OpenBal").Value = balamt
                        obal = balamt
                        balamt += Val(GLGrphSet.Fields("Nett").Value & "")
                        GLGrphSet.Fields("Balance").Value = balamt
                        If UpdateRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)

                    End If
                    Dim sterm, fterm, optid As String
                    ' The transaction ID is built from a two-digit month and the last two digits
                    ' of the year, e.g. month 7 of 2023 gives "07", "23" and "BTOpen0723". Str
                    ' puts a leading space before positive numbers, hence Trim.
                    sterm = Trim(Str(glMonth))
                    If Len(sterm) = 1 Then sterm = "0" & sterm
                    fterm = Trim(Str(GLyear))
                    fterm = Mid(fterm, 3, 2)
                    optid = "BTOpen" & sterm & fterm
                    GLTrnSet.Seek("=", optid, Trim(glcodesrs.Fields("GLCode").Value & ""))
                    ' Re-running produces the same ID, so the month's opening transaction is
                    ' updated in place rather than duplicated.
                    If GLTrnSet.NoMatch Then
                        If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                        GLTrnSet.Fields("ID").Value = optid
                        GLTrnSet.Fields("GLCode").Value = Trim(glcodesrs.Fields("GLCode").Value & "")
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)

                    End If
                    ' Only reference text, dates and type are set here, so Debit or Credit values
                    ' already on an existing row are left as they were.
                    GLTrnSet.Fields("Reference").Value = "Opening Balance: $" & obal.ToString("###,###,###.#0")

                    ' Both dates are stored as text naming the first of the month, e.g.
                    ' "01/July/23".
                    GLTrnSet.Fields("DueDate").Value = "01/" & getMonthName(Val(sterm)) & "/" & fterm
                    GLTrnSet.Fields("Date").Value = "01/" & getMonthName(Val(sterm)) & "/" & fterm
                    GLTrnSet.Fields("TrnType").Value = "BT"
                    If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                Next

                glcodesrs.MoveNext()
            End While

            ' This second pass rewinds over the same rows, unless the recordset is empty (BOF and
            ' EOF both true), and fills the previous financial year from OBalLY. It repeats the
            ' first pass's steps but deletes no BTOPEN row.
            If Not (glcodesrs.BOF And glcodesrs.EOF) Then glcodesrs.MoveFirst()
            While Not glcodesrs.EOF
                balamt = Val(glcodesrs.Fields("OBalLY").Value & "")
                Dim GLyear, glMonth As Integer
                ' This pass starts one year earlier than the first, so a 1 July 2023 start covers
                ' July 2022 to June 2023.
                GLyear = Year(GLInfoSet.Fields("YearStartDate").Value & "") - 1
                glMonth = Month(GLInfoSet.Fields("YearStartDate").Value & "") - 1
                'need to add to the graph file

                For i As Integer = 1 To 12
                    glMonth = glMonth + 1
                    If glMonth > 12 Then
                        glMonth = 1
                        GLyear = GLyear + 1
                    End If
                    GLGrphSet.Seek("=", glcodesrs.Fields("GLCode").Value & "", glMonth, GLyear)
                    If GLGrphSet.NoMatch Then
                        'need to add a record here

                        If AddNewRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)
                        GLGrphSet.Fields("GLCode").Value = glcodesrs.Fields("GLCode").Value & ""
                        GLGrphSet.Fields("Year").Value = GLyear
                        GLGrphSet.Fields("Month").Value = glMonth
                        GLGrphSet.Fields("OpenBal").Value = balamt
                        obal = balamt
                        GLGrphSet.Fields("Pmt").Value = 0
                        GLGrphSet.Fields("Inv").Value = 0
                        GLGrphSet.Fields("Rcpt").Value = 0
                        GLGrphSet.Fields("Jnl").Value = 0
                        GLGrphSet.Fields("Nett").Value = 0
                        GLGrphSet.Fields("Balance").Value = balamt
                        If UpdateRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)

                    Else
                        'need to edit the record
                        If EditRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)
                        GLGrphSet.Fields("OpenBal").Value = balamt
                        obal = balamt
                        balamt += Val(GLGrphSet.Fields("Nett").Value & "")
                        GLGrphSet.Fields("Balance").Value = balamt
                        If UpdateRec(GLGrphSet) = False Then Throw New System.Exception(errorMessage)

                    End If

                    Dim sterm, fterm, optid As String
                    sterm = Trim(Str(glMonth))
                    If Len(sterm) = 1 Then sterm = "0" & sterm
                    fterm = Trim(Str(GLyear))
                    fterm = Mid(fterm, 3, 2)
                    optid = "BTOpen" & sterm & fterm
                    GLTrnSet.Seek("=", optid, Trim(glcodesrs.Fields("GLCode").Value & ""))
                    If GLTrnSet.NoMatch Then
                        If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                        GLTrnSet.Fields("ID").Value = optid
                        GLTrnSet.Fields("GLCode").Value = Trim(glcodesrs.Fields("GLCode").Value & "")
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)

                    End If
                    GLTrnSet.Fields("Reference").Value = "Opening Balance: $" & obal.ToString("###,###,###.#0")

                    GLTrnSet.Fields("DueDate").Value = "01/" & getMonthName(Val(sterm)) & "/" & fterm
                    GLTrnSet.Fields("Date").Value = "01/" & getMonthName(Val(sterm)) & "/" & fterm
                    GLTrnSet.Fields("TrnType").Value = "BT"
                    If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                Next


                glcodesrs.MoveNext()
            End While

            glcodesrs.Close()

            CreateGLOBalances = "Success"
        Catch ex As Exception
            ' Any failure ends here, including a helper returning False. The ledger recordset is
            ' closed, the error is logged, and the message is returned with a leading "!" rather
            ' than rethrown, so callers must check the result text. Rows written before the
            ' failure are not undone here.
            closeRS(glcodesrs)
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            CreateGLOBalances = "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns one code's balance at a date: the stored opening for that date's month, plus, when
    ''' IncludeDay is true, the net of that month's transactions from the first up to the date. It
    ''' opens and closes the shared recordsets itself.
    ''' </summary>
    Friend Function calcGLBalance(ByVal DBLocation As String, ByVal GLCode As String, ByVal GlDte As String, ByVal IncludeDay As Boolean) As Double
        Dim adte As Date
        ' This is an implicit string-to-Date conversion. A non-date string raises an error here,
        ' before the Try block, so that error is not logged.
        adte = GlDte
        Dim totalamt As Double
        Dim hasminus As Boolean
        Dim debit As Boolean
        Dim bal As Double = 0
        totalamt = 0
        ' A path beginning "./" is made relative to the application base directory with
        ' backslashes, e.g. "./data/x.mdb" becomes BaseDirectory & "data\x.mdb".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        Dim glrs As Recordset = Nothing
        Try
            OpenRecordsets(DBLocation, False)
            GLSet.Seek("=", GLCode)
            GLTypeSet.Seek("=", GLSet.Fields("Type").Value & "")
            ' Without a matching type row, the code is treated as a debit account.
            debit = True : hasminus = True

            If Not GLTypeSet.NoMatch Then
                debit = GLTypeSet.Fields("Debit").Value
                hasminus = GLTypeSet.Fields("BS").Value

            End If

            GLGrphSet.Seek("=", GLCode, Month(adte), Year(adte))
            ' With no graph row for the month, the opening stays at 0.
            If Not GLGrphSet.NoMatch Then totalamt = Val(GLGrphSet.Fields("OpenBal").Value & "")
            Dim backdte As Date
            backdte = adte
            If Not IncludeDay Then
                Dim toend As Integer = Day(adte)
                If toend > 1 Then
                    backdte = DateAdd("d", -1, adte)
                End If
            End If
            If IncludeDay Then
                Dim csql As String
                csql = ""
                ' Selects the code's transactions from the first of the date's month up to the
                ' date itself; the "01" in the format is copied literally.
                csql = "Select * from GLTRN where DueDate >=#" & Format(backdte, "01/MMM/yyyy") & "# and  DueDate <=#" & Format(backdte, "dd/MMM/yyyy") & "# "
                csql &= " and GLCode ='" & Replace(GLCode, "'", "''") & "'"
                csql = PBS.setDBOpenString(csql, DBLocation)
                glrs = Pbsdb.OpenRecordset(csql)
                If glrs.RecordCount > 0 Then
                    glrs.MoveFirst()
                    While Not glrs.EOF

                        bal += Val(glrs.Fields("Debit").Value & "") - Val(glrs.Fields("Credit").Value & "")
                        glrs.MoveNext()
                    End While
                End If
                glrs.Close()
                ' Debit accounts add the net of Debit minus Credit and other accounts subtract it.
                ' An opening of 100 with debits 50 and credits 20 gives 130 for a debit account
                ' and 70 otherwise.
                If debit Then totalamt += bal Else totalamt -= bal
            End If
            closeRecordSets(False)
            calcGLBalance = totalamt
        Catch ex As Exception
            ' Errors close both the query and the shared recordsets, are logged, then rethrown,
            ' unlike CreateGLOBalances, which returns them as text.
            closeRS(glrs)
            closeRecordSets(False)
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Throw
        End Try


    End Function


    ''' <summary>
    ''' Writes an SQL statement plus ";" to w, refusing any statement that mentions update or delete
    ''' without where unless it mentions info. The tests are case-insensitive substring checks, so
    ''' "DELETE FROM GLTRN" is refused while "update GLInfo set ..." is written. A refusal or write
    ''' error returns False and discards the exception.
    ''' </summary>
    Private Function writeD(ByVal sql As String) As Boolean
        Try
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then
                Throw New System.Exception("Where statement missing in Update Command ...")
            Else

                w.WriteLine(sql & ";")
            End If
            writeD = True
        Catch ex As Exception
            writeD = False
        End Try
    End Function

    ''' <summary>
    ''' Maps 1 to "January" through 12 to "December" by indexing the split list. Numbers above 12 or
    ''' below 0 return a "!" marker instead.
    ''' </summary>
    Private Function getMonthName(ByVal MonthNumber As Integer) As String

        Const Months = "January,February,March,April,May,June,July,August,September,October,November,December"
        If MonthNumber >= 0 And MonthNumber <= 12 Then
            getMonthName = Months.Split(",")(MonthNumber - 1)
        Else
            getMonthName = "!Invalid Month Number"
        End If
    End Function
    ''' <summary>
    ''' Same mapping as getMonthName, but with three-letter names, e.g. 1 gives "Jan".
    ''' </summary>
    Private Function getShortMonthName(ByVal MonthNumber As Integer) As String


        Const Months = "Jan,Feb,Mar,Apr,May,Jun,Jul,Aug,Sep,Oct,Nov,Dec"
        If MonthNumber >= 0 And MonthNumber <= 12 Then
            getShortMonthName = Months.Split(",")(MonthNumber - 1)
        Else
            getShortMonthName = "!Invalid Month Number"
        End If
    End Function

    Private Function AddGLPost(ByVal GLCodesToPost As String, ByVal GLCode As String) As String
        ' The check is on whole comma-separated codes, so "10" is still added when "1000" is
        ' present.
        If InStr("," & GLCodesToPost & ",", "," & GLCode & ",") = 0 Then
            ' An empty list takes the code without a leading comma. AddGLPost("", "10") gives
            ' "10", AddGLPost("10", "20") gives "10,20", and adding "20" again leaves that
            ' unchanged.
            If GLCodesToPost > "" Then GLCodesToPost = GLCodesToPost & ","
            GLCodesToPost = GLCodesToPost & GLCode
        End If
        AddGLPost = GLCodesToPost
    End Function

    ''' <summary>
    ''' By numeric value, codes 1 and 8 map to "-C", 2 to 6 to "-E" and 7 to "-D". Anything else,
    ''' including text that Val reads as 0, is looked up in the list from PBS.getPaymentCodes and
    ''' returned as "-" plus the code, or "-ZZ" when not listed.
    ''' </summary>
    Private Function getPaymentSuffix(ByVal pmt As String) As String
        If Val(pmt) = 1 Or Val(pmt) = 8 Then
            getPaymentSuffix = "-C"
        ElseIf Val(pmt) > 1 And Val(pmt) < 7 Then
            getPaymentSuffix = "-E"
        ElseIf Val(pmt) = 7 Then
            getPaymentSuffix = "-D"
        Else
            Dim pmts As String() = PBS.getPaymentCodes("").Split(",")
            If pmts.Contains(pmt) Then
                getPaymentSuffix = "-" & pmt
            Else

                getPaymentSuffix = "-ZZ"
            End If

        End If
    End Function


    ''' <summary>
    ''' Uses the same bands as getPaymentSuffix but returns a description, falling back to
    ''' PBS.getPaymentName and then "Other". It also stores the code in the class field pmtType,
    ''' which other members can see.
    ''' </summary>
    Private Function getPaymentReference(ByVal pmt As String) As String
        pmtType = pmt
        If Val(pmtType) = 1 Or Val(pmtType) = 8 Then
            getPaymentReference = "Cash/Cheque"
        ElseIf Val(pmtType) > 1 And Val(pmtType) < 7 Then
            getPaymentReference = "Eftpos/Card"
        ElseIf Val(pmtType) = 7 Then
            getPaymentReference = "Direct"
        Else
            Dim pmtd As String = PBS.getPaymentName(pmtType)
            If pmtd > "" Then
                getPaymentReference = pmtd
            Else
                getPaymentReference = "Other"
            End If
        End If
    End Function

    ''' <summary>
    ''' Tries a regular, unforced DAO Update up to five times. Failures while count is 0 to 3 wait
    ''' via Delay and let the engine idle before retrying. A fifth failure stores the exception
    ''' message in errorMessage and returns False. errorMessage is cleared first so a stale message
    ''' is never reported.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Recordset)
        Dim count As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Update(1, False)
                UpdateRec = True
                Exit While
            Catch ex As Exception
                If count > 3 Then errorMessage = ex.Message : UpdateRec = False : Exit Function
                Delay()
                DBEngine.Idle()
            End Try
            count += 1
        End While
    End Function
    ''' <summary>
    ''' Same retry pattern as UpdateRec, around AddNew, which opens a new record buffer that
    ''' UpdateRec later saves.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Recordset)
        Dim count As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.AddNew()
                AddNewRec = True
                Exit While
            Catch ex As Exception
                If count > 3 Then errorMessage = ex.Message : AddNewRec = False : Exit Function
                Delay()
                DBEngine.Idle()
            End Try
            count += 1
        End While
    End Function
    ''' <summary>
    ''' Same retry pattern around Edit, which must come before changing fields of the current record
    ''' and be followed by UpdateRec.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Recordset)
        Dim count As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Edit()
                EditRec = True
                Exit While
            Catch ex As Exception
                If count > 3 Then errorMessage = ex.Message : EditRec = False : Exit Function
                Delay()
                DBEngine.Idle()
            End Try
            count += 1
        End While
    End Function

#End Region


End Class
