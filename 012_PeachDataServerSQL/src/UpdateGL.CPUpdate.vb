' Posts the current PbsSet record to the general ledger as a balanced set of GLTrnSet rows.
' CPUpdate writes a cash payment that touches the item or purchases account, the bank control and
' the GST input control. CCUpdate writes a customer consignment journal that moves COGS from stock
' control to the consignment control. Both methods rely on shared recordsets and globals (PbsSet,
' GLTrnSet, GLInfoSet, GLCTRLInfoSet, GLBatchNo, DBBeginTrans, errorMessage), so PbsSet must
' already be on the record to post. Each takes the next batch number, adds its rows, feeds every
' amount to PostGraph and every account to AddGLPost, stamps the source record and commits in one
' DBEngine transaction. The result is "Success", "" when CPUpdate is switched off, or "!" followed
' by the error text.
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop.Access.Dao
Imports PeachDataServerSQL.PbsDataSet

Partial Friend Class UpdateGL
    ''' <summary>
    ''' Received and GST are negated, so a payment stored as negative values posts as positive
    ''' amounts, each multiplied by exrate. For example, Received -110, GST -10 and exrate 1 give a
    ''' 100 debit to GLKey, a 110 credit to bank and a 10 debit to GST input, which balance.
    ''' </summary>
    Public Function CPUpdate(ByVal exrate As Single, Optional trnid As String = "") As String

        Dim GLKey As String
        Dim RecGLKey As String = ""
        ' TransID numbers the rows of this posting 1, 2, 3 in the order they are added, and
        ' restarts at zero on every call.
        Dim TransID As Double = 0

        ' Returns before the transaction starts, so no transaction is left open, and the caller
        ' gets an empty string instead of "Success".
        If Pbsinfoset.Fields("NoReceiptIntegration").Value = True Then Return ""

        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try
            ' Defaults to the purchases control account. A non-blank Glcode on the record replaces
            ' it only when Seek finds that exact trimmed code in GLSet; otherwise the control
            ' account stays.
            GLKey = SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If Not GLSet.NoMatch Then
                    GLKey = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If

            ' The first GL row is opened before the batch counter is bumped, so its Batch field
            ' can take the new GLBatchNo below.
            AddNewRec(GLTrnSet)
            TransID = TransID + 1

            EditRec(GLInfoSet)
            ' Val of a blank or Null BatchNo gives 0, so the first batch is 1. The counter is
            ' saved inside the same transaction and is rolled back with the rows on failure.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            UpdateRec(GLInfoSet)

            GLTrnSet.Fields("ChqNo").Value = "CshOut"
            GLTrnSet.Fields("Trntype").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = GLKey
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            ' Note1 is cut to the Reference column's size so a long note cannot overflow the
            ' field.
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Note1").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("ChqNo").Value = "CshOut"
            GLTrnSet.Fields("InvNo").Value = ""
            GLTrnSet.Fields("BankCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & "")
            GLTrnSet.Fields("GSTInputCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("CredCode").Value = ""
            ' The net of GST is taken as (Received * -1 - GST * -1), which equals GST minus
            ' Received. For example, -10 - (-110) = 100. The GST column records the tax alongside
            ' the net on this row.
            GLTrnSet.Fields("Debit").Value = (Val(PbsSet.Fields("Received").Value & "") * -1 - Val(PbsSet.Fields("GST").Value & "") * -1) * exrate
            GLTrnSet.Fields("GST").Value = Val(PbsSet.Fields("GST").Value & "") * -1 * exrate
            GLTrnSet.Fields("ID").Value = "CPCashout"
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)

            ' The second row credits the bank control account with the gross amount, and its
            ' GLFromCode holds the expense account as the other side.
            AddNewRec(GLTrnSet)
            TransID = TransID + 1

            GLTrnSet.Fields("ID").Value = "CPCashout"
            GLTrnSet.Fields("Trntype").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & "")
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Note1").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("ChqNo").Value = "CshOut"
            GLTrnSet.Fields("InvNo").Value = ""
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("CredCode").Value = ""
            GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("Received").Value & "") * -1 * exrate
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = GLKey
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)

            ' The third row debits GST input control with the tax alone, so the two debit rows
            ' (net plus GST) add up to the gross credit.
            AddNewRec(GLTrnSet)
            TransID = TransID + 1

            GLTrnSet.Fields("ID").Value = "CPCashout"
            GLTrnSet.Fields("Trntype").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Note1").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("ChqNo").Value = "CshOut"
            GLTrnSet.Fields("InvNo").Value = ""
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("CredCode").Value = ""
            GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("GST").Value & "") * -1 * exrate
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = GLKey
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)

            ' PostGraph receives the same three amounts as the rows, with -1 on the two debit
            ' accounts and 0 on the bank credit. Each account is also passed to AddGLPost, so
            ' RecGLKey gathers the accounts later handed to GLBalance.
            PostGraph(GLKey, PbsSet.Fields("DueDate").Value, "Pmt", (Val(PbsSet.Fields("Received").Value & "") * -1 - Val(PbsSet.Fields("GST").Value & "") * -1) * exrate, -1)
            RecGLKey = AddGLPost(RecGLKey, GLKey)
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & ""), PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & "") * -1 * exrate, 0)
            RecGLKey = AddGLPost(RecGLKey, SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & ""))
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("GST").Value & "") * -1 * exrate, -1)
            RecGLKey = AddGLPost(RecGLKey, SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & ""))

            ' The source record gets the posting date, status GLC and batch number inside the
            ' transaction, so it is marked posted only if the GL rows commit too.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)

            ' The flag is cleared right after commit so the catch does not call Rollback once the work
            ' is committed. For example, if GLBalance throws, the posting stays committed even
            ' though "!" is returned.
            DBEngine.CommitTrans()
            DBBeginTrans = False
            ' Rebalancing runs only when a trnid is given. It is flagged cross-month when the
            ' month or year of PBSDateDT differs from that of DueDate.
            If trnid > "" Then
                Dim crossmonthPost As Boolean = False
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then crossmonthPost = True
                GLBalance(dbLocation, RecGLKey, crossmonthPost)
            End If

            CPUpdate = "Success"

        Catch ex As Exception

            ' Logs the error with the class and method name, then rolls back only while
            ' DBBeginTrans is still set, that is, when the failure came before commit.
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message
            ' A leading "!" marks failure to the caller, and the message is also kept in the
            ' shared errorMessage.
            CPUpdate = "!" & errorMessage

        End Try

    End Function
    ''' <summary>
    ''' Posts the record's COGS as a journal, debiting the customer consignment control and
    ''' crediting stock control, both at COGS times exrate. For example, COGS 50 with exrate 0.8
    ''' posts 40 on each side. There is no integration switch here, and the record's Glcode is not
    ''' consulted.
    ''' </summary>
    Public Function CCUpdate(ByVal exrate As Single, Optional trnid As String = "") As String

        Dim GLKey As String
        Dim TransID As Double = 0
        Dim RecGLKey As String = ""

        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try

            ' The consignment control account is fixed from GLCTRLInfoSet, with no per-record
            ' override.
            GLKey = SetGLDiv(GLCTRLInfoSet.Fields("CustCsgnCtrl").Value & "")

            AddNewRec(GLTrnSet)
            TransID = TransID + 1

            EditRec(GLInfoSet)
            ' Uses the same BatchNo counter as CPUpdate, so both kinds of posting draw from one
            ' sequence of batch numbers.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            UpdateRec(GLInfoSet)

            GLTrnSet.Fields("ChqNo").Value = ""
            GLTrnSet.Fields("Trntype").Value = "GJ"
            GLTrnSet.Fields("GLCode").Value = GLKey
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            ' The reference names the customer whose consignment is being costed.
            GLTrnSet.Fields("Reference").Value = "Cust Csgn: " & PbsSet.Fields("CustCode").Value
            GLTrnSet.Fields("ChqNo").Value = ""
            GLTrnSet.Fields("InvNo").Value = ""
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("CredCode").Value = ""
            ' COGS is used as stored, without the sign flip CPUpdate applies. Val turns a blank or
            ' Null COGS into 0, which still writes two zero-value rows.
            GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("COGS").Value & "") * exrate
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("ID").Value = "GJCustCsgn"
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)

            AddNewRec(GLTrnSet)
            TransID = TransID + 1

            GLTrnSet.Fields("ID").Value = "GJCustCsgn"
            GLTrnSet.Fields("Trntype").Value = "GJ"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & "")
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Reference").Value = "Cust Csgn: " & PbsSet.Fields("CustCode").Value
            GLTrnSet.Fields("ChqNo").Value = ""
            GLTrnSet.Fields("InvNo").Value = ""
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("CredCode").Value = ""
            ' The credit uses the same expression as the debit, so the two rows always balance.
            GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("COGS").Value & "") * exrate
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = GLKey
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)

            ' As in CPUpdate, the debit account is passed to PostGraph with -1 and the credit
            ' account with 0, and both accounts are added to RecGLKey.
            PostGraph(GLKey, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("COGS").Value & "") * exrate, -1)
            RecGLKey = AddGLPost(RecGLKey, GLKey)
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("COGS").Value & "") * exrate, 0)
            RecGLKey = AddGLPost(RecGLKey, SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))

            ' Marks the record posted inside the transaction, so it stays unposted if any earlier
            ' step throws.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)

            DBEngine.CommitTrans()
            ' Clearing the flag right after commit keeps the catch from rolling back work that is
            ' already committed.
            DBBeginTrans = False
            ' Rebalancing runs only for a non-empty trnid, and is flagged cross-month when
            ' PBSDateDT and DueDate fall in different months or years.
            If trnid > "" Then
                Dim crossmonthPost As Boolean = False
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then crossmonthPost = True
                GLBalance(dbLocation, RecGLKey, crossmonthPost)
            End If

            CCUpdate = "Success"

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' DBBeginTrans is shared state, so it decides whether this call's transaction is still
            ' open when the error is caught.
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message
            CCUpdate = "!" & errorMessage

        End Try

    End Function

End Class
