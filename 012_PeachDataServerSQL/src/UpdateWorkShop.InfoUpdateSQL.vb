' Two helpers of the partial UpdateWorkShop class that share its state: InvType, InvoiceNo, trnID,
' errorMessage and the open order, product and consignment recordsets. InfoUpdateSQL draws the
' next document number from a number series and builds the transaction id from it.
' StkDeleteRowsDAO takes the comma-separated row ids in the request's DeletedRows field and finds
' each order line. It takes that line's outstanding quantity and value off the product totals, and
' off the consignment totals where consignment is on, then deletes the line. Neither method
' throws: on failure each logs the error, stores the message in errorMessage and returns False.
Imports System.Data.SqlClient


Partial Friend Class UpdateWorkShop

    ''' <summary>
    ''' Tests each type in turn. An InvType other than "I", "T" or "C" leaves InvoiceNo and trnID
    ''' unchanged and still returns True.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean
        Try
            If InvType = "I" Then
                InvoiceNo = NextNumberSeriesSQL("I", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If

            If InvType = "T" Then
                ' "T" draws from the same "I" series as "I", so both types share one numbering
                ' sequence and differ only in the "TI" prefix.
                InvoiceNo = NextNumberSeriesSQL("I", -1)
                trnID = "TI" & Trim(InvoiceNo)
            End If

            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesSQL("C", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If

            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Seek is called with no index set here, so each recordset must already be open with the
    ''' matching index: row id for COrderSet, product code for Prodset, product code plus area for
    ''' CsgnSet.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean
        Dim i As Integer
        Dim splitD() As String
        Dim theProdCode, MyFrom As String

        If CsgnFrom = "" Then
            MyFrom = CsgnList
        Else
            MyFrom = CsgnList
        End If
        Try
            ' Comparing a string with > "" means "not empty", so a blank or missing DeletedRows
            ' skips all work and returns True.
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                splitD = Trim(getO(pbsO, 1, "DeletedRows")).Split(",")
                If splitD.Length > 0 Then
                    For i = 0 To splitD.Length - 1
                        ' Val reads each piece as a number and gives 0 for text. For "12,abc,0,15"
                        ' only rows 12 and 15 are looked up.
                        If Val(splitD(i)) > 0 Then
                            COrderSet.Seek("=", Val(splitD(i)))

                            If Not COrderSet.NoMatch Then
                                ' Only CO, QT and BO lines of the current customer are processed.
                                ' Lines of other types, or with another customer's Reference, are
                                ' neither adjusted nor deleted.
                                If Trim(COrderSet.Fields("TrnType").Value & "") = "CO" Or Trim(COrderSet.Fields("TrnType").Value & "") = "QT" Or Trim(COrderSet.Fields("TrnType").Value & "") = "BO" Then
                                    If Trim(COrderSet.Fields("Reference").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                                        theProdCode = Trim(COrderSet.Fields("Part").Value & "")
                                        Prodset.Seek("=", theProdCode)
                                        ' Each line's FromArea overrides the default area, and the
                                        ' default comes back when the next line has none. The
                                        ' consignment lookup therefore uses the area of the line
                                        ' itself.
                                        If Trim(COrderSet.Fields("FromArea").Value & "") > "" Then
                                            MyFrom = Trim(COrderSet.Fields("FromArea").Value & "")
                                        Else
                                            MyFrom = CsgnList
                                        End If

                                        If Not Prodset.NoMatch Then
                                            If EditRec(Prodset) = False Then
                                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            End If

                                            ' A CO line reduces the JC totals if it is suspended
                                            ' and the customer order totals if not. With Ord 3 and
                                            ' price 10, quantity falls by 3 and value by 30. A QT
                                            ' line changes no totals and is only deleted.
                                            If COrderSet.Fields("Trntype").Value & "" = "CO" Then
                                                If COrderSet.Fields("Suspended").Value = True Then
                                                    Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                                    Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                Else

                                                    Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                                    Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                End If
                                            End If

                                            If COrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                ' Back orders are reversed by the BkOrd quantity,
                                                ' not Ord. With BkOrd 2 and price 10, BkOrdQty falls
                                                ' by 2 and BkOrdVal by 20.
                                                Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                                Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("BkOrd").Value & "")
                                            End If
                                            ' LastModified is written as a dd/MMM/yyyy text date
                                            ' taken from PBSDateDT.
                                            Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                            If UpdateRec(Prodset) = False Then
                                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            End If

                                            If CsgnYN = True Then
                                                CsgnSet.Seek("=", theProdCode, MyFrom)
                                                If Not CsgnSet.NoMatch Then
                                                    If EditRec(CsgnSet) = False Then
                                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                                    End If
                                                    ' Zero costs on the consignment record are filled
                                                    ' from the product record, and only when the product
                                                    ' cost is positive. Costs that are already set are
                                                    ' kept.
                                                    If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                                    If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                                    If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                                    ' The Suspended flag is not checked for consignment
                                                    ' totals, so every CO line here reduces CustOrdQty
                                                    ' and CustOrdVal.
                                                    If COrderSet.Fields("Trntype").Value & "" = "CO" Then
                                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                    End If

                                                    If COrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                        CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                                        CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("BkOrd").Value & "")
                                                    End If

                                                    If UpdateRec(CsgnSet) = False Then
                                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' The line is deleted once the type and customer checks
                                        ' pass, even if the product or consignment record was not
                                        ' found.
                                        DeleteRec(COrderSet)
                                    End If

                                End If
                            End If
                        End If

                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
