' Moves the quantities supplied on an invoice from one consignment area (CsgnFrom) to another
' (CsgnTo), and keeps product, consignment and customer-order totals in step. For each invoice row
' whose part is found in the product table, it takes the supplied quantity off the CsgnFrom
' consignment record and may clear the linked customer order. It then adds the quantity to the
' CsgnTo record and recomputes the product's total in-stock quantity. Every row, matched or not,
' is passed to TrnUpdateDAO as a "CG" transaction. The work relies on class state: the stkO rows,
' the open recordsets, CsgnFrom, CsgnTo and CsgnYN. It sets InvProfit, Items, CsgnQty and
' errorMessage, and any failed step throws so the function returns False.
Partial Friend Class UpdateInvoice

    Private Function CsgnStkUpdateDAO() As Boolean
        ' updates  Consignment table  
        ' takes care of sales from Consignment stock at customers location
        Dim i As Integer
        Dim stkpart As String
        Dim growi As Integer
        Dim custord As Boolean
        Dim custordval As Double
        Dim Qty As Single
        Dim CsgnOrigQty As Single
        Try
            ' calc total invoice profit 1st
            InvProfit = 0
            growi = 1
            ' The product seeks below look up a single part value, so Prodset must use its "Part"
            ' index before the loop.
            Prodset.Index = "Part"
            Items = 0 ' total number of product items on Inv
            ' The loop starts at 1, so row 0 of stkO is never processed.
            For i = 1 To stkO.Length - 1
                stkpart = PBS.getO(stkO, i, "Part")
                custord = False
                PBS.putO(stkO, i, "UnitCost", "0") ' Calc unitcost here (Make for Stock)
                PBS.putO(stkO, i, "Profit", "0")
                ' Only rows with a supplied quantity above 0.01 count as items, so rows with 0 or
                ' 0.005 are left out.
                If Val(PBS.getO(stkO, i, "Supp")) > 0.01 Then
                    Items = Items + 1
                End If
                ' This string comparison rejects empty or all-blank part codes, because they sort
                ' at or below twenty spaces.
                If stkpart > Space(20) Then
                    Prodset.Seek("=", stkpart)
                    If Not Prodset.NoMatch Then
                        custord = True
                        ' The consignment table is searched by part and area together, so each
                        ' area keeps its own record for the part.
                        CsgnSet.Seek("=", stkpart, CsgnFrom) ' Find stk rec
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        Else
                            If AddNewRec(CsgnSet) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                            CsgnSet.Fields("Part").Value = stkpart
                            CsgnSet.Fields("Area").Value = CsgnFrom
                        End If
                        ' Appending "" makes empty fields give Val a 0. For example, a Supp of 5
                        ' taken from an InStkQty of 12 leaves 7.
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(PBS.getO(stkO, i, "Supp"))   ' NB Supp not fulfil because Consign
                        CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "") ' csgn qty left at customers 
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                        ' Available stock is what is held minus what is reserved. With InStkQty 7,
                        ' CustOrdQty 2 and JCOrdQty 1, LocalQty becomes 4.
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        CsgnOrigQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                        ' IF csgn transfer or supply lodge surplus co backorder Firstly, edit stock forces the csgn sale qty out to cust at bin
                        If Businfoset.Fields("CsgnTfrCO").Value = True And Val(PBS.getO(stkO, i, "UID")) > 0 Then
                            ' COrderSet is searched by the numeric UID taken from the invoice row.
                            COrderSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                            If Not COrderSet.NoMatch Then
                                custordval = Val(COrderSet.Fields("Price").Value & "")
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                ' The ordered quantity and its value at the order price are
                                ' removed from the product's reserved totals. Both are clamped at
                                ' 0, so an order larger than the reserve cannot leave negative
                                ' totals.
                                Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("Ord").Value & "") * custordval
                                If Val(Prodset.Fields("CustOrdQty").Value & "") < 0 Then Prodset.Fields("CustOrdQty").Value = 0
                                If Val(Prodset.Fields("CustOrdVal").Value & "") < 0 Then Prodset.Fields("CustOrdVal").Value = 0
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                ' These consignment changes are only saved by the UpdateRec on
                                ' CsgnSet further down, which must still run after this block.
                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("Ord").Value & "") * custordval
                                If Val(CsgnSet.Fields("CustOrdQty").Value & "") < 0 Then CsgnSet.Fields("CustOrdQty").Value = 0
                                If Val(CsgnSet.Fields("CustOrdVal").Value & "") < 0 Then CsgnSet.Fields("CustOrdVal").Value = 0

                                ' LocalQty is worked out again because the customer-order reserve
                                ' has just dropped.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                If EditRec(COrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                ' Setting ID and TrnType to "XX" makes the consumed order record
                                ' stand out from live orders.
                                COrderSet.Fields("ID").Value = "XX" ' this will have been updec in edit rec code to save as original record
                                COrderSet.Fields("TrnType").Value = "XX"
                                If UpdateRec(COrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If
                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            ' When SyncLocationQty is on, a blank location on either the
                            ' consignment or the product record is filled with "TBA".
                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                            If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                If EditRec(Prodset) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                                Prodset.Fields("Location").Value = "TBA"
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                            End If
                        End If
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        ' The same part is then looked up in the destination area, or a new record
                        ' is added there, so the quantity taken from CsgnFrom lands in CsgnTo.
                        CsgnSet.Seek("=", stkpart, CsgnTo)
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        Else
                            If AddNewRec(CsgnSet) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                            CsgnSet.Fields("Part").Value = stkpart
                            CsgnSet.Fields("Area").Value = CsgnTo
                        End If
                        ' Supp is added here to match what was subtracted at CsgnFrom. For
                        ' example, 3 plus 5 gives 8.
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Val(PBS.getO(stkO, i, "Supp"))
                        Qty = Val(CsgnSet.Fields("InStkQty").Value & "")
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        '  update prodset InStkQty
                        If EditRec(Prodset) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                        ' The product's in-stock quantity is rebuilt by getInStkQtyDAO over all
                        ' areas rather than adjusted by a difference, so it reflects both
                        ' consignment records just saved.
                        Prodset.Fields("InStkQty").Value = getInStkQtyDAO(stkpart, "ALL", CsgnYN)
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error CsgnStkUpdate " & errorMessage)
                    End If
                    InvProfit = 0
                End If
                ' add trans but doesn't write csgn qty sold to Trans as writes Zero Qty
                If Not TrnUpdateDAO(StkSet, i, "CG", custord) Then Throw New Exception("Error-TrnUpdate " & errorMessage)
                ' Qty keeps its value from the last row that reached the CsgnTo update, or 0 if no
                ' row has done so yet.
                CsgnQty = Qty
            Next i
            CsgnStkUpdateDAO = True
        Catch ex As Exception
            ' Any throw inside the loop ends processing of the remaining rows. The message is
            ' logged and kept in errorMessage for the caller.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            CsgnStkUpdateDAO = False
        End Try
    End Function


End Class
