' Renames or merges a customer code throughout an Access database opened through DAO, then records
' the change so it can be replayed. After a write-lock check it opens pbs.mdb and confirms the
' source customer exists. Without merge, it renames the code in every related table. With merge,
' it folds the source customer's statistics into an existing target, repoints references and
' deletes the source rows. Both paths then increment BusInfo.LastPostingUID and, unless the post
' log is being replayed, append a one-line command to it carrying that number. Callers get
' "Success" or a message starting with "!".
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio

    ''' <summary>
    ''' mergeYN selects the path: False requires custTo to be unused, and True requires custTo to
    ''' exist already. DBLocation is the folder holding pbs.mdb, optionally starting with "./".
    ''' Every failure, whether a validation or an exception, returns text starting with "!" so
    ''' callers can test the first character.
    ''' </summary>
    Friend Function changeCustCode(ByVal custFrom As String, ByVal custTo As String, ByVal mergeYN As Boolean, ByVal DBLocation As String) As String
        '>>>> Create script of online updates and log it for use by offline procedures
        Dim scriptPBSpost As String = ""
        ' The log line built at the end writes "&" as "^", so a command replayed from the log
        ' arrives with "^" and is turned back into "&" here. "`" is likewise mapped to "<".
        custFrom = custFrom.Replace("^", "&").Replace("`", "<")
        custTo = custTo.Replace("^", "&").Replace("`", "<")
        ' Single quotes are doubled so the codes can sit inside SQL string literals, e.g. AB'C
        ' becomes AB''C. The unescaped forms are still needed for Seek and for the log line.
        Dim sqlCustFrom As String = custFrom.Replace("'", "''")
        Dim sqlCustTo As String = custTo.Replace("'", "''")
        Dim DBConn As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim lockStatus As String
            ' A lock status whose first character is "!" is passed back unchanged, before the
            ' database is opened.
            lockStatus = getLockStatus(DBLocation, "WRITE", "")
            If Mid(lockStatus, 1, 1) = "!" Then
                Return lockStatus
            End If

            Dim DBName As String = "pbs.mdb"

            ' The path is lowercased first, so the lowercased, expanded path is also what ends up
            ' in the log line.
            DBLocation = LCase(DBLocation)
            ' A "./" prefix is resolved against the application base directory and forward slashes
            ' become backslashes. For example, "./data" becomes the base directory followed by
            ' "data".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' Opened non-exclusive and writable, with the password appended to the connect string.
            DBConn = DBEngine.OpenDatabase(DBLocation & "\" & DBName, False, False, ";pwd=" & dbPwd)

            Dim rsX As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
            Dim debtorFlagYN As Object
            Dim lastexportdate As Date
            rsX = DBConn.OpenRecordset("Info")
            debtorFlagYN = rsX.Fields("CsgnYN").Value
            lastexportdate = rsX.Fields("PbsDate").Value
            rsX.Close()

            rsX = DBConn.OpenRecordset("Select Activated999 from BusInfo")
            Dim activated999 As Boolean = rsX.Fields("Activated999").Value
            rsX.Close()

            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Seek only works on a table-type recordset with Index set beforehand, which is why
            ' the Customer table is opened directly rather than through a query.
            rs = DBConn.OpenRecordset("Customer")
            rs.Index = "CustCode"
            rs.Seek("=", custFrom)
            If rs.NoMatch Then
                rs.Close()
                DBConn.Close()
                Return "!CustCode: " & custFrom & " not found..."
            End If
            ' For a rename, the target must not already be a customer code and must not equal any
            ' Vehicle Rego. Otherwise the rename would collide with an existing Workshop ID.
            If Not mergeYN Then
                rs.Seek("=", custTo)
                If Not rs.NoMatch Then
                    rs.Close()
                    DBConn.Close()
                    Return "!CustCode: " & custTo & " already exists and merge was not selected..."
                End If
                ' The cursor is closed before the bulk UPDATEs run against the same table.
                rs.Close()

                Dim rsV As Microsoft.Office.Interop.Access.Dao.Recordset
                rsV = DBConn.OpenRecordset("Vehicle")
                rsV.Index = "Rego"
                rsV.Seek("=", custTo)
                If Not rsV.NoMatch Then
                    rsV.Close()
                    DBConn.Close()
                    Return "!Conflicts with an existing Workshop ID."
                End If
                rsV.Close()
                ' scriptPBSpost is reused for each statement, so after the method finishes it only
                ' holds the last one executed. The customer row itself is renamed first, then the
                ' Billto and PriceAS links from other customers.
                scriptPBSpost = "UPDATE Customer Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)

                scriptPBSpost = "UPDATE Customer Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)

                scriptPBSpost = "UPDATE Customer Set PriceAS = '" & sqlCustTo & "' WHERE PriceAS = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE InvPmt Set CustSupp = '" & sqlCustTo & "' WHERE CustSupp = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)

                scriptPBSpost = "UPDATE Contacts Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)
                '' update pbstrans
                scriptPBSpost = "UPDATE PbsTrans Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE PbsTrans Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE StkTrans Set Reference = '" & sqlCustTo & "' WHERE Reference = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                DBConn.Execute(scriptPBSpost)
                ' The PBO-qualified statements are passed through PBS.setDBOpenString together
                ' with DBLocation, and its result is what gets executed.
                scriptPBSpost = "UPDATE PBO.PbsTrans Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE PBO.PbsTrans Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE PBO.StkTrans Set Reference = '" & sqlCustTo & "' WHERE Reference = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                DBConn.Execute(scriptPBSpost)
                ' The Pbstrn copies are only updated when pbstrn.mdb sits in the same folder as
                ' pbs.mdb.
                If System.IO.File.Exists(DBLocation & "\pbstrn.mdb") Then
                    scriptPBSpost = "UPDATE Pbstrn.PbsTrans Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                    DBConn.Execute(scriptPBSpost)
                    scriptPBSpost = "UPDATE Pbstrn.PbsTrans Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                    DBConn.Execute(scriptPBSpost)
                    scriptPBSpost = "UPDATE Pbstrn.StkTrans Set Reference = '" & sqlCustTo & "' WHERE Reference = '" & sqlCustFrom & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                    DBConn.Execute(scriptPBSpost)
                End If
                ' On a rename, CustGrph and CustStat rows simply move to the new code. The merge
                ' path instead combines or deletes them.
                scriptPBSpost = "UPDATE CustGrph Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE CustPrce Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE CustStat Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE Collect Set CollCust = '" & sqlCustTo & "' WHERE CollCust = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE CustMkt Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE Vehicle Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)
            Else
                ' Merging needs an existing target. This Seek also leaves rs positioned on the
                ' target row.
                rs.Seek("=", custTo)
                If rs.NoMatch Then
                    rs.Close()
                    DBConn.Close()
                    Return "!CustCode: " & custTo & " not found..."
                End If
                Dim rs4 As Microsoft.Office.Interop.Access.Dao.Recordset
                Dim rs4X As Microsoft.Office.Interop.Access.Dao.Recordset
                ' rs4 holds the source customer's CustGrph rows. rs4X is the table itself, whose
                ' CustCode index is sought with (code, year, month), so it keys on all three.
                rs4 = DBConn.OpenRecordset("Select * from CustGrph where CustCode ='" & sqlCustFrom & "'")
                rs4X = DBConn.OpenRecordset("CustGrph")
                rs4X.Index = "CustCode"

                If rs4.RecordCount > 0 Then
                    Dim m, y As Integer
                    rs4.MoveFirst()
                    While Not rs4.EOF
                        m = rs4.Fields("Month").Value
                        y = rs4.Fields("Year").Value
                        rs4X.Seek("=", custTo, y, m)
                        If rs4X.NoMatch Then
                            ' When the target has no row for that month, one is added with its key
                            ' fields set; otherwise the target's row is edited in place.
                            AddNewRec(rs4X)
                            rs4X.Fields("CustCode").Value = custTo
                            rs4X.Fields("Year").Value = y
                            rs4X.Fields("Month").Value = m
                        Else
                            EditRec(rs4X)
                        End If
                        ' Every field except uid, custcode, month and year is summed, and field
                        ' names are compared case-insensitively. A target value of 250 plus a
                        ' source value of 150 stores 400. For a newly added row the target side
                        ' reads as Val("") = 0, so the source value is simply copied.
                        For i As Integer = 0 To rs4X.Fields.Count - 1
                            If LCase(rs4X.Fields(i).Name) <> "uid" And LCase(rs4X.Fields(i).Name) <> "custcode" And LCase(rs4X.Fields(i).Name) <> "month" And LCase(rs4X.Fields(i).Name) <> "year" Then
                                rs4X.Fields(rs4X.Fields(i).Name).Value = Val(rs4.Fields(rs4X.Fields(i).Name).Value & "") + Val(rs4X.Fields(i).Value & "")
                            End If
                        Next
                        UpdateRec(rs4X)
                        rs4.MoveNext()
                    End While
                End If
                rs4.Close()
                rs4X.Close()

                Dim mappedfield As Boolean = False
                '>>>> Process as many fields with same field label to either MTD, YTD, Last Year and CustCurr, CustDue30, CustDue60, CustDue90, CustDue120 
                rs.Seek("=", custFrom)
                ' The source row is captured as trimmed strings, indexed by field position, before
                ' the cursor moves to the target. The field names are saved alongside.
                Dim fieldValuesCcode(rs.Fields.Count) As String
                Dim fieldNCName(rs.Fields.Count) As String
                Dim mappedFieldName As String = ""
                For xp As Integer = 0 To rs.Fields.Count - 1 Step 1
                    fieldValuesCcode(xp) = Trim(rs.Fields(xp).Value & "")
                    fieldNCName(xp) = rs.Fields(xp).Name
                Next
                rs.Seek("=", custTo)
                EditRec(rs)
                For xp As Integer = 0 To rs.Fields.Count - 1 Step 1
                    mappedFieldName = fieldNCName(xp)
                    ' Only currency, single and double fields take part in the numeric merge.
                    ' Integer and long fields fall through both branches and keep the target's
                    ' value.
                    If rs.Fields(mappedFieldName).Type = DataTypeEnum.dbCurrency Or rs.Fields(mappedFieldName).Type = DataTypeEnum.dbSingle Or rs.Fields(mappedFieldName).Type = DataTypeEnum.dbDouble Then
                        mappedfield = False
                        ' A field whose upper-cased name contains MTD, YTD, LY, CURRENT, THIRTY,
                        ' SIXTY, NINETY, 120, OPEN or CLOS is treated as an accumulating amount
                        ' and summed. This is a substring test, so any name containing "LY"
                        ' qualifies.
                        If InStr(UCase(mappedFieldName), "MTD") + InStr(UCase(mappedFieldName), "YTD") + InStr(UCase(mappedFieldName), "LY") > 0 Then mappedfield = True
                        If InStr(UCase(mappedFieldName), "CURRENT") + InStr(UCase(mappedFieldName), "THIRTY") + InStr(UCase(mappedFieldName), "SIXTY") + InStr(UCase(mappedFieldName), "NINETY") + InStr(UCase(mappedFieldName), "120") > 0 Then mappedfield = True
                        If InStr(UCase(mappedFieldName), "OPEN") + InStr(UCase(mappedFieldName), "CLOS") > 0 Then mappedfield = True
                        If mappedfield Then
                            rs.Fields(mappedFieldName).Value = Val(rs.Fields(mappedFieldName).Value & "") + Val(fieldValuesCcode(xp) & "")
                        ElseIf Val(fieldValuesCcode(xp) & "") > 0 And Val(rs.Fields(mappedFieldName).Value & "") = 0 Then
                            rs.Fields(mappedFieldName).Value = Val(fieldValuesCcode(xp) & "")
                        End If
                    ElseIf rs.Fields(mappedFieldName).Type = DataTypeEnum.dbDate Or rs.Fields(mappedFieldName).Type = DataTypeEnum.dbText Then
                        ' Text and date fields are filled from the source only when the target's
                        ' value is blank, so existing target data always wins.
                        If Trim(fieldValuesCcode(xp) & "") > "" And Trim(rs.Fields(mappedFieldName).Value & "") = "" Then
                            rs.Fields(mappedFieldName).Value = Trim(fieldValuesCcode(xp) & "")
                        End If

                    End If
                Next
                ' Profit percentages are recomputed from the merged sums rather than summed. For
                ' example, PftValMtd 250 on SalValMtd 1000 gives 25. Zero sales stores 0 instead
                ' of dividing by zero.
                If Val(rs.Fields("SalValMtd").Value & "") <> 0 Then
                    rs.Fields("PftPCMtd").Value = (rs.Fields("PftValMtd").Value * 100) / rs.Fields("SalValMtd").Value
                Else
                    rs.Fields("PftPCMtd").Value = 0
                End If
                If Val(rs.Fields("SalValYtd").Value & "") <> 0 Then
                    rs.Fields("PftPCYtd").Value = (rs.Fields("PftValYtd").Value * 100) / rs.Fields("SalValYtd").Value
                Else
                    rs.Fields("PftPCYtd").Value = 0
                End If
                If Val(rs.Fields("SalValLY").Value & "") <> 0 Then
                    rs.Fields("PftPCLY").Value = (rs.Fields("PftValLY").Value * 100) / rs.Fields("SalValLY").Value
                Else
                    rs.Fields("PftPCLY").Value = 0
                End If
                ' This commits the merged target row before the source row is deleted below.
                rs.Update(1)
                rs.Close()

                ' References to the source are repointed to the target. CustGrph and CustStat are
                ' not renamed here, because CustGrph was merged above and the source rows of both
                ' are deleted below.
                scriptPBSpost = "UPDATE Customer Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE Customer Set PriceAS = '" & sqlCustTo & "' WHERE PriceAS = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE InvPmt Set CustSupp = '" & sqlCustTo & "' WHERE CustSupp = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE Contacts Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE CustPrce Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                '' update pbstrans
                scriptPBSpost = "UPDATE PbsTrans Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE PbsTrans Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                DBConn.Execute(scriptPBSpost)

                scriptPBSpost = "UPDATE StkTrans Set Reference = '" & sqlCustTo & "' WHERE Reference = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                DBConn.Execute(scriptPBSpost)

                scriptPBSpost = "UPDATE PBO.PbsTrans Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE PBO.PbsTrans Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE PBO.StkTrans Set Reference = '" & sqlCustTo & "' WHERE Reference = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                DBConn.Execute(scriptPBSpost)

                If System.IO.File.Exists(DBLocation & "\pbstrn.mdb") Then
                    scriptPBSpost = "UPDATE Pbstrn.PbsTrans Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                    DBConn.Execute(scriptPBSpost)
                    scriptPBSpost = "UPDATE Pbstrn.PbsTrans Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                    DBConn.Execute(scriptPBSpost)
                    scriptPBSpost = "UPDATE Pbstrn.StkTrans Set Reference = '" & sqlCustTo & "' WHERE Reference = '" & sqlCustFrom & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    scriptPBSpost = PBS.setDBOpenString(scriptPBSpost, DBLocation)
                    DBConn.Execute(scriptPBSpost)
                End If

                scriptPBSpost = "UPDATE Collect Set CollCust = '" & sqlCustTo & "' WHERE CollCust = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE CustMkt Set CustCode = '" & sqlCustTo & "' WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "UPDATE Vehicle Set Billto = '" & sqlCustTo & "' WHERE Billto = '" & sqlCustFrom & "' "
                DBConn.Execute(scriptPBSpost)

                ' The deletes come after every reference has been repointed and the merged values
                ' saved. Only then does nothing still point at the source code.
                scriptPBSpost = "DELETE from Customer WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "DELETE from CustGrph WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
                scriptPBSpost = "DELETE from CustStat WHERE CustCode = '" & sqlCustFrom & "'"
                DBConn.Execute(scriptPBSpost)
            End If

            ' The BusInfo row's LastPostingUID is incremented, with an empty or non-numeric value
            ' read as 0 so the first value becomes 1. The new number identifies this change in the
            ' log line.
            Dim LastUID As Double = 0
            rsX = DBConn.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rsX)
            rsX.Fields("LastPostingUID").Value = Val(rsX.Fields("LastPostingUID").Value & "") + 1
            LastUID = rsX.Fields("LastPostingUID").Value
            UpdateRec(rsX)
            rsX.Close()

            ' The database is closed before the log is written. No transaction is used, so every
            ' statement executed above is already applied at this point.
            DBConn.Close()
            ' While the post log is itself being processed, no line is appended, so replaying an
            ' entry does not log it a second time.
            If processingPBSPostLog Then
                '>>>> do not title PBSPostLog The command entry
            Else
                ' Str gives positive numbers a leading space and RSet right-aligns the result in
                ' 10 characters. For example, 42 becomes eight spaces followed by 42. "FX" is
                ' left-aligned and padded to 10.
                Dim UID As String = RSet(Str(LastUID), 10)
                Dim Prefix As String = LSet("FX", 10)
                ' This mirrors a query string, with "&" inside the codes written as "^" so it
                ' cannot split the pairs. The decoding at the top of the method reverses that.
                ' mergeyn is written as True or False.
                Dim lineCommand As String = "f=changecustcode&custfrom=" & custFrom.Replace("&", "^") & "&custto=" & custTo.Replace("&", "^") & "&mergeyn=" & mergeYN & "&dblocation=" & DBLocation
                ' CR and LF are stripped so each command occupies exactly one log line after its
                ' timestamp, UID and prefix.
                Dim line As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & UID & " " & Prefix & " " & lineCommand.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, line)
            End If
            changeCustCode = "Success"
        Catch ex As Exception
            ' Any exception is logged with the method name, the connection is closed, and the
            ' message is returned with the usual "!" prefix. Statements that ran before the
            ' exception are not undone here.
            Dim errMsg As String = ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(DBConn)
            changeCustCode = "!" & ex.Message
        End Try

    End Function


End Class
