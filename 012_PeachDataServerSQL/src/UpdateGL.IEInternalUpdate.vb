' Posts one internal workshop job, the current PbsSet record, to the general ledger as a balanced
' set of journal lines inside a single DAO transaction. Each line is added to GLTrnSet with the
' same new batch number, an ID made from "GJW" plus the due date, and an amount multiplied by
' exrate. Each line is then passed to PostGraph and its account is added to tmpmodule through
' AddGLPost. After the lines are written, the source record is stamped as posted and the
' transaction is committed. GLBalance runs only when trnid is supplied, and it receives the
' collected account list. PbsSet, GLCTRLInfoSet, GLInfoSet, GLSet and GLTrnSet must already be
' open, and PbsSet must be positioned on the job.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Microsoft.Office.Interop.Access.Dao

Partial Class UpdateGL

    ''' <summary>
    ''' Returns "Success", or "!" followed by the error message. Every posted amount is the stored
    ''' value times exrate. The only check made on trnid is whether it is non-empty, which decides
    ''' whether balances are recalculated.
    ''' </summary>
    Public Function IEInternalUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim result As String
        Dim tmpmodule As String = ""
        Dim exval As Double
        Dim expacct As String
        Dim tg As String
        ' Numbers the journal lines of this call in sequence, starting at 1, and the value is
        ' written to TransID.
        Dim trnref As Double = 0

        DBEngine.BeginTrans()
        ' This flag lets the Catch block roll back only when a transaction is open, and it is
        ' cleared straight after the commit.
        DBBeginTrans = True

        Try
            expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
            tg = ""

            ' A division suffix is taken from the purchase control account only when no global
            ' GLDivision is set. For example, "4000.01" gives a dot at position 5, and Mid returns
            ' ".01". That value, held in tg, is later passed to genDivision for the labour,
            ' freight, stock variance and internal lines, but not for the GST, stock or customer
            ' lines.
            If (InStr(expacct, ".") > 0) And GLDivision = "" Then
                Dim tx As Integer
                tx = InStr(expacct, ".")
                tg = Trim(Mid(expacct, tx, 3))
            End If

            'header, DueDate, Customer, Reference, Amount
            AddNewRec(GLTrnSet)
            ' The header line gets TransID 1, and each later line increments the counter before
            ' being written.
            trnref = trnref + 1


            EditRec(GLInfoSet)
            ' Val of an empty field is 0, so the first batch ever created is 1. The counter is
            ' saved back before any line is written, and it is saved inside the transaction.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            UpdateRec(GLInfoSet)

            GLTrnSet.Fields("GLCode").Value = expacct

            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            ' All lines of one posting share this ID, so the later Seek calls look up the key pair
            ' of this ID and the account.
            GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

            ' The credit is the net goods value: Total minus Freight, Labour and GST. With Total
            ' 115, Freight 5, Labour 20, GST 10 and exrate 1, the result is 80. The line adds to
            ' whatever Credit the record already holds.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("Freight").Value & "") - Val(PbsSet.Fields("Labour").Value & "") - Val(PbsSet.Fields("GST").Value & "")) * exrate

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = trnref

            ' This repeats the net amount from the credit line so that PostGraph receives the same
            ' figure. A trailing 0 marks the credit side, while the debit lines below pass -1.
            exval = (Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("Freight").Value & "") - Val(PbsSet.Fields("Labour").Value & "") - Val(PbsSet.Fields("GST").Value & "")) * exrate
            UpdateRec(GLTrnSet)
            PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", exval, 0)

            tmpmodule = AddGLPost(tmpmodule, expacct)

            'posting labour
            If Val(PbsSet.Fields("labour").Value & "") <> 0 Then

                expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
                ' Jobs entered from "WI" use WILabourCtrl in place of LabourCtrl, but only when
                ' WILabourCtrl is non-empty.
                If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "WI" Then
                    If Trim(GLCTRLInfoSet.Fields("WILabourCtrl").Value & "") > "" Then
                        expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WILabourCtrl").Value & ""))
                    End If
                End If
                expacct = genDivision(expacct, tg)

                AddNewRec(GLTrnSet)

                trnref = trnref + 1

                GLTrnSet.Fields("GLCode").Value = expacct

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

                ' In the example above, this credits 20 to the labour account.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Labour").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnref

                UpdateRec(GLTrnSet)
                PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Labour").Value & "") * exrate, 0)

                tmpmodule = AddGLPost(tmpmodule, expacct)
            End If

            If Val(PbsSet.Fields("GST").Value & "") <> 0 Then

                expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))
                ' The lookup key is this posting's ID with the GST payable account. A new record
                ' is added whether or not the Seek finds a match.
                GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), expacct)
                AddNewRec(GLTrnSet)

                trnref = trnref + 1

                GLTrnSet.Fields("GLCode").Value = expacct

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

                ' In the example, this credits 10 GST.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("GST").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnref

                UpdateRec(GLTrnSet)
                PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * exrate, 0)

                tmpmodule = AddGLPost(tmpmodule, expacct)
            End If

            If Val(PbsSet.Fields("Freight").Value & "") <> 0 Then

                expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & ""))
                expacct = genDivision(expacct, tg)
                GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), expacct)
                AddNewRec(GLTrnSet)

                trnref = trnref + 1

                GLTrnSet.Fields("GLCode").Value = expacct

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

                ' In the example, this credits the remaining 5, bringing the credits to 80+20+10+5
                ' = 115.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Freight").Value & "") * exrate

                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnref
                UpdateRec(GLTrnSet)

                PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Freight").Value & "") * exrate, 0)

                tmpmodule = AddGLPost(tmpmodule, expacct)
            End If

            ' The customer control account is the default for the debit side of the job.
            expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))

            ' The record's own Glcode replaces the default account only when that code is found in
            ' GLSet. An unknown or blank code leaves the control account in place.
            If Trim(PbsSet.Fields("Glcode").Value & "") <> "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If GLSet.NoMatch = False Then
                    expacct = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If

            GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), expacct)
            AddNewRec(GLTrnSet)

            trnref = trnref + 1

            GLTrnSet.Fields("GLCode").Value = expacct

            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
            ' This debits the full Total, 115 in the example, which balances the four credit lines
            ' above. The line is written whether or not Labour, GST or Freight were posted.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = trnref
            UpdateRec(GLTrnSet)

            PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)

            tmpmodule = AddGLPost(tmpmodule, expacct)

            'COGS
            If (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) <> 0 Then

                expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                AddNewRec(GLTrnSet)

                trnref = trnref + 1

                GLTrnSet.Fields("GLCode").Value = expacct

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

                ' This credits the stock control account with the stocked cost.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate

                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnref
                UpdateRec(GLTrnSet)

                PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, 0)

                tmpmodule = AddGLPost(tmpmodule, expacct)

                expacct = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), tg)
                GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), expacct)
                AddNewRec(GLTrnSet)

                trnref = trnref + 1

                GLTrnSet.Fields("GLCode").Value = expacct

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

                ' This debits stock variance with the same stocked cost, so the pair nets to zero
                ' across the two accounts.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnref
                UpdateRec(GLTrnSet)

                PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, -1)

                tmpmodule = AddGLPost(tmpmodule, expacct)
            End If
            ' When a stock item is named, the full Total is moved from stock variance to the
            ' internal workshop account as a further balanced credit and debit pair.
            If Trim(PbsSet.Fields("StockID").Value & "") > "" Then

                expacct = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), tg)
                AddNewRec(GLTrnSet)

                trnref = trnref + 1

                GLTrnSet.Fields("GLCode").Value = expacct

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

                ' This credits stock variance with Total times exrate.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnref
                UpdateRec(GLTrnSet)

                'ADD Credit
                PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, 0)

                tmpmodule = AddGLPost(tmpmodule, expacct)

                expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WInternalCtrl").Value & ""))
                ' The labour control account is used only when SetGLDiv returns an empty internal
                ' workshop account.
                If expacct = "" Then
                    expacct = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
                End If
                expacct = genDivision(expacct, tg)
                GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), expacct)
                AddNewRec(GLTrnSet)

                trnref = trnref + 1

                GLTrnSet.Fields("GLCode").Value = expacct

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")

                ' This debits the internal workshop account with the same Total, which matches the
                ' stock variance credit above.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnref
                UpdateRec(GLTrnSet)

                PostGraph(expacct, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)

                tmpmodule = AddGLPost(tmpmodule, expacct)

            End If


            ' The job is stamped with the posting date, the status "GLC" and the batch number, so
            ' it can be traced to its ledger lines. This is done inside the transaction, so it
            ' commits or rolls back together with them.
            EditRec(PbsSet)

            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo

            UpdateRec(PbsSet)

            ' The lines and the stamp are committed before GLBalance runs. If GLBalance throws,
            ' the posting stays committed, no rollback is tried because the flag is already False,
            ' and the caller still gets the "!" result.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            If trnid > "" Then
                Dim recalcVing As Boolean = False

                ' Both the month and the year are compared. Posting in a different month
                ' from the due date sets the recalculation flag.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
                    recalcVing = True
                End If
                ' Only the accounts collected in tmpmodule during this posting are passed on for
                ' balancing.
                GLBalance(dbLocation, tmpmodule, recalcVing)
            End If

            result = "Success"
        Catch ex As Exception
            ' The error is logged with the class and method name before any rollback happens.
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If DBBeginTrans Then
                ' Rolling back here undoes the batch number increment, every journal line added
                ' and the job stamp.
                DBEngine.Rollback()
            End If
            errorMessage = ex.Message
            ' The leading "!" tells callers that this is an error message and not "Success". The
            ' message is also kept in errorMessage.
            result = "!" & errorMessage
        End Try

        Return result
    End Function
End Class
