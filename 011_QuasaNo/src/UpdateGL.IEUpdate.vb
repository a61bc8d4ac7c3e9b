' Posts the invoice in the current PbsSet record into the journal set GLTrnSet as day-level totals
' and marks the invoice posted, all inside one DBEngine transaction. IEUpdate runs a fixed
' sequence of sections: net sales, then each non-zero charge, the balancing receivables or deposit
' debit, and the cost-of-goods, NSCOGS and floor-plan credit and debit pairs. Each section repeats
' one pattern on the shared GLTrnSet cursor: Seek the row for its ID prefix, due date and account,
' then add it or edit it and accumulate into it. It then sets the fields, saves with UpdateRec,
' optionally calls PostGraph and records the account through AddGLPost. The batch number fixed in
' the first section is stamped on every row and on the invoice, and any failed helper throws, so
' everything rolls back in one place and the caller gets a "!" result.
Partial Friend Class UpdateGL

    ''' <summary>
    ''' Posts the current PbsSet invoice into GLTrnSet as daily journal totals, one row per account
    ''' and due date. Every amount is multiplied by exrate. Returns "Success", or "!" followed by
    ''' the error text on failure. DontPostGraph skips every PostGraph call. A non-empty trnID only
    ''' triggers the balance refresh after commit.
    ''' </summary>
    Public Function IEUpdate(ByVal exrate As Single, Optional ByVal trnID As String = "", Optional ByVal DontPostGraph As Boolean = False) As String

        ' sw is started before BeginTrans and stopped just before CommitTrans, so on success it
        ' spans the whole posting.
        Dim sw As Stopwatch = New Stopwatch
        ' result is assigned only at the very end of the Try block, so the only non-error value
        ' this method returns is "Success".
        Dim result As String
        Dim genDivisionName As String
        ' floorPlanCost is held in invoice terms, before exrate; each floor-plan amount below
        ' multiplies it by exrate.
        Dim floorPlanCost As Double
        ' DiffCode holds the 1-based position of the first dot in the sales account, as InStr
        ' returns it.
        Dim DiffCode As Integer
        Dim IEAccount As String
        Dim cogsValue As Double
        ' accountsPostedTo collects each account written in this call through AddGLPost, and
        ' GLBalance later receives it as one value.
        Dim accountsPostedTo As String
        ' glTransID is written into each row's TransID and goes up by one for each row added in
        ' this call.
        Dim glTransID As Double
        sw.Start()
        accountsPostedTo = ""

        ' Both values are reset at the start of each call. With glTransID at 0, a first added row
        ' gets TransID 1 and a second added row gets 2.
        glTransID = 0
        ' DBBeginTrans tells the Catch block whether a rollback is due. It is set only after
        ' BeginTrans has run.
        DBEngine.BeginTrans()
        DBBeginTrans = True
        ' From here on, every failure lands in the Catch block, whether it is a thrown helper
        ' result or any other exception.
        Try
            ' IE import as a daily sales total
            ' =============================================
            If Trim(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & "") > "" And Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & "") > "" Then
                ' floorPlanCost is used only when both FloorPlanCtrl and FloorPlanStockCtrl are
                ' set. Otherwise it is 0, which skips the floor-plan block and leaves the whole
                ' COGS less NSCOGS on the stock lines.
                floorPlanCost = Val(PbsSet.Fields("FloorPlanCost").Value & "")
            Else
                floorPlanCost = 0
            End If
            ' Special Code for Sales Control Sliding Divisions
            IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("SalesCtrl").Value & ""))
            ' WI invoices use WISalesCtrl when it is configured. Otherwise they use SalesCtrl like
            ' every other entry.
            If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "WI" Then
                If Trim(GLCTRLInfoSet.Fields("WISalesCtrl").Value & "") > "" Then
                    ' The WI account goes through SetGLDiv just as SalesCtrl does, so an empty
                    ' WISalesCtrl leaves the SalesCtrl result in place.
                    IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WISalesCtrl").Value & ""))
                End If
            End If
            ' The invoice's own GlCode replaces the control account only when Seek finds it in
            ' GLSet. An unknown code falls back to the sales control account without an error.
            If Trim(PbsSet.Fields("GlCode").Value & "") > "" Then
                ' The Seek searches GLSet on its current index with the trimmed invoice code, and
                ' only NoMatch is read afterwards.
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If GLSet.NoMatch = False Then
                    ' The invoice's code is used exactly as written, without SetGLDiv, unlike the
                    ' control accounts chosen above.
                    IEAccount = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If

            ' An empty division name makes genDivision receive "" for every account below.
            genDivisionName = ""
            ' With no GLDivision set and a dot in the sales account, the division is the dot plus
            ' the next two characters. For example, "4100.25" gives ".25". genDivision applies it
            ' to labour, freight, other, agent, duty and stock-variance accounts. The GST,
            ' receivables, stock, NSCOGS and floor-plan stock accounts do not get it. It stays
            ' empty otherwise.
            If InStr(IEAccount, ".") > 0 And GLDivision = "" Then   ' The NSW Raw Sugar Trap
                ' For a sales account of "4100.2", InStr returns 5 here. The test uses the final
                ' sales account, including a GlCode override.
                DiffCode = InStr(IEAccount, ".")
                ' Mid takes up to three characters starting at the dot, so a short tail yields
                ' less. "4100.2" gives ".2", and an account ending in a bare dot gives ".".
                genDivisionName = Trim(Mid(IEAccount, DiffCode, 3))
            End If
            ' ===============================================
            GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
            ' Only this first lookup raises the batch number. It runs when it adds a new row,
            ' because no row matched or the matched row is exported. GLInfoSet.BatchNo goes up by
            ' one and is saved inside the transaction, so a rollback also undoes the increment.
            ' Every later row in this call reuses GLBatchNo.
            If GLTrnSet.NoMatch Then
                ' AddNewRec, EditRec and UpdateRec report failure by returning False and leaving
                ' the text in errorMessage. Throwing here sends every failure to the single
                ' rollback in the Catch block.
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                ' A brand-new row moves glTransID up by one, so as the first row of the call it
                ' gets 1.
                glTransID = glTransID + 1
                If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                ' Val on an empty BatchNo gives 0, so the first batch ever issued is 1. With 41
                ' stored, this call uses 42 for every row and for the invoice's GLBatch.
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
            Else
                ' A row already marked Exported is left untouched. A fresh row with the same ID
                ' and account is added, so exported totals are never changed.
                If GLTrnSet.Fields("Exported").Value = True Then
                    ' The field writes below go to the row this call adds, while the exported row
                    ' keeps its totals.
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                    If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                Else
                    ' An unexported row for the day is edited and accumulated. The batch number is
                    ' not raised; the row keeps its own batch and TransID is read from GLInfoSet.
                    If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    ' On this path the batch comes from the matched row and no new batch number is
                    ' issued. Every later row and the invoice's GLBatch take that existing batch.
                    ' For example, an unexported row with Batch 17 makes the whole call post under
                    ' 17.
                    GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                    ' When the first row is edited, counting resumes from GLInfoSet's TransID. If
                    ' that holds 7, the next row added in this call gets 8.
                    glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If

            ' On an edited row these writes restate the ID and account that the Seek matched. On a
            ' new row they fill the record in from the invoice.
            GLTrnSet.Fields("GLCode").Value = IEAccount
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            ' EnteredFrom is written only on the sales row. The other rows leave it as it was or
            ' empty.
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            ' Date is overwritten on every write, so an accumulated row carries the date of the
            ' last invoice added into it. DueDate stays the same because it is part of the key.
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' ID is rebuilt from the DueDate just stored, so it matches the key that the next Seek
            ' for this day will use.
            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Sales"
            ' This credit is the net sales amount: Total minus every charge that is posted to its
            ' own account below. Example: Total 1100, Freight 50, Labour 100, GST 100 and the
            ' others 0 give 850 times exrate. A new row's empty Credit reads as 0 through Val(...
            ' & ""), so the same addition works for new and existing rows.
            ' cogsValue is the net sales amount, credited below and sent to the sales account graph.
            cogsValue = (Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("Freight").Value & "") - Val(PbsSet.Fields("Labour").Value & "") - Val(PbsSet.Fields("GST").Value & "") - Val(PbsSet.Fields("AgentCost").Value & "") - Val(PbsSet.Fields("OtherCost").Value & "") - Val(PbsSet.Fields("Duty").Value & "")) * exrate
            ' If the charges exceed Total, cogsValue is negative and this addition lowers the
            ' row's existing credit instead of raising it.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + cogsValue
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            ' ExchangeRate is replaced, not combined, so a row holding totals from several
            ' invoices shows only the rate of the last one.
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = glTransID
            ' The row is saved here, before the next section's Seek moves GLTrnSet to another
            ' record. An unsaved add or edit would not carry over that move.
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            ' Credit lines pass 0 and debit lines pass -1 as the last PostGraph argument.
            If DontPostGraph = False Then
                ' The amount sent is the exrate-scaled figure just added to the credit, not the
                ' row's running total.
                PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", cogsValue, 0)
            End If
            ' accountsPostedTo is read only by GLBalance after commit.
            accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)
            ' ===============================================
            If Val(PbsSet.Fields("labour").Value & "") <> 0 Then
                ' Labour goes to LabourCtrl, passed through genDivision with genDivisionName. The
                ' test above uses Val, so an empty or non-numeric Labour counts as 0 and the
                ' section is skipped.
                IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), genDivisionName)
                ' If this account equals one already written above for the same day, the Seek
                ' finds that row and the labour credit is added into it.
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                ' Unlike the sales row, none of these branches edits GLInfoSet, so the batch
                ' number stays as the first section set it. The same holds in every later section.
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' For example, Labour 100 with exrate 1.5 adds 150 to the row's credit.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Labour").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                ' Batch is overwritten with GLBatchNo, so an unexported row found here moves to
                ' this call's batch even if it held another number.
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Labour").Value & "") * exrate, 0)
                End If
                ' AddGLPost receives the list built so far and returns it with this account
                ' included.
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)
            End If
            ' ===============================================
            If Val(PbsSet.Fields("GST").Value & "") <> 0 Then
                ' GST posts to GSTPayableCtrl without the division suffix, unlike the other
                ' charges.
                IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))

                ' Like the other sales-side rows, GST uses the "GJI" day ID, so GST from several
                ' invoices with the same due date sums into one row.
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' For example, GST 100 at exrate 1 adds 100 here, which is the same amount the
                ' net-sales credit left out.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("GST").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)
            End If

            If Val(PbsSet.Fields("Freight").Value & "") <> 0 Then
                ' Freight gets the division through genDivision, as labour does. The same
                ' FreightCtrl row may later receive duty as well.
                IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & "")), genDivisionName)
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' For example, Freight 50 at exrate 2 adds 100 to this credit.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Freight").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Freight").Value & "") * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)
            End If

            ' OtherCost uses WISubletCtrl when set, otherwise LabourCtrl. In that case it
            ' accumulates into the same row as labour.
            If Val(PbsSet.Fields("OtherCost").Value & "") <> 0 Then
                ' An empty WISubletCtrl falls back to LabourCtrl. OtherCost then adds into the
                ' labour row's credit when both amounts are non-zero.
                If Trim(GLCTRLInfoSet.Fields("WISubletCtrl").Value & "") > "" Then
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("WISubletCtrl").Value & "")), genDivisionName)
                Else
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), genDivisionName)
                End If
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' For example, OtherCost 20 at exrate 1 adds 20 to whichever row was chosen above.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("OtherCost").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("OtherCost").Value & "") * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)
            End If

            ' AgentCost uses WIChargesCtrl when set, otherwise LabourCtrl. In that case it can
            ' share a row with labour or other costs.
            If Val(PbsSet.Fields("AgentCost").Value & "") <> 0 Then
                ' WIChargesCtrl is tested only for being non-empty. Without it, agent cost goes to
                ' the LabourCtrl row with the same division.
                If Trim(GLCTRLInfoSet.Fields("WIChargesCtrl").Value & "") > "" Then
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("WIChargesCtrl").Value & "")), genDivisionName)
                Else
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), genDivisionName)
                End If
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' For example, AgentCost 40 at exrate 1 with no WIChargesCtrl adds 40 to the
                ' labour row's credit for the day.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("AgentCost").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("AgentCost").Value & "") * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

            End If
            ' ===============================================
            If Val(PbsSet.Fields("Duty").Value & "") <> 0 Then
                ' Duty posts to FreightCtrl when set, otherwise LabourCtrl. Either way it can add
                ' into a row already written for freight or labour.
                If Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & "") > "" Then
                    ' Only FreightCtrl being non-empty is checked, so duty goes to the freight
                    ' account even when this invoice has no freight.
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & "")), genDivisionName)
                Else
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), genDivisionName)
                End If

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' For example, Duty 30 and Freight 50 at exrate 1 with FreightCtrl set leave the
                ' freight row with 80 of credit from this invoice.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Duty").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Duty").Value & "") * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

            End If
            ' ===============================================

            IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
            ' The balancing debit goes to CustCtrl by default. It goes to DepositCtrl only when
            ' that account is set and PriorPayments is positive.
            If Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & "") > "" Then
                ' Only the sign of PriorPayments is tested and its size plays no part, so the
                ' whole Total still goes to the chosen account. For example, PriorPayments 1 and
                ' Total 1100 debit 1100 to DepositCtrl.
                If Val(PbsSet.Fields("PriorPayments").Value & "") > 0 Then
                    IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & ""))
                End If

            End If
            ' The receivables row uses the same "GJI" day key, so the day's debits build up in one
            ' row per account.
            GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
            If GLTrnSet.NoMatch Then
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                glTransID = glTransID + 1
            Else
                If GLTrnSet.Fields("Exported").Value = True Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If
            GLTrnSet.Fields("GLCode").Value = IEAccount
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Sales"

            ' The receivables debit is Total times exrate. When every non-zero component is
            ' posted, this debit equals the sum of the credits above. For example, Total 1100,
            ' Freight 50, Labour 100 and GST 100 credit 850 + 100 + 100 + 50 = 1100.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") * exrate)

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = glTransID
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            If DontPostGraph = False Then
                ' -1 marks the debit side, matching the Debit column just updated. The amount is
                ' the full Total times exrate.
                PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)
            End If
            accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)
            ' ===============================================

            If Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - floorPlanCost <> 0 Then
                ' StockCtrl gets no division, while its matching debit below goes through
                ' genDivision. For example, COGS 600, NSCOGS 100 and floorPlanCost 200 give 300
                ' credited here.
                IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                ' This row keeps the "GJI" ID while its Reference says COGS. If StockCtrl matches
                ' an account used above, it adds into that same row.
                GLTrnSet.Fields("Reference").Value = "Daily COGS"
                ' This is the same figure as the test above, scaled by exrate. A negative result
                ' lowers the credit rather than creating a debit.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + ((Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - floorPlanCost) * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - floorPlanCost) * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

                ' The stock-variance debit mirrors the stock credit, so this pair balances on its
                ' own. In the example, 300 is credited to stock and 300 is debited here.
                IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), genDivisionName)
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily COGS"
                ' This is the same scaled amount as the stock credit, written to the Debit column
                ' of the variance row.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + ((Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - floorPlanCost) * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - floorPlanCost) * exrate, -1)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

            End If
            ' ===============================================
            If Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then
                ' NSCOGSCtrl gets no division. When NSCOGSCtrl is empty this block is skipped,
                ' while the stock lines above still leave NSCOGS out.
                IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))
                ' The "GJN" prefix keeps these rows apart from the "GJI" rows. StockVarCtrl can
                ' therefore hold a GJI row from the COGS pair and a separate GJN row from this
                ' pair on the same day.
                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily NSCOGS"
                ' For example, NSCOGS 100 at exrate 1 credits 100 here and debits 100 to stock
                ' variance below.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("NSCOGS").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

                ' This is the same StockVarCtrl account as in the COGS pair, but it is looked up
                ' under "GJN", so its amount goes to a separate row.
                IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), genDivisionName)
                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily NSCOGS"
                ' The debit equals the NSCOGS credit just written, so the NSCOGS pair balances by
                ' itself.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("NSCOGS").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, -1)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

            End If

            ' floorPlanCost is non-zero only when both floor-plan control accounts are configured.
            ' Its credit goes to FloorPlanStockCtrl. The matching debit goes to StockVarCtrl when
            ' PurchCtrl and StockCtrl are the same account, and to FloorPlanCtrl otherwise.
            If floorPlanCost <> 0 Then
                ' FloorPlanStockCtrl gets no division and shares the "GJN" day key. If it matches
                ' NSCOGSCtrl, both amounts add into one row.
                IEAccount = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily FPCOGS"
                ' For example, floorPlanCost 200 at exrate 1 credits 200 here. The stock credit
                ' above already left those 200 out.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (floorPlanCost * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", floorPlanCost * exrate, 0)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

                ' When purchases and stock share one control account, the floor-plan debit goes to
                ' stock variance instead of FloorPlanCtrl.
                If Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                    ' The two control accounts are compared as trimmed codes, before SetGLDiv.
                    ' Either choice then goes through genDivision.
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), genDivisionName)
                Else
                    IEAccount = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & "")), genDivisionName)
                End If
                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEAccount)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    glTransID = glTransID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = glTransID + 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        glTransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEAccount
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily FPCOGS"
                ' The debit equals the floor-plan credit just written, so this pair also balances
                ' on its own.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (floorPlanCost * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = glTransID
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                If DontPostGraph = False Then
                    PostGraph(IEAccount, PbsSet.Fields("DueDate").Value, "Jnl", floorPlanCost * exrate, -1)
                End If
                accountsPostedTo = AddGLPost(accountsPostedTo, IEAccount)

            End If

            ' The invoice is marked posted inside the same transaction as the journal rows. Either
            ' both are committed or neither is. GLBatch records the batch number used by every row
            ' from this call.
            If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
            ' GLPosted gets PBSDateDT, the same value that decides AccPeriod after the commit.
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            ' GLBatchNo is the number fixed in the sales section: either a newly issued batch or
            ' the batch of the unexported row that was edited.
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)
            sw.Stop()
            ' =====================================
            DBEngine.CommitTrans()
            ' DBBeginTrans is cleared right after the commit. An exception from GLBalance below
            ' still reaches Catch and returns "!" text, but no rollback is attempted and the
            ' posted rows stay committed.
            DBBeginTrans = False

            ' Balances are refreshed only when trnID is given, and only after the commit. It
            ' covers the accounts collected in accountsPostedTo.
            If trnID > "" Then
                ' AccPeriod stays False when the due date falls in the same month and year as
                ' PBSDateDT.
                Dim AccPeriod As Boolean = False
                ' The month and year are compared. A due date in a different month or year from
                ' PBSDateDT makes GLBalance refresh with AccPeriod set.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then AccPeriod = True
                ' For example, a PBSDateDT in one month and a due date in the next month give
                ' AccPeriod True. dbLocation is passed through unchanged.
                GLBalance(dbLocation, accountsPostedTo, AccPeriod)
            End If
            ' This line runs only when every step, and GLBalance if it ran, finished without an
            ' exception.
            result = "Success"

        Catch ex As Exception
            ' errorMessage is kept so callers can read the failure. The leading "!" in the return
            ' value marks the call as failed.
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' The rollback undoes every row added or edited, the BatchNo increment and the PbsSet
            ' update together, because all of them ran after BeginTrans.
            If DBBeginTrans Then DBEngine.Rollback()
            ' When a helper failed, errorMessage already holds this text. An exception from any
            ' other source replaces it with its own message.
            errorMessage = ex.Message
            'send the stored exception
            Return ("!" & errorMessage)
        End Try

        ' Only the success path reaches this line, so the value returned here is always "Success".
        Return result

    End Function

End Class
