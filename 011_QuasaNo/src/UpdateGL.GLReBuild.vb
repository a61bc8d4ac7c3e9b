' Rebuilds the monthly general ledger summary figures in the GLGrph table of an Access database
' from its GLTrn transaction lines, using DAO. GLReBuild first turns the folder argument into a
' path and opens PBS.Mdb and PBO.Mdb. When RePostTrading is set, it then resets posted trading and
' stock-take rows and deletes posted GLTrn rows, dropping and recreating indexes around that work.
' Next it zeroes GLGrph figures for whole months in the range, replays every GLTrn row of those
' months into GLGrph, and calls UpdateGLBalance. OpenRecordsets fills the shared recordset
' variables such as GLSet and GLTrnSet, which GLReBuild also assigns. Failures are logged, then
' reported as a string starting with "!" or as a False result with errorMessage set.
Imports Microsoft.Office.Interop

Partial Friend Class UpdateGL


    ''' <summary>
    ''' Returns "Success" or "!" followed by the error message. GLFromDate and GLToDate are strings
    ''' that must pass IsDate, and an empty GLToDate means the range has no upper end.
    ''' </summary>
    Friend Function GLReBuild(DBLocation As String, GLFromDate As String, Optional RePostTrading As Boolean = False, _
                       Optional GLToDate As String = "", Optional SalesOnly As Boolean = False) As String

        ' With SalesOnly the whole job is handed to GLRepostTrading with the same folder and
        ' dates, and none of the rebuild below runs.
        If SalesOnly Then
            Return GLRepostTrading(DBLocation, GLFromDate, GLToDate)

        Else

            ' This method recalculates all the General Ledger values from the GLTrn (GL Transaction Lines)

            ' This method resets the values in the GLGrph table to zero for the months being reposted.

            ' Get the Database name first

            Dim GLMonth As Integer = 0
            Dim SQLString As String = ""
            Dim Debit As Double = 0.0#
            Dim Credit As Double = 0.0#
            Dim GLFigure As Double = 0.0#
            Dim GLMonth2 As Integer = 0
            Dim GLYear As Integer = 0
            Dim TransType As String = ""
            Dim GLtypeisDebit As Boolean = False
            Dim GLTypeIsBS As Boolean = False
            Dim TempString As String = ""
            Dim GLString As String


            ' A "./" prefix is taken as relative to the application base directory; for example
            ' "./data/co1" becomes the base directory followed by "data\co1", with forward slashes
            ' turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")

            End If

            ' A non-blank value with no backslash is read as a dotted name, so "data.co1" becomes
            ' "data\co1", while a bare "co1" becomes "\co1", the root of the current drive.
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")

            End If

            ' An empty folder falls back to the fixed default folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            Dim Pbsdb As Access.Dao.Database = Nothing
            Dim PboDatabase As Access.Dao.Database = Nothing

            ' Every failure from here on, including the thrown date error, ends in the Catch
            ' below, so the caller gets a string and never an exception.
            Try
                ' Only date values may be placed into the SQL statements
                If Not IsDate(GLFromDate) Or (GLToDate > "" AndAlso Not IsDate(GLToDate)) Then Throw New Exception("Invalid date")

                ' Both files are opened with the same dbPwd password, and nothing is read from
                ' PBO.Mdb unless Activated999 is set.
                Pbsdb = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
                PboDatabase = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)


                ' This is an optimisation to read only once.
                Businfoset = Pbsdb.OpenRecordset("BusInfo")
                ' Activated999 chooses which file holds Pbstrans and Stktrans for every Execute
                ' below, while GLTrn, GLGrph and the ledger tables are always taken from PBS.Mdb.
                Activated999 = CBool(Businfoset.Fields("Activated999").Value)
                Businfoset.Close()

                ' Resetting moves rows from GLStatus 'GLC' back to 'PBS' and clears their GLBatch,
                ' then removes the matching GLC rows from GLTrn, so the same date range is treated
                ' alike in both tables.
                If RePostTrading Then
                    ' The GLStatus index is dropped first and recreated at the end

                    SQLString = "DROP Index GLStatus on PBSTRANS"
                    If Activated999 Then
                        PboDatabase.Execute(SQLString)
                    Else
                        Pbsdb.Execute(SQLString)
                    End If

                    ' With a To date both ends are inclusive, but without one the filter is
                    ' strictly after GLFromDate, so rows due on the From date itself are left
                    ' untouched.
                    If GLToDate > "" Then
                        SQLString = "Update Pbstrans Set GLStatus = 'PBS', GLBatch=0 Where Duedate>=#" & GLFromDate & "# and  Duedate<=#" & GLToDate & "# and GLSTATUS = 'GLC' "
                        If SalesOnly Then SQLString &= " and ID Like 'IE*'"
                        If Activated999 Then
                            PboDatabase.Execute(SQLString)
                        Else
                            Pbsdb.Execute(SQLString)
                        End If

                        If Not SalesOnly Then
                            ' Do the Stock Take
                            SQLString = "UPDATE Stktrans Set GLSTATUS = 'PBS', Reference = 'STOCKTAKE+' where " & _
                                            "(Reference = 'STOCKTAKE' and GLSTATUS='GLC' and Duedate>=#" & GLFromDate & "# and Duedate<=#" & GLToDate & "#)"
                            If Activated999 Then
                                PboDatabase.Execute(SQLString)
                            Else
                                Pbsdb.Execute(SQLString)
                            End If
                        End If

                    Else

                        SQLString = "Update Pbstrans Set GLStatus = 'PBS', GLBatch=0 Where Duedate>#" & GLFromDate & "# and GLSTATUS = 'GLC' "
                        If Activated999 Then
                            PboDatabase.Execute(SQLString)
                        Else
                            Pbsdb.Execute(SQLString)
                        End If

                        ' Do the Stock Take
                        SQLString = "UPDATE Stktrans Set GLSTATUS = 'PBS', Reference = 'STOCKTAKE+' where " & _
                                        "(Reference = 'STOCKTAKE' and GLSTATUS='GLC' and Duedate>#" & GLFromDate & "#)"
                        If Activated999 Then
                            PboDatabase.Execute(SQLString)
                        Else
                            Pbsdb.Execute(SQLString)
                        End If

                    End If

                    ' Recreate the GLStatus index
                    SQLString = "CREATE Index GLStatus on Pbstrans(GLStatus)"
                    If Activated999 Then
                        PboDatabase.Execute(SQLString)
                    Else
                        Pbsdb.Execute(SQLString)
                    End If

                    ' Get the list of indexes for GLTRN
                    Dim IndexNames As New List(Of String)
                    Dim IndexSQL As New List(Of String)
                    Dim IndexUnique As New List(Of Boolean)
                    Dim IndexPrimary As New List(Of Boolean)
                    Dim indx As Access.Dao.Index
                    Dim SQLStrings As String = ""
                    Dim fld As Access.Dao.Field

                    If Not SalesOnly Then
                        ' Every GLTrn index except the one named duedate (checked without regard
                        ' to case) is recorded and then dropped, so the DueDate index stays in
                        ' place while the delete below runs.
                        For Each indx In Pbsdb.TableDefs("GLTrn").Indexes
                            If LCase(indx.Name) <> "duedate" Then
                                IndexNames.Add(indx.Name)
                                SQLStrings = ""
                                For Each fld In indx.Fields
                                    If SQLStrings > "" Then SQLStrings &= ","
                                    SQLStrings &= fld.Name
                                Next
                                IndexSQL.Add(SQLStrings)
                                IndexUnique.Add(indx.Unique)
                                IndexPrimary.Add(indx.Primary)

                                SQLString = "DROP Index " & indx.Name & " on GLTrn"
                                Pbsdb.Execute(SQLString)
                            End If
                        Next
                    End If

                    ' Clear the GLTRN File
                    If GLToDate > "" Then
                        ' The delete uses the same inclusive or strictly-after date rule as the
                        ' Pbstrans reset, and removes only rows with GLSTATUS GLC.
                        SQLString = "Delete * from GLTrn where Duedate>=#" & GLFromDate & "# and " & _
                                    "Duedate<=#" & GLToDate & "# and GLSTATUS= 'GLC' "
                        If SalesOnly Then SQLString &= " and ID like 'GJI*' "
                    Else
                        SQLString = "Delete * from GLTrn where Duedate>#" & GLFromDate & "# and GLSTATUS= 'GLC' "
                    End If
                    Pbsdb.Execute(SQLString)

                    If Not SalesOnly Then
                        ' indxNum walks the parallel lists in step with IndexNames; for example a
                        ' unique primary index PrimaryKey on ID and GLCode is rebuilt as "CREATE
                        ' UNIQUE Index PrimaryKey on GLTrn(ID,GLCode) WITH PRIMARY".
                        Dim indxNum As Integer = 0
                        ' Re-Establish the Indexes
                        For Each NewIndx As String In IndexNames
                            ' Re-establish the index
                            SQLString = "CREATE " & If(IndexUnique(indxNum), "UNIQUE ", "") & "Index " & NewIndx & " on GLTrn(" & IndexSQL(indxNum) & ")" & If(IndexPrimary(indxNum), " WITH PRIMARY", "")
                            Pbsdb.Execute(SQLString)
                            indxNum += 1
                        Next
                    End If

                End If

                ' These are opened as tables with an Index set, because Seek only works on a table
                ' recordset with a current index; GLSet is keyed on GLCode and GLTypeSet on
                ' GLType.
                GLTypeSet = Pbsdb.OpenRecordset("GLType")
                GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
                GLSet = Pbsdb.OpenRecordset("GLedger")
                GLSet.Index = "GLCode"
                GLTypeSet.Index = "GLType"

                ' MoveFirst raises a DAO error if GLInfo has no rows, and that error is reported
                ' through the Catch below.
                GLInfoSet.MoveFirst()
                ' Whole months are read, as whole months are zeroed below.
                SQLString = "Select * from GLTRN where (Year(DueDate)*12+Month(DueDate)) >= " & CStr(Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate)))
                If GLToDate > "" Then SQLString &= " and (Year(DueDate)*12+Month(DueDate)) <= " & CStr(Year(CDate(GLToDate)) * 12 + Month(CDate(GLToDate)))
                SQLString &= " Order By DueDate"

                GLTrnSet = Pbsdb.OpenRecordset(SQLString)
                ' All seven figures are cleared only for rows from the From month onward (up to
                ' the To month when one is given), and rows for earlier months keep their values,
                ' so the replay below adds onto zeroes.
                SQLString = "Update GLGrph Set pmt=0,inv=0,rcpt=0,jnl=0,nett=0,openbal=0,balance=0"
                ' Need to ensure the GLgrph is set before the GLFrom date.
                If GLToDate > "" Then
                    SQLString &= " where (Year*12+Month) >= " & CStr(Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate)))
                    SQLString &= " and  (Year*12+Month) <= " & CStr(Year(CDate(GLToDate)) * 12 + Month(CDate(GLToDate)))
                Else
                    SQLString &= " where (Year*12+Month) >= " & CStr(Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate)))
                End If
                Pbsdb.Execute(SQLString)

                ' The Seek below passes code, month and year in that order, which is the key order
                ' this GLCode index is expected to have.
                GLGrphSet = Pbsdb.OpenRecordset("GLGrph")
                GLGrphSet.Index = "GLCode"
                Dim AddCount As Integer = 0
                Dim EditCount As Integer = 0

                If Not GLTrnSet.EOF Then
                    GLTrnSet.MoveFirst()

                    GLFigure = 0.0#
                    Debit = 0.0#
                    Credit = 0.0#

                    While GLTrnSet.EOF = False
                        ' Data from GLTrn is used to recreate the GLGrph File.
                        GLString = GLTrnSet.Fields("GLCode").Value & ""
                        ' A GLTrn code missing from GLedger throws at the Else below and stops the
                        ' rebuild at that row, and GLGrph rows already written stay as they are.
                        GLSet.Seek("=", GLString)

                        If GLSet.NoMatch = False Then


                            ' Do Null Tests To ensure Zero values when addressing empty fields in tables.

                            ' Find GLGrph Record
                            ' update nett, jnl, inv etc

                            TransType = GLTrnSet.Fields("TrnType").Value & ""
                            GLYear = Year(CDate(GLTrnSet.Fields("DueDate").Value & ""))
                            GLMonth2 = Month(CDate(GLTrnSet.Fields("DueDate").Value & ""))

                            GLGrphSet.Seek("=", GLString, GLMonth2, GLYear)
                            ' When no summary row exists for that code, month and year, a new row
                            ' is added and its three key fields are set; otherwise the found row
                            ' is edited, and a False result from either helper becomes an
                            ' exception carrying errorMessage.
                            If GLGrphSet.NoMatch Then
                                If AddNewRec(GLGrphSet) = False Then Throw New Exception(errorMessage)

                                GLGrphSet.Fields("GLCode").Value = GLString
                                GLGrphSet.Fields("Year").Value = GLYear
                                GLGrphSet.Fields("Month").Value = GLMonth2
                                AddCount += 1
                            Else
                                If EditRec(GLGrphSet) = False Then Throw New Exception(errorMessage)

                                EditCount += 1
                            End If

                            ' Both flags start True, but a type missing from GLType throws, so
                            ' they are only ever used after being read from the table.
                            GLTypeSet.Seek("=", GLSet.Fields("Type").Value & "")
                            GLtypeisDebit = True
                            GLTypeIsBS = True
                            If GLTypeSet.NoMatch = False Then
                                GLtypeisDebit = CBool(GLTypeSet.Fields("Debit").Value)
                                GLTypeIsBS = CBool(GLTypeSet.Fields("BS").Value)
                            Else
                                Throw New Exception("GLType:" & Trim(GLSet.Fields("Type").Value & "") & " not found")
                            End If

                            ' The first two characters of the transaction ID choose the bucket,
                            ' and only the GJ, CP, CI and CR prefixes change any figure.
                            TempString = Mid(CStr(GLTrnSet.Fields("ID").Value), 1, 2)
                            Select Case TempString
                                Case "GJ"
                                    ' Nett and Jnl are signed by the account's nature; a line with
                                    ' Debit 100 and Credit 0 adds 100 on a debit-type account but
                                    ' subtracts 100 on a credit-type one.
                                    If GLtypeisDebit Then
                                        GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") - Val(GLTrnSet.Fields("Credit").Value & "")
                                        GLGrphSet.Fields("Jnl").Value = Val(GLGrphSet.Fields("Jnl").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") - Val(GLTrnSet.Fields("Credit").Value & "")
                                    Else
                                        GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") - Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                        GLGrphSet.Fields("Jnl").Value = Val(GLGrphSet.Fields("Jnl").Value & "") - Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                    End If

                                    If UpdateRec(GLGrphSet) = False Then Throw New Exception(errorMessage)

                                ' Nett follows the same signed rule as journals, but Pmt, Inv and
                                ' Rcpt add Debit plus Credit, so they build up unsigned gross
                                ' totals. For example, a CP line with Credit 50 on a debit-type
                                ' account gives Nett -50 but Pmt +50.
                                Case "CP", "CI", "CR"

                                    If GLtypeisDebit Then
                                        GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") - Val(GLTrnSet.Fields("Credit").Value & "")
                                        If TempString = "CP" Then
                                            GLGrphSet.Fields("Pmt").Value = Val(GLGrphSet.Fields("Pmt").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                        End If
                                        If TempString = "CI" Then
                                            GLGrphSet.Fields("Inv").Value = Val(GLGrphSet.Fields("Inv").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                        End If
                                        If TempString = "CR" Then
                                            GLGrphSet.Fields("Rcpt").Value = Val(GLGrphSet.Fields("Rcpt").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "")
                                        End If
                                    Else
                                        GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") - Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                        If TempString = "CP" Then
                                            GLGrphSet.Fields("Pmt").Value = Val(GLGrphSet.Fields("Pmt").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                        End If
                                        If TempString = "CI" Then
                                            GLGrphSet.Fields("Inv").Value = Val(GLGrphSet.Fields("Inv").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                        End If
                                        If TempString = "CR" Then
                                            GLGrphSet.Fields("Rcpt").Value = Val(GLGrphSet.Fields("Rcpt").Value & "") + Val(GLTrnSet.Fields("Debit").Value & "") + Val(GLTrnSet.Fields("Credit").Value & "")
                                        End If
                                    End If

                                    If UpdateRec(GLGrphSet) = False Then Throw New Exception(errorMessage)

                            End Select
                        Else
                            Throw New Exception("No matching GLCode -" & GLString)

                        End If

                        GLTrnSet.MoveNext()
                    End While

                End If

                ' Everything is closed, including both database handles, before UpdateGLBalance is
                ' run with the same folder.
                GLGrphSet.Close()
                GLTrnSet.Close()
                GLTypeSet.Close()
                GLInfoSet.Close()
                GLSet.Close()

                Pbsdb.Close()
                Pbsdb = Nothing
                PboDatabase.Close()
                PboDatabase = Nothing

                ' Now Rebuild the Balances.
                UpdateGLBalance(DBLocation, "ALL", True)
                ' "Success" is returned once UpdateGLBalance has been called with "ALL" and True,
                ' and callers tell success from failure by the leading "!" set in the handler
                ' below.
                Return "Success"

            Catch ex As Exception
                ' Either database handle may still be Nothing here if the failure came before or
                ' during opening.
                PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
                closeDB(PboDatabase)
                closeDB(Pbsdb)
                ' The "!" prefix marks the result as an error message rather than "Success".
                Return "!" & ex.Message

            End Try

        End If

    End Function

    ''' <summary>
    ''' Opens PBS.Mdb into the shared Pbsdb variable, which is separate from the local Pbsdb of the
    ''' same name in GLReBuild, and sets up the shared recordsets that other members rely on. It
    ''' returns True only after every open succeeds, and only then sets recordsetsOpened. On failure
    ''' it logs the error, copies the message into errorMessage and returns False.
    ''' </summary>
    Private Function OpenRecordsets(ByVal GLLocation As String, ByVal Trading As Boolean) As Boolean
        Try
            Pbsdb = DBEngine.OpenDatabase(GLLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            Infoset = Pbsdb.OpenRecordset("Info")
            ' Each info table is moved to its first row, so later reads of its fields see that
            ' row, and a table with no rows makes MoveFirst fail into the Catch.
            Infoset.MoveFirst()
            Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
            Pbsinfoset.MoveFirst()
            Businfoset = Pbsdb.OpenRecordset("BusInfo")
            Businfoset.MoveFirst()
            GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
            ' GLInfo is opened twice, into GLInfoSet and GLCTRLInfoSet, which gives two
            ' independent cursors over the same table.
            GLCTRLInfoSet = Pbsdb.OpenRecordset("GLInfo")
            GLSet = Pbsdb.OpenRecordset("Gledger")
            GLSet.Index = "GLCode"
            GLTrnSet = Pbsdb.OpenRecordset("GlTrn")
            ' GLTrnSet is keyed on IDGlCode here, unlike the date-ordered query that GLReBuild
            ' uses.
            GLTrnSet.Index = "IDGlCode"
            GLGrphSet = Pbsdb.OpenRecordset("GlGrph")
            GLGrphSet.Index = "GLCode"
            GLTypeSet = Pbsdb.OpenRecordset("GLType")
            GLTypeSet.Index = "GLType"

            ' CDate fails on a Null or unreadable GLDate, and that failure is handled like any
            ' other open error.
            PBSDateDT = CDate(GLInfoSet.Fields("GLDate").Value)

            If Trading Then
                ' With Trading set, PBO.Mdb is opened into Pbodb, but Customer, Supplier and
                ' CsgnArea are still read from PBS.Mdb.
                Pbodb = DBEngine.OpenDatabase(GLLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
                CustSet = Pbsdb.OpenRecordset("Customer")
                CustSet.Index = "CustCode"
                SuppSet = Pbsdb.OpenRecordset("Supplier")
                SuppSet.Index = "SuppCode"

                CsgnSet = Pbsdb.OpenRecordset("CsgnArea")
                CsgnSet.Index = "Area"

                ' Activated999 is refreshed only on this Trading path, so without Trading it keeps
                ' whatever value it already had.
                Activated999 = CBool(Businfoset.Fields("Activated999").Value)

            End If

            recordsetsOpened = True
            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False

        End Try

    End Function

End Class
