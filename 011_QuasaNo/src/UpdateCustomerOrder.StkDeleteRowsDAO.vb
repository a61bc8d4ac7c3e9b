' Reverses the stock commitments of order lines deleted from the current customer order, then
' removes those lines from the stock order table. Row ids come as a comma-separated list in the
' "DeletedRows" field of pbsO row 1, and each is found in StkOrderSet by DAO Seek. A CO, QT or BO
' line for this customer lowers the ordered quantity and value on its product in Prodset. When
' CsgnYN is set, it also lowers them on the matching product-and-area record in CsgnSet.
' StkOrderSet, Prodset and CsgnSet must already be open with an index current, since Seek needs
' one.
Imports System.Data.SqlClient
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Class UpdateCustomerOrder

    Private Function StkDeleteRowsDAO() As Boolean
        Dim ProdCode As String
        Dim Area As String
        Dim Cnt As Integer
        Dim S() As String
        ' Area starts as CsgnList either way, and each matched row resets it at the FromArea check
        ' before it is used.
        If CsgnFrom = "" Then
            Area = CsgnList 'doing a stk rewrite
        Else
            Area = CsgnList
        End If
        Try
            'UPDATE STOCK FROM DELETED LINES
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                ' Blank entries and entries that are not numbers give Val of 0 and are skipped, so
                ' "12,,abc,15" seeks only rows 12 and 15.
                S = Trim(getO(pbsO, 1, "DeletedRows")).Split(","c)
                If S.Length > 0 Then
                    For Cnt = 0 To S.Length - 1
                        If Val(S(Cnt)) > 0 Then
                            ' A Seek that finds no row sets NoMatch, and that id is passed over.
                            StkOrderSet.Seek("=", Val(S(Cnt)))
                            If Not StkOrderSet.NoMatch Then
                                If Trim(StkOrderSet("TrnType").Value & "") = "CO" Or Trim(StkOrderSet("TrnType").Value & "") = "QT" Or Trim(StkOrderSet("TrnType").Value & "") = "BO" Then
                                    ' The reference must equal the order's customer code, so a row
                                    ' id that belongs to another customer is left alone.
                                    If Trim(StkOrderSet("Reference").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                                        ProdCode = Trim(StkOrderSet("Part").Value & "")
                                        'Check if stk exists
                                        Prodset.Seek("=", ProdCode)
                                        ' A row with a FromArea uses that branch, and a row
                                        ' with none uses the default area.
                                        If Trim(StkOrderSet("FromArea").Value & "") > "" Then Area = Trim(StkOrderSet("FromArea").Value & "") Else Area = CsgnList
                                        If Not Prodset.NoMatch Then
                                            ' A False from EditRec or UpdateRec is thrown, so the
                                            ' Catch block returns False with errorMessage set.
                                            If EditRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            ' Lines that are not suspended lower the customer
                                            ' order totals, while suspended CO lines lower the JC
                                            ' totals. For example, with Ord 5 and price 12.5, a
                                            ' JCOrdQty of 20 becomes 15, and JCOrdVal drops by
                                            ' 62.5.
                                            If StkOrderSet("Trntype").Value & "" = "CO" Then
                                                If StkOrderSet("Suspended").Value = True Then
                                                    Prodset("JCOrdQty").Value = Val(Prodset("JCOrdQty").Value & "") - Val(StkOrderSet("Ord").Value & "")
                                                    Prodset("JCOrdVal").Value = Val(Prodset("JCOrdVal").Value & "") - (Val(StkOrderSet("price").Value & "") * Val(StkOrderSet("Ord").Value & ""))
                                                Else
                                                    Prodset("CustOrdQty").Value = Val(Prodset("CustOrdQty").Value & "") - Val(StkOrderSet("Ord").Value & "")
                                                    Prodset("CustOrdVal").Value = Val(Prodset("CustOrdVal").Value & "") - (Val(StkOrderSet("price").Value & "") * Val(StkOrderSet("Ord").Value & ""))
                                                End If
                                            End If
                                            ' Back orders are reversed by the BkOrd quantity, not
                                            ' Ord. A QT line changes no totals but still gets the
                                            ' date and Active updates below.
                                            If StkOrderSet("Trntype").Value & "" = "BO" Then
                                                Prodset("BkOrdQty").Value = Val(Prodset("BkOrdQty").Value & "") - Val(StkOrderSet("BkOrd").Value & "")
                                                Prodset("BkOrdVal").Value = Val(Prodset("BkOrdVal").Value & "") - (Val(StkOrderSet("price").Value & "") * Val(StkOrderSet("BkOrd").Value & ""))
                                            End If
                                            ' LastModified is stored as text in dd/MMM/yyyy form
                                            ' from PBSDateDT.
                                            Prodset("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                            If Pbsinfoset("ActivePartsOnly").Value = True Then Prodset("Active").Value = True
                                            If UpdateRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            'Now Change Cost Centre Figures..............
                                            If CsgnYN = True Then
                                                ' The area record is keyed by part and area, and the
                                                ' area is the row's FromArea or CsgnList.
                                                CsgnSet.Seek("=", ProdCode, Area)
                                                If Not CsgnSet.NoMatch Then
                                                    If EditRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                                    'Set Cost to stock Cost if Zero....
                                                    If Val(CsgnSet("AveCost").Value & "") = 0 And Val(Prodset("AveCost").Value & "") > 0 Then CsgnSet("AveCost").Value = Val(Prodset("AveCost").Value & "")
                                                    If Val(CsgnSet("LastCost").Value & "") = 0 And Val(Prodset("LastCost").Value & "") > 0 Then CsgnSet("LastCost").Value = Val(Prodset("LastCost").Value & "")
                                                    If Val(CsgnSet("CurrCost").Value & "") = 0 And Val(Prodset("CurrCost").Value & "") > 0 Then CsgnSet("CurrCost").Value = Val(Prodset("CurrCost").Value & "")
                                                    ' At area level a CO line lowers CustOrdQty and
                                                    ' CustOrdVal whether or not it is suspended.
                                                    If StkOrderSet("Trntype").Value & "" = "CO" Then
                                                        CsgnSet("CustOrdQty").Value = Val(CsgnSet("CustOrdQty").Value & "") - Val(StkOrderSet("Ord").Value & "")
                                                        CsgnSet("CustOrdVal").Value = Val(CsgnSet("CustOrdVal").Value & "") - (Val(StkOrderSet("price").Value & "") * Val(StkOrderSet("Ord").Value & ""))
                                                    End If
                                                    If StkOrderSet("Trntype").Value & "" = "BO" Then
                                                        CsgnSet("BkOrdQty").Value = Val(CsgnSet("BkOrdQty").Value & "") - Val(StkOrderSet("BkOrd").Value & "")
                                                        CsgnSet("BkOrdVal").Value = Val(CsgnSet("BkOrdVal").Value & "") - (Val(StkOrderSet("price").Value & "") * Val(StkOrderSet("BkOrd").Value & ""))
                                                    End If
                                                    If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                                End If
                                            End If
                                        End If
                                        ' The row is deleted even when its part has no Prodset
                                        ' record, so no totals are adjusted for it.
                                        DeleteRec(StkOrderSet)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' True is also returned when DeletedRows is blank or none of the ids match a row.
            StkDeleteRowsDAO = True
        Catch e As Exception
            ' The log entry names the class and this method, followed by the exception text.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            errorMessage = e.Message
            StkDeleteRowsDAO = False
        End Try
    End Function


End Class
