' Posts the current PbsSet record to the general ledger as a balanced daily journal, all inside
' one DBEngine transaction. The total, converted by the exchange rate, is credited to one account
' and debited to the customer control account, each on a transaction row keyed by a "GJJ" ID built
' from the due date. An unexported row with the same ID and account is added to; otherwise a new
' row is started. The source record is then marked posted, and after the commit the touched
' accounts may be rebalanced.
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Strings
Imports System.Data.OleDb
Imports System.Web.Services
Imports Microsoft.Office.Interop
Partial Friend Class UpdateGL
#Region "Declaration of Variables..."

#End Region
#Region "JNUpdate"
    ''' <summary>
    ''' Returns "Success", or "!" followed by the error message. Relies on PbsSet being positioned
    ''' on the record to post, and on the shared recordsets being open.
    ''' </summary>
    Function JNUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim AcDiv As String
        Dim glid As String
        Dim TransID As Double
        Dim ChangeStatus As Boolean
        JNUpdate = ""
        glid = ""
        TransID = 0
        ChangeStatus = False
        DBEngine.BeginTrans()
        DBBeginTrans = True
        Try
            ' The credit goes to the sales control account unless PbsSet names a GL code that
            ' GLSet can find, in which case that code is used instead.
            AcDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("SalesCtrl").Value & ""))
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If Not GLSet.NoMatch Then
                    AcDiv = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If


            ' The lookup uses both the journal ID and the account, so each account gets its own
            ' row for each due date.
            GLTrnSet.Seek("=", "GJJ" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), AcDiv)
            If GLTrnSet.NoMatch Then
                AddNewRec(GLTrnSet)
                EditRec(GLInfoSet)
                ' The batch counter in GLInfoSet is read, incremented and written back, and the
                ' new value is used for both journal legs.
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                UpdateRec(GLInfoSet)
                TransID = TransID + 1
            Else
                ' Rows that have already been exported are never added to. A fresh row is started
                ' and a new batch number is taken.
                If GLTrnSet.Fields("Exported").Value = True Then
                    AddNewRec(GLTrnSet)
                    EditRec(GLInfoSet)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    UpdateRec(GLInfoSet)
                    TransID = TransID + 1
                Else
                    EditRec(GLTrnSet)
                    ' Reusing a row takes TransID from GLInfoSet and BatchNo from the row
                    ' being edited.
                    TransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                End If
            End If
            GLTrnSet.Fields("GLCode").Value = AcDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJJ" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Jrnls"
            ' Adds to whatever credit the row already holds. For example, a Total of 100 at exrate
            ' 1.5 adds 150.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") * exrate)
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            UpdateRec(GLTrnSet)
            ' Records the same converted amount under "Jnl" for the account and the due date. The
            ' two legs differ only in their last argument.
            PostGraph(AcDiv, CDate(PbsSet.Fields("DueDate").Value), "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, 0)

            ' glid collects the accounts touched here and is later handed to GLBalance.
            glid = AddGLPost(glid, AcDiv)


            ' Second leg: the debit side always goes to the customer control account.
            AcDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
            GLTrnSet.Seek("=", "GJJ" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), AcDiv)
            If GLTrnSet.NoMatch Then
                ' Unlike the first leg, a new row here does not take a new batch number. It shares
                ' GLBatchNo with the credit leg.
                AddNewRec(GLTrnSet)
                TransID = TransID + 1
            Else
                If GLTrnSet.Fields("Exported").Value = True Then
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1
                Else
                    EditRec(GLTrnSet)
                    TransID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If
            GLTrnSet.Fields("GLCode").Value = AcDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJJ" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Jrnls"
            ' The debit equals the credit posted above, so the journal balances.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") * exrate)
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            UpdateRec(GLTrnSet)
            PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & "")), CDate(PbsSet.Fields("DueDate").Value), "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)

            glid = AddGLPost(glid, SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & "")))
            ' Stamps the source record with PBSDateDT and the batch, inside the same transaction,
            ' so a failure leaves it unposted.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)
            ' The flag is cleared once the commit succeeds, so an error from the commit is rolled
            ' back and the result starts with "!". An error from GLBalance is only logged.
            DBEngine.CommitTrans()
            DBBeginTrans = False
            ' trnid is used only as a switch: any non-empty value triggers rebalancing.
            If trnid > "" Then
                ChangeStatus = False
                ' Both the month and the year are compared, so the same month in different years
                ' counts as changed.
                If Month(PBSDateDT) <> Month(CDate(PbsSet.Fields("DueDate").Value)) Or Year(PBSDateDT) <> Year(CDate(PbsSet.Fields("DueDate").Value)) Then
                    ChangeStatus = True
                End If
                Try
                    GLBalance(dbLocation, glid, ChangeStatus)
                Catch ex As Exception
                    PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
                End Try
            End If
            JNUpdate = "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Rollback is attempted only while the transaction is still open.
            If DBBeginTrans = True Then
                DBEngine.Rollback()
            End If
            errorMessage = ex.Message
            ' The "!" prefix lets callers tell a failure apart from "Success".
            JNUpdate = "!" & errorMessage
        End Try
    End Function
#End Region
End Class
