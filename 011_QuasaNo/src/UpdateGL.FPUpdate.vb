' Posts the invoice in the current PbsSet row to the general ledger as two transaction lines: a
' debit to the floor plan stock control account and a credit to the floor plan control account.
' Both lines carry the record's subtotal times the exchange rate, so the batch balances. Both
' lines share one newly allocated batch number from GLInfoSet, and each is passed to PostGraph and
' AddGLPost. AddGLPost builds the id that GLBalance later uses. The PBS row is then stamped as
' posted, and any failed record operation throws with errorMessage.
Imports QuasaNo.PDS
Partial Class UpdateGL

    ''' <summary>
    ''' exrate scales the subtotal. Any non-empty trnid makes the method run GLBalance; its value is
    ''' not otherwise used.
    ''' </summary>
    Public Sub FPUpdate(exrate As Single, Optional ByVal trnid As String = "")
        Dim glpostdoc, linetype, refdoc, refdoc1 As String
        Dim gltranid As String = ""
        Dim glsubtot, amt As Double
        Dim lineNo As Double = 0

        linetype = ""
        refdoc = ""
        refdoc1 = ""
        amt = 0
        glpostdoc = ""
        ' Appending "" before Val turns a null or blank subtotal into 0, so both lines would then
        ' post 0.
        glsubtot = Val(PbsSet.Fields("Subtotal").Value & "")

        ''Debit the floor plan stock control
        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
        ' lineNo becomes the TransID, giving 1 for the debit line and 2 for the credit line.
        lineNo = lineNo + 1
        If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
        ' The batch counter is read, incremented and written back before any GL line is saved. For
        ' example, a stored 41 gives batch 42 on both lines and on the PBS row.
        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
        If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

        GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
        GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
        GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
        ' ID is "CI" plus at most the first 8 characters of the invoice number.
        GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
        ' Left with the column's Size truncates text to fit the destination field, here and for
        ' Reference and Note.
        GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
        GLTrnSet.Fields("TrnType").Value = "CI"
        GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))

        GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
        GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
        ' For example, a subtotal of 1000 at rate 0.65 debits 650, and the credit line below posts
        ' the same 650.
        GLTrnSet.Fields("Debit").Value = glsubtot * exrate
        GLTrnSet.Fields("GST").Value = 0
        GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
        GLTrnSet.Fields("CredCtrl").Value = ""
        GLTrnSet.Fields("GSTInputCtrl").Value = ""
        GLTrnSet.Fields("GLStatus").Value = "GLC"
        GLTrnSet.Fields("ExchangeRate").Value = exrate
        GLTrnSet.Fields("Batch").Value = GLBatchNo
        GLTrnSet.Fields("TransID").Value = lineNo
        GLTrnSet.Fields("GLFromCode").Value = ""
        GLTrnSet.Fields("Lne").Value = 1

        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
        ' The debit passes -1 as the last argument, while the credit call passes 0; the amount and
        ' due date are the same.
        PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", glsubtot * exrate, -1)
        ' gltranid starts empty and is threaded through both AddGLPost calls; the final value
        ' feeds GLBalance.
        gltranid = AddGLPost(gltranid, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))

        ''Credit the floor plan control
        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
        lineNo = lineNo + 1
        GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
        GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
        GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
        GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
        GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
        GLTrnSet.Fields("TrnType").Value = "CI"
        ' Only the credit GL code goes through genDivision, with glpostdoc still empty. PostGraph
        ' and AddGLPost below use the plain SetGLDiv code.
        GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), glpostdoc)
        GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
        GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
        GLTrnSet.Fields("Credit").Value = glsubtot * exrate
        GLTrnSet.Fields("GST").Value = 0
        GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
        GLTrnSet.Fields("CredCtrl").Value = ""
        GLTrnSet.Fields("GSTInputCtrl").Value = ""
        GLTrnSet.Fields("GLStatus").Value = "GLC"
        GLTrnSet.Fields("ExchangeRate").Value = exrate
        GLTrnSet.Fields("Batch").Value = GLBatchNo
        GLTrnSet.Fields("TransID").Value = lineNo
        GLTrnSet.Fields("GLFromCode").Value = ""
        GLTrnSet.Fields("Lne").Value = 1
        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
        PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", glsubtot * exrate, 0)
        gltranid = AddGLPost(gltranid, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""))

        ' A string comparison against "" is true for any non-empty trnid.
        If trnid > "" Then
            Dim mthendflag As Boolean = False
            ' The month and the year are both compared, so dates in the same month of different
            ' years set the flag.
            If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then mthendflag = True

            ''Call to accumulate the GL balance
            GLBalance(dbLocation, gltranid, mthendflag)
        End If


        ''Update the PBS record to Indicate that GL has been posted.
        If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
        ' The posted date is PBSDateDT, and GLStatus "GLC" matches the status written on both GL
        ' lines. GLBatch links the PBS row to its batch.
        PbsSet.Fields("GLPosted").Value = PBSDateDT
        PbsSet.Fields("GLStatus").Value = "GLC"
        PbsSet.Fields("GLBatch").Value = GLBatchNo
        If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)
    End Sub
End Class
