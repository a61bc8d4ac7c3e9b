' Posts pending transactions from PBSTRANS to the general ledger. It selects rows whose GLStatus
' is 'PBS', that are not suspended and whose type is not CG, QT or CO. It takes one row by id, all
' such rows, or the first maxRecords rows ordered by DueDate then ID. Each row can append trace
' lines to TrackGLSales.log, then is routed by trntype and flags to per-type update methods, on
' accrual or cash-basis rules. Those methods report failure with a leading "!", which is rethrown
' and turned into the return value. Class fields such as PbsSet, GLDivision, lastDate and cnt are
' set before each call. KM and ST updates and GLBalance run only once no batch limit has stopped
' the run, and "Success:PostAgain" asks the caller to call again.
Imports System.IO
Imports GemBox.Spreadsheet

Partial Friend Class UpdateGL

    ''' <summary>
    ''' An empty trnID means a full or batched run, and maxRecords = 0 means no batch limit. The
    ''' result is "Success", "Success:PostAgain" or a message starting with "!".
    ''' </summary>
    Public Function GLPostTrn(ByVal dbLocation As String, Optional ByVal trnID As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal exrate As Single = 1, Optional ByVal MultiGL As Boolean = False) As String
        Dim returnValue As String
        Dim glDate As Date
        Dim postAgain As Boolean
        Dim postResult As String
        Dim sw As Stopwatch
        Dim glID As String
        Dim logLine As String
        Dim logFields As List(Of String)
        Dim writer As StreamWriter
        Dim postedIDs As List(Of String)
        Try
            sw = New Stopwatch
            sw.Start()
            postAgain = False
            postedIDs = New List(Of String)
            ' Opens the shared recordsets read below, such as Businfoset, GLInfoSet, Pbsinfoset
            ' and CsgnSet. Both the success and error paths close them with closeRecordSets(True).
            OpenRecordsets(dbLocation, True)
            ' A non-empty string compares greater than "", so this picks the single-id query. It
            ' still applies the status filters, so an already posted or suspended id returns no
            ' rows.
            If trnID > "" Then
                strSQL = "select * from PBSTRANS where id = '" & Replace(trnID, "'", "''") & "' and (GLStatus = 'PBS' and Suspended = False and trntype<>'CG' and trntype<>'QT' and trntype<>'CO') Order By DueDate,ID"
            ElseIf maxRecords = 0 Then
                strSQL = "select * from PBSTRANS where (GLStatus = 'PBS' and Suspended = False and trntype<>'CG' and trntype<>'QT' and trntype<>'CO') Order By DueDate,ID"
            Else
                strSQL = "select top " & Str(maxRecords) & " * from PBSTRANS where (GLStatus = 'PBS' and Suspended = False and trntype<>'CG' and trntype<>'QT' and trntype<>'CO') Order By DueDate,ID"
            End If
            ' Activated999 chooses which database supplies the transactions. The status-clearing
            ' updates after the loop follow the same choice, but the tracking lookup always uses
            ' Pbsdb.
            Activated999 = CBool(Businfoset.Fields("Activated999").Value)
            If Activated999 Then
                PbsSet = Pbodb.OpenRecordset(strSQL)
            Else
                PbsSet = Pbsdb.OpenRecordset(strSQL)
            End If
            sw.Stop()
            sw.Start()
            glDate = CDate(GLInfoSet.Fields("GLDate").Value)
            postResult = ""
            ' MoveLast then MoveFirst fills the DAO record count and returns to the first row
            ' before the loop.
            If PbsSet.RecordCount > 0 Then
                PbsSet.MoveLast()
                PbsSet.MoveFirst()
                Do While Not PbsSet.EOF
                    cnt = cnt + 1
                    ' The log file existing is the only switch for tracking. The inner Try
                    ' swallows any error, so tracking can never stop a row from posting.
                    If File.Exists(dbLocation & "\TrackGLSales.log") Then
                        Try
                            If PbsSet.Fields("trntype").Value = "IE" And PbsSet.Fields("Internal").Value = False Then
                                ' Builds the GLTrn id as "GJI" followed by the row's DueDate as
                                ' six digits, day, month and two-digit year.
                                glID = "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                                GLTrack = Pbsdb.OpenRecordset("Select * from GLTrn where id = '" & glID & "'")
                                If GLTrack.RecordCount > 0 Then
                                    GLTrack.MoveLast()
                                    GLTrack.MoveFirst()
                                    ' Opens the log for append while letting other processes read
                                    ' it. Using disposes the stream even if a write fails.
                                    Using fs As New FileStream(dbLocation & "\TrackGLSales.log", FileMode.Append, FileAccess.Write, FileShare.Read)
                                        writer = New StreamWriter(fs)
                                        logFields = New List(Of String)
                                        logLine = ""
                                        Do While Not GLTrack.EOF
                                            logFields.Clear()
                                            ' Each line holds 15 pipe-separated fields: the time
                                            ' of writing, the transaction's ID and Total, then 12
                                            ' columns of the matching GLTrn row.
                                            logFields.Add(Format(Now, "dd/MM/yyyy HH:mm:ss"))
                                            logFields.Add(PBS.xTrim(PbsSet.Fields("ID").Value))
                                            logFields.Add(PBS.xTrim(PbsSet.Fields("Total").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("UID").Value))
                                            logFields.Add(PBS.xTrim(Format(GLTrack.Fields("DueDate").Value, "dd/MM/yyyy")))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("ID").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("Batch").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("GLCode").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("Reference").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("Debit").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("Credit").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("Lne").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("TransID").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("Presented").Value))
                                            logFields.Add(PBS.xTrim(GLTrack.Fields("EnteredFrom").Value))
                                            logLine = String.Join("|", logFields)
                                            writer.WriteLine(logLine)
                                            GLTrack.MoveNext()
                                        Loop
                                        writer.Flush()
                                        writer.Close()
                                    End Using
                                End If
                                ' Closed even when no GLTrn row matched, since the recordset was
                                ' opened either way.
                                GLTrack.Close()
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    lastDate = Trim(PbsSet.Fields("DueDate").Value)
                    ' The query already keeps only 'PBS' rows, so this holds for each row as read.
                    ' MultiGL forces the branch whatever the field's current value.
                    If PbsSet.Fields("GLStatus").Value = "PBS" Or MultiGL Then
                        ' Reset for every row so that a division found for one row's Area never
                        ' carries into the next.
                        GLDivision = ""
                        If Businfoset.Fields("Csgnstats").Value = True And Trim(PbsSet.Fields("Area").Value & "") > "" Then
                            ' DAO table-type Seek on the current index, with NoMatch reporting a
                            ' miss. Appending "" turns a Null Area or GLDiv into an empty string.
                            CsgnSet.Seek("=", Trim(PbsSet.Fields("Area").Value & ""))
                            If Not CsgnSet.NoMatch Then
                                If Trim(CsgnSet.Fields("GLDiv").Value & "") > "" Then GLDivision = Trim(CsgnSet.Fields("GLDiv").Value & "")
                            End If
                        End If
                        ' Accrual rules follow. On cash basis only SP rows and receipt-type rows
                        ' post; other types are left for the status clear after the loop.
                        If Pbsinfoset.Fields("GLCashBasis").Value = False Then
                            ' These checks are separate Ifs, not ElseIf, so one row can post more
                            ' than once. For example, an IE row with Internal False, InvReceipt
                            ' False and a payment method accepted for "9,S" goes through CRUpdate
                            ' and then IEUpdate, in that order.
                            If PbsSet.Fields("trntype").Value = "GI" Then
                                If Trim(PbsSet.Fields("Enteredfrom").Value & "") = "GIM" Then
                                    postResult = GImportUpdate(exrate, trnID)
                                    ' A leading "!" from an update method is raised here. The
                                    ' outer Catch adds another "!", so the returned text starts
                                    ' with "!!".
                                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                Else
                                    If PbsSet.Fields("Suspended").Value = False And Not Trim(PbsSet.Fields("Invno").Value & "") = "DEL DKT" Then
                                        postResult = GIUpdate(exrate, trnID)
                                        If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                    End If
                                End If
                            End If
                            If PbsSet.Fields("trntype").Value = "SP" Then
                                postResult = SPUpdate(exrate, trnID)
                                If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                            End If
                            If PbsSet.Fields("trntype").Value = "CR" Or (Pbsinfoset.Fields("InvReceipt").Value = False And PbsSet.Fields("trntype").Value = "IE" And PBS.isPaymentValid(PBS.xTrim(PbsSet.Fields("pmtmethod").Value), "9,S")) Then
                                ' POS rows of type CR whose Reference is "cash out" in any letter
                                ' case go to CPUpdate instead of the receipt update.
                                If PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR" And LCase(PbsSet.Fields("Reference").Value & "") = "cash out" Then
                                    postResult = CPUpdate(exrate, trnID)
                                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                Else
                                    ' NoReceiptIntegration suppresses ordinary receipts on accrual
                                    ' only; cash-out rows above and cash-basis receipts are not
                                    ' affected.
                                    If Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                                        postResult = CRUpdate(exrate, trnID)
                                        If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                    End If
                                End If
                            End If
                            If PbsSet.Fields("trntype").Value = "IE" And PbsSet.Fields("Internal").Value = False Then
                                postResult = IEUpdate(exrate, trnID, False)
                                If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                            End If
                            If PbsSet.Fields("trntype").Value = "CC" Then
                                postResult = CCUpdate(exrate, trnID)
                                If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                            End If
                            ' Internal rows of any type except GI take this path, as do TI rows.
                            ' Rows entered from "WI" use IEInternalUpdate instead of TIUpdate.
                            If PbsSet.Fields("trntype").Value = "TI" Or (PbsSet.Fields("Internal").Value = True And PbsSet.Fields("trntype").Value <> "GI") Then
                                If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "WI" Then
                                    postResult = IEInternalUpdate(exrate, trnID)
                                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                Else
                                    postResult = TIUpdate(exrate, trnID)
                                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                End If
                            End If
                            If PbsSet.Fields("trntype").Value = "JN" Then
                                postResult = JNUpdate(exrate, trnID)
                                If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                            End If
                        Else
                            If PbsSet.Fields("trntype").Value = "SP" Then
                                postResult = CashBasisSPUpdate(exrate, trnID)
                                If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                            End If
                            ' Same receipt selection as the accrual branch, except that "" rather
                            ' than "9,S" is passed to isPaymentValid, and no NoReceiptIntegration
                            ' check applies.
                            If PbsSet.Fields("trntype").Value = "CR" Or (Pbsinfoset.Fields("InvReceipt").Value = False And PbsSet.Fields("trntype").Value = "IE" And PBS.isPaymentValid(PBS.xTrim(PbsSet.Fields("pmtmethod").Value), "")) Then
                                If PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR" And LCase(PbsSet.Fields("Reference").Value & "") = "cash out" Then
                                    postResult = CPUpdate(exrate, trnID)
                                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                Else
                                    postResult = CashBasisCRUpdate(exrate, trnID)
                                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                                End If
                            End If
                        End If
                    End If
                    ' Records every row reached, whether or not any update matched it, for the
                    ' batch-limited status clear below.
                    postedIDs.Add(PbsSet.Fields("ID").Value & "")
                    ' cnt is a class field that this method never resets, so the count carries
                    ' over from earlier calls on the same instance. The check runs after the row
                    ' is posted: with maxRecords = 5 and cnt starting at 0, five rows post and the
                    ' fifth sets post again.
                    If trnID = "" And maxRecords > 0 And cnt >= maxRecords Then
                        postAgain = True
                        Exit Do
                    End If
                    PbsSet.MoveNext()
                Loop
                ' On a cash-basis full run, every row still marked PBS is cleared, not only the
                ' ones posted. Types with no cash-basis rule are therefore not picked up again.
                ' When a batch limit stopped the run, only the rows reached in this batch are cleared.
                If trnID = "" Then
                    If Pbsinfoset.Fields("GLCashBasis").Value = True Then
                        If postAgain Then
                            ' A temporary parameterised QueryDef, created with an empty name, runs
                            ' once per collected id. Only rows still marked 'PBS' are touched.
                            Dim clearQd As Microsoft.Office.Interop.Access.Dao.QueryDef = If(Activated999, Pbodb, Pbsdb).CreateQueryDef("", "PARAMETERS pID Text ( 255 ); Update pbstrans set GLStatus = Null where GLStatus ='PBS' and id = pID")
                            For Each postedID As String In postedIDs
                                clearQd.Parameters("pID").Value = postedID
                                clearQd.Execute()
                            Next
                        ElseIf Activated999 Then
                            Pbodb.Execute("Update pbstrans set GLStatus = Null where GLStatus ='PBS'")
                        Else
                            Pbsdb.Execute("Update pbstrans set GLStatus = Null where GLStatus ='PBS'")
                        End If
                    End If
                End If
            End If
            sw.Stop()
            ' KM and ST posting waits until the pending PBSTRANS rows are exhausted, so a batched
            ' run does it on its final call.
            If Not postAgain Then
                ' A single-id call whose id starts with "KM" or "ST" also runs the matching
                ' update.
                If trnID = "" Or Mid(trnID, 1, 2) = "KM" Then
                    postResult = KMUpdate(exrate, trnID)
                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                End If
                If trnID = "" Or Mid(trnID, 1, 2) = "ST" Then
                    ' STUpdate applies its own batch limit and can ask for another pass with
                    ' "POSTAGAIN", which also holds back GLBalance.
                    postResult = STUpdate(exrate, maxRecords, trnID)
                    If Mid(postResult, 1, 1) = "!" Then Throw New Exception(postResult)
                    If postResult = "POSTAGAIN" Then postAgain = True
                End If
            End If
            PbsSet.Close()
            If Not postAgain Then
                ' Rebalancing runs only at the end of a complete full run, never for a single-id
                ' call.
                If trnID = "" Then GLBalance(dbLocation, "ALL", True)
            End If
            closeRecordSets(True)
            If Not postAgain Then
                returnValue = "Success"
            Else
                returnValue = "Success:PostAgain"
            End If
        Catch ex As Exception
            ' Logs under the class and method name and keeps the message in errorMessage. It then
            ' closes PbsSet and the shared recordsets, as the success path does.
            PBS.LogError(Me.GetType().Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            returnValue = "!" & errorMessage
            closeRS(PbsSet)
            closeRecordSets(True)
        End Try
        ' A caller that gets "Success:PostAgain" is expected to call again with the same
        ' maxRecords. The cnt field keeps counting across calls on the same instance.
        Return returnValue
    End Function
End Class
