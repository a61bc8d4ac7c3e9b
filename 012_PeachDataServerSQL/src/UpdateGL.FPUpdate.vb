' Posts a floor plan purchase invoice from the current PbsSet record to the general ledger as a
' two-line journal. The journal debits the floor plan stock control account and credits the floor
' plan creditors control account, each for the subtotal times the exchange rate. A new batch
' number is taken from the shared GLInfoSet counter first, and both lines carry it. Each account
' is passed to PostGraph and gathered into link_Code, which GLBalance uses when a transaction id
' is given. The invoice record is then stamped as posted.
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Partial Friend Class UpdateGL
    Sub FPUpdate(exrate As Single, Optional trnid As String = "")

        'Floor Plan in - decrease asset
        'debit Stock-Cars-FPCode
        'credit FP Trade Creditors
        Dim link_Code As String = ""
        ' Line numbers the journal lines into TransID, so the debit gets 1 and the credit 2, while
        ' Lne stays 1 on both.
        Dim Line As Double = 0
        Dim GLDiv As String = ""
        Dim CredTerms As String = ""
        Dim GSTCode As String = ""
        ' Appending "" turns a null subtotal into an empty string, so Val gives 0 instead of
        ' failing; "1250.50" gives 1250.5.
        Dim invval As Double = Val(PbsSet.Fields("Subtotal").Value & "")

        ' CredDiv is never assigned, so genDivision always receives an empty division for the
        ' credit account.
        Dim CredDiv As String = ""

        'create debit
        AddNewRec(GLTrnSet)
        Line += 1
        EditRec(GLInfoSet)
        ' The counter is read, incremented and saved before any line is written, so both lines
        ' share the new batch number.
        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
        UpdateRec(GLInfoSet)
        GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
        GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
        GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
        ' Only the first 8 characters of the invoice number follow "CI"; "INV0012345" gives
        ' "CIINV0012".
        GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
        ' Cutting to the field's Size keeps the value within the column length.
        GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
        GLTrnSet.Fields("TrnType").Value = "CI"
        GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))
        GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
        GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
        ' Amounts post in local currency: a subtotal of 1000 at rate 0.65 posts 650.
        GLTrnSet.Fields("Debit").Value = invval * exrate
        GLTrnSet.Fields("GST").Value = 0
        GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
        GLTrnSet.Fields("CredCtrl").Value = ""
        GLTrnSet.Fields("GSTInputCtrl").Value = ""
        GLTrnSet.Fields("GLStatus").Value = "GLC"
        GLTrnSet.Fields("ExchangeRate").Value = exrate
        GLTrnSet.Fields("Batch").Value = GLBatchNo
        GLTrnSet.Fields("TransID").Value = Line
        GLTrnSet.Fields("GLFromCode").Value = ""
        GLTrnSet.Fields("Lne").Value = 1
        UpdateRec(GLTrnSet)
        Call PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", invval * exrate, -1)

        link_Code = AddGLPost(link_Code, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))

        'create credit
        AddNewRec(GLTrnSet)
        Line += 1
        GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
        GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
        GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
        GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
        GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
        GLTrnSet.Fields("TrnType").Value = "CI"
        GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), CredDiv)
        GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
        GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
        ' The credit uses the same amount as the debit, so the journal balances.
        GLTrnSet.Fields("Credit").Value = invval * exrate
        GLTrnSet.Fields("GST").Value = 0
        GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
        GLTrnSet.Fields("CredCtrl").Value = ""
        GLTrnSet.Fields("GSTInputCtrl").Value = ""
        GLTrnSet.Fields("GLStatus").Value = "GLC"
        GLTrnSet.Fields("ExchangeRate").Value = exrate
        GLTrnSet.Fields("Batch").Value = GLBatchNo
        GLTrnSet.Fields("TransID").Value = Line
        GLTrnSet.Fields("GLFromCode").Value = ""
        GLTrnSet.Fields("Lne").Value = 1
        UpdateRec(GLTrnSet)
        Call PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", invval * exrate, 0)

        link_Code = AddGLPost(link_Code, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""))

        'added to update the rollover
        If trnid > "" Then
            Dim GLYear As Boolean = False
            ' GLYear is set when the due date is in a different month or year from PBSDateDT, e.g.
            ' due 3 Feb against 28 Jan.
            If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then GLYear = True
            GLBalance(dbLocation, link_Code, GLYear)
        End If
        ' The invoice is marked only after both lines are saved, so it records the batch they
        ' used.
        EditRec(PbsSet)
        PbsSet.Fields("GLPosted").Value = PBSDateDT
        PbsSet.Fields("GLStatus").Value = "GLC"
        PbsSet.Fields("GLBatch").Value = GLBatchNo
        UpdateRec(PbsSet)

    End Sub
End Class
