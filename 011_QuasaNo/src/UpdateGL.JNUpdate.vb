' Posts the current PbsSet record to the general ledger as a balanced daily journal inside one
' DBEngine transaction, crediting the converted total to a sales account and debiting it to the
' customer control account. For each leg it looks up the GLTrnSet row keyed by a due-date journal
' ID and GL code. It adds a row when none exists or the found one is exported, and otherwise adds
' to the open row. The record set cursors and the GLBatchNo, DBBeginTrans and errorMessage fields
' are shared class state that must be open and positioned before the call.
Imports Microsoft.Office.Interop
Imports QuasaNo.PBS

Partial Friend Class UpdateGL


    ''' <summary>
    ''' Returns "Success" or "!" followed by the error text; exrate multiplies the record's Total
    ''' for every amount written, and a non-empty trnid is what triggers GLBalance after the commit.
    ''' </summary>
    Function JNUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim GLCode, GLAdded As String
        Dim NewTransId As Double


        GLAdded = ""
        NewTransId = 0.0
        ' DBBeginTrans tracks whether the transaction is still open, so the Catch block knows
        ' whether Rollback is possible.
        DBEngine.BeginTrans()
        DBBeginTrans = True
        Try
            ' The credit account defaults to the division-adjusted sales control code; the
            ' record's own Glcode replaces it only when GLSet finds that code.
            GLCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("SalesCtrl").Value & ""))
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If Not GLSet.NoMatch Then
                    GLCode = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If
            ' The ID is "GJJ" plus the due date as two-digit day, month and year, so all records
            ' due the same day share one row per account.
            GLTrnSet.Seek("=", "GJJ" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLCode)
            If (GLTrnSet.NoMatch) Then
                If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                If EditRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                ' Only a new row on this credit leg opens a new batch: a stored BatchNo of 41
                ' becomes 42, is written back, and is then reused for the debit leg and stamped on
                ' PbsSet as GLBatch.
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                If UpdateRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                NewTransId = NewTransId + 1
            Else
                ' An exported row is not edited; a fresh row is started instead.
                If GLTrnSet.Fields("Exported").Value = True Then
                    If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                    If EditRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    If UpdateRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                    NewTransId = NewTransId + 1
                Else
                    If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                    ' When adding to an unexported line, the TransID comes from GLInfoSet and
                    ' the batch from the line itself.
                    NewTransId = Val(GLInfoSet.Fields("TransID").Value & "")
                    GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                End If
            End If

            GLTrnSet.Fields("GLCode").Value = GLCode
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJJ" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Jrnls"
            ' Credit accumulates: an open row already holding 100, with a Total of 200 and exrate
            ' 1.5, ends at 400; an empty field reads as 0 through Val.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") * exrate)
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = NewTransId
            If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
            ' The credit leg passes 0 as PostGraph's last argument and the debit leg passes -1;
            ' GLAdded is threaded through AddGLPost for each posted code and later handed to
            ' GLBalance.
            PostGraph(GLCode, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("Total").Value & "") * exrate), 0)
            GLAdded = AddGLPost(GLAdded, GLCode)

            ' The debit leg repeats the lookup for the customer control account but never changes
            ' BatchNo, so it keeps the credit leg's batch even when it starts a new row.
            GLCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
            GLTrnSet.Seek("=", "GJJ" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLCode)
            If (GLTrnSet.NoMatch) Then
                If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                ' NewTransId continues from the credit leg: after two new rows it is 2, and after
                ' an edited credit row it is GLInfoSet's TransID plus one.
                NewTransId = NewTransId + 1
            Else
                If GLTrnSet.Fields("Exported").Value = True Then
                    If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                    NewTransId = NewTransId + 1
                Else
                    If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                    NewTransId = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If

            GLTrnSet.Fields("GLCode").Value = GLCode
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJJ" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Jrnls"
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") * exrate)
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = NewTransId
            If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
            PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("Total").Value & "") * exrate), -1)
            GLAdded = AddGLPost(GLAdded, SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & "")))

            ' The source record is marked posted only after both legs are saved, inside the same
            ' transaction.
            If EditRec(PbsSet) = False Then Throw New System.Exception(errorMessage)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            If UpdateRec(PbsSet) = False Then Throw New System.Exception(errorMessage)

            ' The flag is cleared after committing, so a later failure (for example in GLBalance)
            ' skips Rollback and the committed posting is reported as "Success".
            DBEngine.CommitTrans()
            DBBeginTrans = False
            If trnid > "" Then
                Dim Deptupdate As Boolean = False
                ' Month and year are compared, so the same month in different years sets
                ' Deptupdate.
                If DateAndTime.Month(PBSDateDT) <> DateAndTime.Month(PbsSet.Fields("DueDate").Value) Or DateAndTime.Year(PBSDateDT) <> DateAndTime.Year(PbsSet.Fields("DueDate").Value) Then Deptupdate = True
                GLBalance(dbLocation, GLAdded, Deptupdate)
            End If
            JNUpdate = "Success"
        Catch ex As Exception
            PBS.LogError(Me.[GetType]().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' A failure before the commit undoes every record written so far.
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message
            If DBBeginTrans = True Then JNUpdate = "!" & errorMessage Else JNUpdate = "Success"
        End Try
    End Function

End Class
