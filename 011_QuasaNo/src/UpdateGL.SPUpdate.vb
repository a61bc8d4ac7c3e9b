' Posts the supplier payment held in the current PbsSet record to the general ledger as a balanced
' set of GLTrnSet rows, all inside one database transaction. It takes the next batch number from
' GLInfoSet and writes a creditors-control debit and a bank credit for the received amount times
' the exchange rate. When a discount is present, it adds journal rows that move the discount and
' any GST against the creditors control. Each row is also passed to PostGraph, and its account
' code is gathered into PostGL by AddGLPost. The payment is then stamped as posted and the
' transaction committed; when a transaction id is given, GLBalance is run on the gathered codes.
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Imports System.Math

Partial Friend Class UpdateGL

    ''' <summary>
    ''' Every amount posted is the stored amount times exrate. The value of trnid is only tested for
    ''' being non-blank, which decides whether GLBalance runs. PbsSet and GLCTRLInfoSet must already
    ''' sit on the payment and control records, and GLSet and SuppSet must have indexes set so Seek
    ''' works. Returns "Success", or the error text prefixed with "!".
    ''' </summary>
    Function SPUpdate(ByVal exrate As Single, Optional trnid As String = "") As String
        'exrate
        Dim PostStr As String
        Dim Spre As String
        Dim glcode As String
        Spre = ""
        ' Numbers the rows of this posting from 1 and is raised right after each AddNewRec, so
        ' rows get 1 and 2, then 3 to 5 when a discount and GST apply.
        Dim TransID As Double = 0
        ' Collects the account codes touched, through AddGLPost, for the GLBalance call after the
        ' commit.
        Dim PostGL As String = ""
        DBEngine.BeginTrans()
        ' Set straight after BeginTrans so the catch block knows a rollback is needed.
        DBBeginTrans = True
        Try
            ' A False result from AddNewRec, EditRec or UpdateRec becomes an exception carrying
            ' errorMessage, so the catch rolls back everything written so far.
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
            TransID += 1
            If EditRec(GLInfoSet) = False Then Throw New Exception(CStr(errorMessage))
            ' Val of the field joined to "" turns a Null or blank BatchNo into 0, so the first
            ' batch is 1. The new number is saved inside the transaction, so a rollback also
            ' undoes it.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1

            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            If UpdateRec(GLInfoSet) = False Then Throw New Exception(CStr(errorMessage))

            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value  'pbsset due date
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & "" 'pbsset area
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "") 'pbsset EnteredFrom 
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value  'pbsset Date
            ' Truncated to 10 characters: cheque "123456789" gives "CP12345678".
            GLTrnSet.Fields("ID").Value = Left("CP" & PbsSet.Fields("Chequeno").Value & "", 10) 'pbsset Chequeno
            ' Each text field is cut with Left to the column's Size so the update does not fail on
            ' long values.
            GLTrnSet.Fields("ChqNo").Value = Left(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"    'CP
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & "")
            GLTrnSet.Fields("CredCode").Value = Left(PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("CredCode").Size)
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' Received 100 at exrate 1.5 gives a debit of 150.
            GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Received").Value & "") * exrate
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
            ' The bank account defaults to BankCtrl1. A non-blank GLCtrl on the payment replaces
            ' it only when Seek finds that code in GLSet; otherwise the default stays without any
            ' error.
            glcode = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl1").Value & "") ' BankCtrl1
            If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
                '''''BankCtrl from BTACS
                GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))
                If GLSet.NoMatch = False Then
                    glcode = SetGLDiv(PbsSet.Fields("GLCtrl").Value & "")
                End If
            End If
            ' This row carries the bank code in BankCtrl while its GLCode is the creditors
            ' control; the second row puts the bank code in GLCode and leaves BankCtrl blank.
            GLTrnSet.Fields("BankCtrl").Value = glcode
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
            ' Passes -1 as the last argument for this row; the bank row passes 0.
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & "") * exrate, -1)
            PostGL = AddGLPost(PostGL, SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
            ' The second row repeats the payment fields but fills Credit instead of Debit, so the
            ' pair balances: 150 debit to creditors, 150 credit to bank.
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
            TransID += 1
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value  'pbsset due date
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & "" 'pbsset area
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value  'pbsset Date
            GLTrnSet.Fields("ID").Value = Left("CP" & PbsSet.Fields("Chequeno").Value & "", 10) 'pbsset ID
            GLTrnSet.Fields("ChqNo").Value = Left(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"    'CP
            'convert gltemp account to bank code
            GLTrnSet.Fields("GLCode").Value = glcode '"BankCtrl"
            GLTrnSet.Fields("CredCode").Value = Left(PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("CredCode").Size)
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("Received").Value & "") * exrate
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID

            GLTrnSet.Fields("GLFromCode").Value = ""

            GLTrnSet.Fields("Lne").Value = 1
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))

            PostGraph(glcode, PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & "") * exrate, 0)
            PostGL = AddGLPost(PostGL, glcode)
            '''''''''''''''''''''''''''''''''''''''' GL
            If Val(PbsSet.Fields("Discount").Value & "") <> 0 Then
                ' Starts as the exchange-variance account. If the supplier Seek fails, this value
                ' is used without the empty check or the GLSet check below.
                Dim dbparts As String = SetGLDiv(Trim(GLCTRLInfoSet.Fields("ExchangeCtrl").Value & ""))
                SuppSet.Seek("=", PbsSet.Fields("SuppCode").Value & "")
                If SuppSet.NoMatch = False Then
                    ' Import suppliers post the discount to the exchange-variance control; all
                    ' others post it to the discount-received control.
                    If (SuppSet.Fields("Import").Value = True) Then
                        dbparts = SetGLDiv(Trim(GLCTRLInfoSet.Fields("ExchangeCtrl").Value & ""))
                        If dbparts = "" Then Throw New Exception("No GLCode for Exchange Rate Variance Control")
                    Else
                        dbparts = SetGLDiv(Trim(GLCTRLInfoSet.Fields("DiscRecCtrl").Value & ""))
                        If dbparts = "" Then Throw New Exception("No GLCode for Discount Received Control")
                    End If
                    GLSet.Seek("=", dbparts)
                    ' Stops the posting if the chosen account is missing from GLSet.
                    If GLSet.NoMatch = True Then Throw New Exception("GLCode:" & dbparts & " for Discount Received or Exvchange Rate Variance Control Not found...")
                End If
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
                TransID += 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value  'pbsset due date
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & "" 'pbsset area
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value  'pbsset Date
                GLTrnSet.Fields("Trntype").Value = "GJ"
                ' Unlike the cheque rows, the ID comes from the due date as day, month and
                ' two-digit year. Discount journals with the same due date therefore share an ID.
                GLTrnSet.Fields("ID").Value = "GJDR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("GLCode").Value = dbparts
                GLTrnSet.Fields("Reference").Value = Left("Disc Received:" & PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("Reference").Size)
                ' The sign is flipped, so a discount of 10 at rate 1 is a debit of -10. The row
                ' also records GST as -GST times exrate.
                GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Discount").Value & "") * -1 * exrate
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("GST").Value = Val(PbsSet.Fields("GST").Value & "") * -1 * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransID

                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
                PostGraph(dbparts, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Discount").Value & "") * (-1) * exrate, -1)
                PostGL = AddGLPost(PostGL, dbparts)
                ''''''''''''''''''''''''''''''''''''''''''' GST entry
                If Val(PbsSet.Fields("GST").Value & "") <> 0 Then
                    ' The GST input control is used without a GLSet existence check.
                    Dim dbparts2 As String = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
                    TransID += 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value  'pbsset due date
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & "" 'pbsset area
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value  'pbsset Date
                    GLTrnSet.Fields("ID").Value = "GJDR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("GLCode").Value = dbparts2
                    GLTrnSet.Fields("Reference").Value = Left("Disc Received:" & PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("GST").Value & "") * -1 * exrate
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("BankCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = Spre
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
                    PostGraph(dbparts2, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * -1 * exrate, -1)
                    PostGL = AddGLPost(PostGL, dbparts2)
                    '' end GST
                End If
                ' Offsets both journal rows on the creditors control. With a discount of 10 and
                ' GST of 1 at rate 1, the debits are -10, -1 and 11, which net to zero.
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
                TransID += 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value  'pbsset due date
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & "" 'pbsset area
                GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "") 'pbsset EnteredFrom 
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value  'pbsset Date
                GLTrnSet.Fields("ID").Value = "GJDR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & "")
                GLTrnSet.Fields("Reference").Value = Left("Disc Received:" & PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Debit").Value = (Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & "")) * exrate
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
                glcode = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl1").Value & "")
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransID

                GLTrnSet.Fields("GLFromCode").Value = ""
                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(CStr(errorMessage))
                PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & "")) * exrate, -1)
                PostGL = AddGLPost(PostGL, SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''' end discounts
            If EditRec(PbsSet) = False Then Throw New Exception(CStr(errorMessage))
            ' The posted date is PBSDateDT, and the same batch number is written to the payment
            ' and its GL rows.
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            If UpdateRec(PbsSet) = False Then Throw New Exception(CStr(errorMessage))
            ' The flag is cleared after CommitTrans, so the catch block rolls back only while the
            ' transaction is still open, a failed commit included.
            DBEngine.CommitTrans()
            DBBeginTrans = False
            ' GLBalance runs after the commit. If it fails, the catch finds the flag cleared, so
            ' the committed rows stay while the method still returns "!" text.
            If trnid > "" Then
                Dim M0 As Boolean = False
                ' The months and the years are compared. The same month in different years gives
                ' True.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then M0 = True
                ' M0 is True when PBSDateDT and the due date fall in different calendar months.
                GLBalance(dbLocation, PostGL, M0)
            End If
            PostStr = "Success"
        Catch ex As Exception
            ' The log entry names the class and this method, followed by the exception text.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message
            ' The "!" prefix lets callers tell failure from "Success"; errorMessage is also left
            ' holding the same text.
            PostStr = "!" & errorMessage
        End Try
        Return PostStr
    End Function


End Class
