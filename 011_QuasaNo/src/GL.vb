' Posts the current PbsSet record into the general ledger as balanced double-entry lines, using
' DAO recordsets held as class fields. Each public method opens a DBEngine transaction and takes
' the next batch number from GLInfoSet. It then appends one GLTrnSet row per ledger line, passes
' each line's amount to PostGraph, gathers the touched codes with AddGLPost, stamps the source
' record as posted, and commits. The recordsets and PBSDateDT must already be open and positioned,
' because the methods read the current rows without checking. Failures come back as a string
' starting with "!" instead of an exception, and when trnid is given GLBalance runs after the
' commit over the gathered codes.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports GemBox.Spreadsheet
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports Microsoft.Reporting.WebForms

Partial Class UpdateGL

    ''' <summary>
    ''' Set True right after BeginTrans and False right after CommitTrans; the catch blocks roll
    ''' back only while it is True, so an exception from GLBalance after the commit leaves the
    ''' posting in place.
    ''' </summary>
    Dim DBBeginTrans As Boolean

    ''' <summary>
    ''' Settings row; only its NoReceiptIntegration flag is read, and only by CPUpdate.
    ''' </summary>
    Dim Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Source record being posted: it supplies amounts, dates, area and notes, and on success gets
    ''' GLPosted, GLStatus and GLBatch written back.
    ''' </summary>
    Dim PbsSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Holds the running BatchNo counter that every posting increments.
    ''' </summary>
    Dim GLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Destination for the ledger lines; each method appends two or three rows to it.
    ''' </summary>
    Dim GLTrnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Used with Seek, so it must be a table-type recordset with an index on the GL code.
    ''' </summary>
    Dim GLSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Supplies control account codes, each passed through SetGLDiv before use.
    ''' </summary>
    Dim GLCTRLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Batch number drawn by the latest call, written to every line of that posting and to
    ''' PbsSet.GLBatch.
    ''' </summary>
    Dim GLBatchNo As Double
    ''' <summary>
    ''' Posting date stamped into GLPosted and compared with DueDate to decide balstart.
    ''' </summary>
    Dim PBSDateDT As Date
    ''' <summary>
    ''' Message for the exception thrown when a record helper returns False; the catch blocks
    ''' overwrite it with the caught message.
    ''' </summary>
    Dim errorMessage As Object
    ''' <summary>
    ''' Posts a cash payment as three lines: expense debit net of GST, bank credit for the gross,
    ''' and GST debit. Returns "" when integration is off, "Success" on success, or "!" plus the
    ''' message.
    ''' </summary>
    Public Function CPUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim glpostnos As String = ""
        Dim glcode As String
        Dim counter As Double = 0
        Dim TransID As Double = 0
        Dim balstart As Boolean
        ' Checked before any transaction opens, so this early "" return changes nothing.
        If Pbsinfoset.Fields.Item("NoReceiptIntegration").Value = True Then
            Return ""
        End If

        ' The batch counter is bumped inside the transaction, so a rollback also returns BatchNo
        ' to its old value.
        DBEngine.BeginTrans()
        DBBeginTrans = True
        Try
            ' Starts from the purchases control code; a Glcode on the source record replaces it
            ' only when Seek finds it in GLSet, otherwise the control code is kept.
            glcode = SetGLDiv(GLCTRLInfoSet.Fields.Item("PurchCtrl").Value & "")
            If Trim(PbsSet.Fields.Item("Glcode").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields.Item("Glcode").Value & ""))
                If GLSet.NoMatch = False Then
                    glcode = Trim(PbsSet.Fields.Item("Glcode").Value & "")
                End If
            End If

            ' The new row stays pending while GLInfoSet is edited; its fields are filled once
            ' GLBatchNo is known.
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransID += 1
            If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
            ' Val of an empty or null counter gives 0, so the first batch ever is 1.
            GLBatchNo = Val(GLInfoSet.Fields.Item("BatchNo").Value & "") + 1
            GLInfoSet.Fields.Item("BatchNo").Value = GLBatchNo
            If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

            GLTrnSet.Fields.Item("ChqNo").Value = "CshOut"
            GLTrnSet.Fields.Item("Trntype").Value = "CP"
            GLTrnSet.Fields.Item("GLCode").Value = glcode
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Date").Value = PbsSet.Fields.Item("Date").Value
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            ' Left cuts Note1 to the Reference column's declared size so the value fits the field.
            GLTrnSet.Fields.Item("Reference").Value = Left(PbsSet.Fields.Item("Note1").Value & "", GLTrnSet.Fields.Item("Reference").Size)

            GLTrnSet.Fields.Item("ChqNo").Value = "CshOut"
            GLTrnSet.Fields.Item("InvNo").Value = ""
            GLTrnSet.Fields.Item("BankCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields.Item("BankCtrl5").Value & "")
            GLTrnSet.Fields.Item("GSTInputCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields.Item("GSTInputCtrl").Value & "")
            GLTrnSet.Fields.Item("CredCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCode").Value = ""
            ' Works out as (GST - Received) * exrate, the net amount with signs flipped: Received
            ' -115, GST -15, exrate 1 gives a Debit of 100.
            GLTrnSet.Fields.Item("Debit").Value = (Val(PbsSet.Fields.Item("Received").Value & "") * -1 - Val(PbsSet.Fields.Item("GST").Value & "") * -1) * exrate
            ' The GST on this line is kept as a figure for the expense line; the GST line further
            ' down carries the ledger amount.
            GLTrnSet.Fields.Item("GST").Value = Val(PbsSet.Fields.Item("GST").Value & "") * -1 * exrate

            GLTrnSet.Fields.Item("ID").Value = "CPCashout"
            GLTrnSet.Fields.Item("GLStatus").Value = "GLC"
            GLTrnSet.Fields.Item("ExchangeRate").Value = exrate
            GLTrnSet.Fields.Item("Batch").Value = GLBatchNo
            GLTrnSet.Fields.Item("TransID").Value = TransID
            GLTrnSet.Fields.Item("GLFromCode").Value = ""
            GLTrnSet.Fields.Item("Lne").Value = 1

            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransID += 1
            GLTrnSet.Fields.Item("ID").Value = "CPCashout"
            GLTrnSet.Fields.Item("Trntype").Value = "CP"
            GLTrnSet.Fields.Item("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields.Item("BankCtrl5").Value & "")
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Date").Value = PbsSet.Fields.Item("Date").Value
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Reference").Value = Left(PbsSet.Fields.Item("Note1").Value & "", GLTrnSet.Fields.Item("Reference").Size)

            GLTrnSet.Fields.Item("ChqNo").Value = "CshOut"
            GLTrnSet.Fields.Item("InvNo").Value = ""
            GLTrnSet.Fields.Item("BankCtrl").Value = ""
            GLTrnSet.Fields.Item("GSTInputCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCode").Value = ""
            ' Gross amount with the sign flipped: Received -115 gives a Credit of 115, which
            ' equals the 100 + 15 debited on the other two lines.
            GLTrnSet.Fields.Item("Credit").Value = Val(PbsSet.Fields.Item("Received").Value & "") * -1 * exrate
            GLTrnSet.Fields.Item("GST").Value = 0
            GLTrnSet.Fields.Item("GLStatus").Value = "GLC"
            GLTrnSet.Fields.Item("ExchangeRate").Value = exrate
            GLTrnSet.Fields.Item("Batch").Value = GLBatchNo
            GLTrnSet.Fields.Item("TransID").Value = TransID
            GLTrnSet.Fields.Item("GLFromCode").Value = glcode

            GLTrnSet.Fields.Item("Lne").Value = 1
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransID += 1
            GLTrnSet.Fields.Item("ID").Value = "CPCashout"
            GLTrnSet.Fields.Item("Trntype").Value = "CP"
            GLTrnSet.Fields.Item("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields.Item("GSTInputCtrl").Value & "")
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Date").Value = PbsSet.Fields.Item("Date").Value
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Reference").Value = Left(PbsSet.Fields.Item("Note1").Value & "", GLTrnSet.Fields.Item("Reference").Size)

            GLTrnSet.Fields.Item("ChqNo").Value = "CshOut"
            GLTrnSet.Fields.Item("InvNo").Value = ""
            GLTrnSet.Fields.Item("BankCtrl").Value = ""
            GLTrnSet.Fields.Item("GSTInputCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCode").Value = ""
            GLTrnSet.Fields.Item("Debit").Value = Val(PbsSet.Fields.Item("GST").Value & "") * -1 * exrate
            GLTrnSet.Fields.Item("GST").Value = 0
            GLTrnSet.Fields.Item("GLStatus").Value = "GLC"
            GLTrnSet.Fields.Item("ExchangeRate").Value = exrate
            GLTrnSet.Fields.Item("Batch").Value = GLBatchNo
            GLTrnSet.Fields.Item("TransID").Value = TransID
            GLTrnSet.Fields.Item("GLFromCode").Value = glcode

            GLTrnSet.Fields.Item("Lne").Value = 1
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            ' PostGraph gets the same three amounts as the ledger lines; the last argument is -1
            ' for the two debit lines and 0 for the bank credit.
            PostGraph(glcode, PbsSet.Fields.Item("DueDate").Value, "Pmt", (Val(PbsSet.Fields.Item("Received").Value & "") * -1 - Val(PbsSet.Fields.Item("GST").Value & "") * -1) * exrate, -1)
            ' glpostnos gathers every posted code for the GLBalance call after the commit.
            glpostnos = AddGLPost(glpostnos, glcode)
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields.Item("BankCtrl5").Value & ""), PbsSet.Fields.Item("DueDate").Value, "Pmt", Val(PbsSet.Fields.Item("Received").Value & "") * -1 * exrate, 0)
            glpostnos = AddGLPost(glpostnos, SetGLDiv(GLCTRLInfoSet.Fields.Item("BankCtrl5").Value & ""))

            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields.Item("GSTInputCtrl").Value & ""), PbsSet.Fields.Item("DueDate").Value, "Pmt", Val(PbsSet.Fields.Item("GST").Value & "") * -1 * exrate, -1)
            glpostnos = AddGLPost(glpostnos, SetGLDiv(GLCTRLInfoSet.Fields.Item("GSTInputCtrl").Value & ""))
            ' Stamping the source record inside the same transaction means it reads as posted only
            ' if all three lines were saved.
            If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
            PbsSet.Fields.Item("GLPosted").Value = PBSDateDT
            PbsSet.Fields.Item("GLStatus").Value = "GLC"
            PbsSet.Fields.Item("GLBatch").Value = GLBatchNo

            If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)
            ' A single commit covers the ledger lines, the batch counter and the source stamp.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            If trnid > "" Then
                balstart = False
                ' This compares months and years. A March posting date with a February due
                ' date sets balstart.
                If Month(PBSDateDT) <> Month(PbsSet.Fields.Item("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields.Item("DueDate").Value) Then
                    balstart = True
                End If
                ' Runs after the commit and outside any transaction; if it throws, the catch
                ' returns "!" even though the posting stays saved.
                GLBalance(dbLocation, glpostnos, balstart)

            End If
            Return "Success"
        Catch ex As Exception
            ' The log entry is tagged with the class and method name.
            PBS.LogError(Me.GetType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If DBBeginTrans = True Then
                ' Discards every row added or edited since BeginTrans, including the BatchNo
                ' increment.
                DBEngine.Rollback()
            End If
            errorMessage = ex.Message
            ' Callers tell failure apart by the leading "!".
            Return "!" & errorMessage
        End Try
    End Function

    ''' <summary>
    ''' Posts a customer consignment as a two-line journal that moves COGS from the stock control
    ''' account to the customer consignment control account. Unlike CPUpdate, it has no
    ''' NoReceiptIntegration check.
    ''' </summary>
    Public Function CCUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim glpostnos As String = ""
        Dim glcode As String
        Dim counter As Double = 0
        Dim TransID As Double = 0
        Dim balstart As Boolean
        DBEngine.BeginTrans()
        DBBeginTrans = True
        Try
            ' Always uses the customer consignment control code; any Glcode on the source record
            ' is not consulted.
            glcode = SetGLDiv(GLCTRLInfoSet.Fields.Item("CustCsgnCtrl").Value & "")

            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransID += 1
            If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
            ' Same batch numbering as CPUpdate: the counter is incremented and saved inside the
            ' transaction.
            GLBatchNo = Val(GLInfoSet.Fields.Item("BatchNo").Value & "") + 1
            GLInfoSet.Fields.Item("BatchNo").Value = GLBatchNo
            If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

            GLTrnSet.Fields.Item("ChqNo").Value = ""
            GLTrnSet.Fields.Item("Trntype").Value = "GJ"
            GLTrnSet.Fields.Item("GLCode").Value = glcode
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Date").Value = PbsSet.Fields.Item("Date").Value
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            ' Reference is built from CustCode without the Left truncation that CPUpdate applies
            ' to Note1.
            GLTrnSet.Fields.Item("Reference").Value = "Cust Csgn: " & PbsSet.Fields.Item("CustCode").Value

            GLTrnSet.Fields.Item("ChqNo").Value = ""
            GLTrnSet.Fields.Item("InvNo").Value = ""
            GLTrnSet.Fields.Item("BankCtrl").Value = ""
            GLTrnSet.Fields.Item("GSTInputCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCode").Value = ""
            ' COGS converted at exrate: COGS 40 with exrate 1.5 gives a Debit of 60.
            GLTrnSet.Fields.Item("Debit").Value = Val(PbsSet.Fields.Item("COGS").Value & "") * exrate
            GLTrnSet.Fields.Item("GST").Value = 0

            GLTrnSet.Fields.Item("ID").Value = "GJCustCsgn"
            GLTrnSet.Fields.Item("GLStatus").Value = "GLC"
            GLTrnSet.Fields.Item("ExchangeRate").Value = exrate
            GLTrnSet.Fields.Item("Batch").Value = GLBatchNo
            GLTrnSet.Fields.Item("TransID").Value = TransID
            GLTrnSet.Fields.Item("GLFromCode").Value = ""
            GLTrnSet.Fields.Item("Lne").Value = 1

            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransID += 1
            GLTrnSet.Fields.Item("ID").Value = "GJCustCsgn"
            GLTrnSet.Fields.Item("Trntype").Value = "GJ"
            GLTrnSet.Fields.Item("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields.Item("StockCtrl").Value & "")
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Date").Value = PbsSet.Fields.Item("Date").Value
            GLTrnSet.Fields.Item("DueDate").Value = PbsSet.Fields.Item("DueDate").Value
            GLTrnSet.Fields.Item("FromArea").Value = PbsSet.Fields.Item("Area").Value & ""
            GLTrnSet.Fields.Item("Reference").Value = "Cust Csgn: " & PbsSet.Fields.Item("CustCode").Value

            GLTrnSet.Fields.Item("ChqNo").Value = ""
            GLTrnSet.Fields.Item("InvNo").Value = ""
            GLTrnSet.Fields.Item("BankCtrl").Value = ""
            GLTrnSet.Fields.Item("GSTInputCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCtrl").Value = ""
            GLTrnSet.Fields.Item("CredCode").Value = ""
            GLTrnSet.Fields.Item("Credit").Value = Val(PbsSet.Fields.Item("COGS").Value & "") * exrate
            GLTrnSet.Fields.Item("GST").Value = 0
            GLTrnSet.Fields.Item("GLStatus").Value = "GLC"
            GLTrnSet.Fields.Item("ExchangeRate").Value = exrate
            GLTrnSet.Fields.Item("Batch").Value = GLBatchNo
            GLTrnSet.Fields.Item("TransID").Value = TransID
            GLTrnSet.Fields.Item("GLFromCode").Value = glcode
            GLTrnSet.Fields.Item("Lne").Value = 1

            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            ' Both PostGraph calls use the "Jnl" tag, with -1 for the debit line and 0 for the
            ' credit line, as in CPUpdate.
            PostGraph(glcode, PbsSet.Fields.Item("DueDate").Value, "Jnl", Val(PbsSet.Fields.Item("COGS").Value & "") * exrate, -1)
            glpostnos = AddGLPost(glpostnos, glcode)
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields.Item("StockCtrl").Value & ""), PbsSet.Fields.Item("DueDate").Value, "Jnl", Val(PbsSet.Fields.Item("COGS").Value & "") * exrate, 0)
            glpostnos = AddGLPost(glpostnos, SetGLDiv(GLCTRLInfoSet.Fields.Item("StockCtrl").Value & ""))

            ' The source record is stamped inside the transaction, as in CPUpdate.
            If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
            PbsSet.Fields.Item("GLPosted").Value = PBSDateDT
            PbsSet.Fields.Item("GLStatus").Value = "GLC"
            PbsSet.Fields.Item("GLBatch").Value = GLBatchNo

            If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)
            ' Once committed, DBBeginTrans goes False so a later failure does not attempt a
            ' rollback.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            If trnid > "" Then
                balstart = False
                ' Same month-and-year test as in CPUpdate: a due date in a different month or year
                ' from the posting date sets balstart.
                If Month(PBSDateDT) <> Month(PbsSet.Fields.Item("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields.Item("DueDate").Value) Then
                    balstart = True
                End If
                ' Balances only the two codes gathered in glpostnos, after the commit.
                GLBalance(dbLocation, glpostnos, balstart)

            End If

            Return "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If DBBeginTrans = True Then
                DBEngine.Rollback()
            End If
            errorMessage = ex.Message
            ' Returns the same "!" plus message shape as CPUpdate.
            Return "!" & errorMessage
        End Try
    End Function
End Class
