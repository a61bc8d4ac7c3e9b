' Posts pending PBSTRANS transactions to the general ledger. It selects rows with GLStatus 'PBS'
' that are not suspended and not of type CG, QT or CO: either the one row for trnID, or all of
' them in DueDate, ID order, or a limited batch. Each row is sent by trntype to a per-type update
' routine, on either an accrual or a cash-basis path. Every routine returns a string, and one
' starting with "!" is thrown so the Catch block logs it, closes the recordsets and returns "!"
' plus the message. After the loop, cash-basis runs clear the 'PBS' marker, then the KM and ST
' routines and GLBalance run unless the batch was cut short. PbsSet, cnt, lastDate, GLDivision and
' errorMessage are class-level state shared with those routines.
Imports System.Data.SqlClient
Imports System.EventArgs
Imports Microsoft.Office.Interop
Imports Microsoft.Reporting.WebForms
Friend Partial Class UpdateGL
    ''' <summary>
    ''' trnID limits the run to one transaction and is also passed to every routine; maxRecords 0
    ''' means no limit; exrate is passed unchanged to each routine; MultiGL lets a row through the
    ''' GLStatus test inside the loop.
    ''' </summary>
    Public Function GLPostTrn(ByVal dbLocation As String, Optional ByVal trnID As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal exrate As Single = 1, Optional ByVal MultiGL As Boolean = False) As String
        Try
            Dim sw As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch
            sw.Start()
            Dim out As Boolean = False
            Dim postedIDs As New List(Of String)
            ' The info recordsets and databases read below are used only after this call, and
            ' closeRecordSets(True) is called on both the success and error paths to match it.
            OpenRecordsets(dbLocation, True)
            ' A string compared greater than "" is true for any non-empty id; single quotes in the
            ' id are doubled so the id stays inside the SQL literal.
            If trnID > "" Then
                strSQL = "select * from PBSTRANS where id = '" & Replace(trnID, "'", "''") & "' and (GLStatus = 'PBS' and Suspended = False and trntype<>'CG' and trntype<>'QT' and trntype<>'CO') Order By DueDate,ID"
            Else
                If maxRecords = 0 Then
                    strSQL = "select * from PBSTRANS where (GLStatus = 'PBS' and Suspended = False and trntype<>'CG' and trntype<>'QT' and trntype<>'CO') Order By DueDate,ID"
                Else
                    ' One extra row is requested so the loop can tell whether rows remain, e.g.
                    ' maxRecords 5 selects the top 6.
                    strSQL = "select top " & Str(maxRecords + 1) & " * from PBSTRANS where (GLStatus = 'PBS' and Suspended = False and trntype<>'CG' and trntype<>'QT' and trntype<>'CO') Order By DueDate,ID"
                End If
            End If
            ' Activated999 decides which database the transactions are read from here and which
            ' one the cash-basis clearing below updates.
            Activated999 = Businfoset.Fields("Activated999").Value
            If Activated999 Then
                PbsSet = Pbodb.OpenRecordset(strSQL)
            Else
                PbsSet = Pbsdb.OpenRecordset(strSQL)
            End If
            sw.Stop()
            sw.Start()
            Dim GLDate As Date
            GLDate = GLInfoSet.Fields("GLDate").Value
            If PbsSet.RecordCount > 0 Then
                ' With DAO, RecordCount is only complete after moving to the last row; moving back
                ' to the first row restores the start for the loop.
                PbsSet.MoveLast()
                PbsSet.MoveFirst()
                cnt = 0
                Do Until PbsSet.EOF
                    cnt = cnt + 1
                    ' This uses the class-level cnt, reset before the loop. One row past maxRecords
                    ' is selected; with maxRecords 5, rows 1 to 5 are posted, and a sixth row ends
                    ' the loop and the caller is told to post again.
                    If trnID = "" And maxRecords > 0 And cnt > maxRecords Then
                        out = True
                        Exit Do
                    End If
                    ' Set after the batch check, so on a cut-short run it holds the due date of
                    ' the last posted row, not of the extra row.
                    lastDate = Trim(PbsSet.Fields("DueDate").Value)
                    If PbsSet.Fields("GLStatus").Value = "PBS" Or MultiGL = True Then
                        ' Reset for every row so a division found for one row's consignment area
                        ' is not carried to the next. It is set only when consignment stats are
                        ' on, Area is non-empty, the Seek finds a match and its GLDiv is
                        ' non-empty.
                        GLDivision = "" 'reset gl division
                        If Businfoset.Fields("Csgnstats").Value = True And Len(Trim(PbsSet.Fields("Area").Value & "")) > 0 Then
                            CsgnSet.Seek("=", Trim(PbsSet.Fields("Area").Value & ""))
                            If CsgnSet.NoMatch = False Then
                                If Len(Trim(CsgnSet.Fields("GLDiv").Value & "")) > 0 Then
                                    GLDivision = Trim(CsgnSet.Fields("GLDiv").Value & "")
                                End If
                            End If
                        End If
                        ' Accrual basis posts GI, SP, CR, IE, CC, TI, internal and JN rows. Cash
                        ' basis posts only SP and receipt rows here, and its other rows are marked
                        ' by the bulk update after the loop.
                        If Pbsinfoset.Fields("GLCashBasis").Value = False Then
                            ' GI rows entered from GIM go to GImportUpdate; other GI rows are
                            ' skipped when the invoice number is "DEL DKT".
                            If PbsSet("trntype").Value = "GI" Then
                                'Purchase order will be handled with invoice
                                'from Version 13.
                                If Trim(PbsSet.Fields("Enteredfrom").Value & "") = "GIM" Then
                                    Dim s1 As String = GImportUpdate(exrate, trnID)
                                    ' A routine signals failure with a leading "!", and the
                                    ' exception carries that text to the Catch block, whose result
                                    ' then starts with "!!".
                                    If Mid(s1, 1, 1) = "!" Then
                                        Throw New System.Exception(s1)
                                    End If
                                Else
                                    If PbsSet.Fields("Suspended").Value = False And Trim(PbsSet("Invno").Value & "") <> "DEL DKT" Then
                                        Dim s1 As String
                                        s1 = GIUpdate(exrate, trnID)
                                        If Mid(s1, 1, 1) = "!" Then
                                            Throw New System.Exception(s1)
                                        End If
                                    End If
                                End If
                            End If
                            If PbsSet("trntype").Value = "SP" Then
                                Dim s1 As String
                                s1 = SPUpdate(exrate, trnID)
                                If Mid(s1, 1, 1) = "!" Then
                                    Throw New System.Exception(s1)
                                End If
                            End If
                            ' An IE row also counts as a receipt when InvReceipt is off and
                            ' pmtmethod is 1 to 8. For example, pmtmethod "3" gives Val 3 and goes
                            ' through CRUpdate, and if the row is not Internal it also goes
                            ' through IEUpdate below.
                            If PbsSet("trntype").Value = "CR" Or (Pbsinfoset.Fields("InvReceipt").Value = False And PbsSet("trntype").Value = "IE" And Val(PbsSet.Fields("pmtmethod").Value & "") > 0 And Val(PbsSet.Fields("pmtmethod").Value & "") < 9) Then
                                ' A POS receipt whose reference reads "cash out" in any case is
                                ' posted by CPUpdate instead of CRUpdate.
                                If PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR" And LCase(PbsSet.Fields("Reference").Value & "") = "cash out" Then
                                    'update change and store
                                    Dim s1 As String
                                    s1 = CPUpdate(exrate, trnID)
                                    If Mid(s1, 1, 1) = "!" Then
                                        Throw New System.Exception(s1)
                                    End If
                                Else
                                    Dim s1 As String
                                    s1 = CRUpdate(exrate, trnID)
                                    If Mid(s1, 1, 1) = "!" Then
                                        Throw New System.Exception(s1)
                                    End If
                                End If
                            End If
                            ' Internal IE rows skip this call and are handled by the internal
                            ' branch below.
                            If PbsSet("trntype").Value = "IE" And PbsSet.Fields("Internal").Value = False Then
                                Dim s1 As String
                                s1 = IEUpdate(exrate, trnID, False)
                                If Mid(s1, 1, 1) = "!" Then
                                    Throw New System.Exception(s1)
                                End If
                            End If
                            If PbsSet("trntype").Value = "CC" Then
                                Dim s1 As String
                                s1 = CCUpdate(exrate, trnID)
                                If Mid(s1, 1, 1) = "!" Then
                                    Throw New System.Exception(s1)
                                End If
                            End If

                            ' Covers TI rows and every internal row except GI. Rows entered from
                            ' WI go to IEInternalUpdate, and the rest go to TIUpdate.
                            If PbsSet("trntype").Value = "TI" Or (PbsSet.Fields("Internal").Value = True And PbsSet("trntype").Value <> "GI") Then
                                If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "WI" Then
                                    Dim s1 As String
                                    s1 = IEInternalUpdate(exrate, trnID)
                                    If Mid(s1, 1, 1) = "!" Then
                                        Throw New System.Exception(s1)
                                    End If
                                Else
                                    Dim s1 As String
                                    s1 = TIUpdate(exrate, trnID)
                                    If Mid(s1, 1, 1) = "!" Then
                                        Throw New System.Exception(s1)
                                    End If
                                End If

                            End If
                            If PbsSet("trntype").Value = "JN" Then
                                Dim s1 As String
                                s1 = JNUpdate(exrate, trnID)
                                If Mid(s1, 1, 1) = "!" Then
                                    Throw New System.Exception(s1)
                                End If
                            End If
                        Else
                            ' Cash-basis SP rows use their own routine; receipt rows follow the
                            ' same CR, IE and POS cash-out rules as the accrual path.
                            If PbsSet("trntype").Value = "SP" Then
                                Dim s1 As String
                                s1 = CashBasisSPUpdate(exrate, trnID)
                                If Mid(s1, 1, 1) = "!" Then
                                    Throw New System.Exception(s1)
                                End If
                            End If
                            If PbsSet("trntype").Value = "CR" Or (Pbsinfoset.Fields("InvReceipt").Value = False And PbsSet("trntype").Value = "IE" And Val(PbsSet.Fields("pmtmethod").Value & "") > 0 And Val(PbsSet.Fields("pmtmethod").Value & "") < 9) Then
                                If PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR" And LCase(PbsSet.Fields("Reference").Value & "") = "cash out" Then
                                    'update change and store
                                    Dim s1 As String
                                    s1 = CPUpdate(exrate, trnID)
                                    If Mid(s1, 1, 1) = "!" Then
                                        Throw New System.Exception(s1)
                                    End If
                                Else
                                    Dim s1 As String
                                    s1 = CashBasisCRUpdate(exrate, trnID)
                                    If Mid(s1, 1, 1) = "!" Then
                                        Throw New System.Exception(s1)
                                    End If
                                End If
                            End If

                        End If
                    End If
                    ' Every row the loop reaches is recorded, including rows whose type matched no
                    ' routine; the list is used only for cash-basis clearing on a cut-short run.
                    postedIDs.Add(PbsSet.Fields("ID").Value & "")

                    PbsSet.MoveNext()
                Loop
                ' On runs not limited to one id, cash basis clears the marker in bulk for every
                ' row still at 'PBS' in the chosen database; when the batch limit cut the run
                ' short, only for the rows reached in this batch.
                If trnID = "" Then
                    If Pbsinfoset.Fields("GLCashBasis").Value = True Then
                        If out Then
                            ' One parameterised query is built and then run once per recorded id.
                            ' An empty name makes the DAO QueryDef temporary, so it is not saved
                            ' in the database.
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
            ' KM and ST run only when the batch was not cut short; for a single id, each runs only
            ' when the id begins with its own prefix.
            If out = False Then

                If trnID = "" Or Mid(trnID, 1, 2) = "KM" Then

                    Dim s1 As String
                    s1 = KMUpdate(exrate, trnID)
                    If Mid(s1, 1, 1) = "!" Then
                        Throw New System.Exception(s1)
                    End If
                End If
                'continuous invoice costing
                If trnID = "" Or Mid(trnID, 1, 2) = "ST" Then
                    Dim s1 As String
                    s1 = STUpdate(exrate, trnID)
                    If Mid(s1, 1, 1) = "!" Then
                        Throw New System.Exception(s1)
                    End If
                End If
            End If
            ' The transaction recordset is closed before GLBalance runs.
            PbsSet.Close()
            If out = False Then
                If trnID = "" Then

                    'glbalance routine performance improvment
                    GLBalance(dbLocation, "ALL", True)

                End If
            End If
            closeRecordSets(True)
            ' "Success:PostAgain" tells the caller that rows beyond maxRecords were left for
            ' another call.
            If out = False Then
                Return "Success"
            Else
                Return "Success:" & "PostAgain"
            End If
        Catch exp As Exception
            ' The log entry is tagged with the class and method name, and the message is also kept
            ' in the class-level errorMessage.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, exp.Message)
            errorMessage = exp.Message
            Try
                ' Closing is wrapped and its errors ignored because the failure may have happened
                ' before PbsSet was opened or after it was closed.
                If PbsSet IsNot Nothing Then PbsSet.Close()
            Catch
            End Try
            closeRecordSets(True)
            Return "!" & errorMessage
        End Try
    End Function
End Class
