' Reposts the daily sales journal for a date range and then rebuilds the monthly ledger summaries
' from it. It first zeroes the existing daily GJI and GJN lines in GLTrn. It then walks each
' posted invoice row (ID starting "IE", status "GLC") and adds its amounts into daily lines, each
' found by a Seek on a day ID and an account code: net sales, labour, GST and freight go in as
' credits, the invoice total as a debit to the customer or deposit account, and cost of sales as
' credits to stock with matching variance debits. Next it clears GLGrph for every month in the
' range and re-accumulates those months from all GLTrn lines, signing each amount by the account
' type's Debit flag, before calling GLBalance. The shared recordsets must be opened by
' OpenRecordsets first, and closeRecordSets closes them on both success and failure.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports GemBox.Spreadsheet


Partial Friend Class UpdateGL

    ''' <summary>
    ''' Both dates are inclusive and are pasted straight into Access date literals and passed to
    ''' CDate. The result is "Success", or "!" followed by the message when any step inside the Try
    ''' throws; no exception is rethrown from there.
    ''' </summary>
    Friend Function GLRepostTrading(ByVal DBLocation As String, ByVal GLFromDate As String, ByVal GLTodate As String) As String

        Dim NettTotal As Double
        Dim OpenTotal As Double
        Dim JnlTotal As Double

        Dim GLCode As String
        Dim GLType As String
        Dim GLmth As Integer
        Dim GLyear As Integer
        Dim Debit As Boolean
        Dim BS As Boolean
        Dim ID As String

        ' This call sits outside the Try, so an error while opening the shared recordsets reaches
        ' the caller as an exception instead of a "!" result. Every later step is covered by
        ' closeRecordSets in both the success path and the Catch.
        OpenRecordsets(DBLocation, True)
        Dim tmpPBSSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim tmpSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try
            ' Validation happens before any SQL runs, so a bad range changes nothing and returns
            ' "!Invalid date range: ..." through the Catch.
            If Not IsDateText(GLFromDate) OrElse Not IsDateText(GLTodate) Then
                Throw New System.ArgumentException("Invalid date range: " & GLFromDate & " - " & GLTodate)
            End If
            ' The flag chooses only which database supplies the invoice rows (Pbodb when set,
            ' otherwise Pbsdb); the GLTrn and GLGrph statements below always run against Pbsdb.
            Activated999 = Businfoset("Activated999").Value
            ' Zeroes the GJI and GJN daily lines in the range instead of deleting them, so the Seek calls
            ' below find the same rows and rebuild their amounts from zero. Without this, a repost
            ' would add each invoice on top of the amounts already posted.
            tmpSQLstring = "Update GLTrn set debit=0,credit=0 where Duedate>=#" & GLFromDate & "# and DueDate <=#" & GLTodate & "# and GLSTATUS= 'GLC' "
            ' The * wildcards follow Access/Jet LIKE syntax. Only lines whose Reference is one of
            ' the three daily labels are zeroed, so other journal lines in the range keep their
            ' amounts and are counted again in the monthly rebuild.
            tmpSQLstring = tmpSQLstring & " and (ID like 'GJI*' or ID like 'GJN*') and (Reference = 'Daily Sales' or Reference = 'Daily COGS'  or Reference = 'Daily NSCOGS')"
            Pbsdb.Execute(tmpSQLstring)

            ' Only invoice rows whose IDs begin with "IE" and whose status is "GLC" are reposted;
            ' the same text dates bound the range as in the zeroing step.
            tmpSQLstring = "Select * from pbstrans where Duedate>=#" & GLFromDate & "# and duedate <=#" & GLTodate & "# and ID Like 'IE*' and GLSTATUS = 'GLC' "
            If Not Activated999 Then
                tmpPBSSet = Pbsdb.OpenRecordset(tmpSQLstring)
            Else
                tmpPBSSet = Pbodb.OpenRecordset(tmpSQLstring)
            End If

            Dim GLAmount As Double
            Dim TransID As Double
            ' DocAdj stays 1 throughout this method. Every amount is multiplied by it, and it is
            ' stored as the line's ExchangeRate.
            Dim DocAdj As Double = 1
            Dim DivStart As Integer
            Dim AreaDivision As String = ""
            ' The guard is needed because MoveFirst on an empty DAO recordset raises an error.
            If tmpPBSSet.RecordCount > 0 Then

                tmpPBSSet.MoveFirst()

                Do While Not tmpPBSSet.EOF
                    Dim stpw7 As New Stopwatch
                    stpw7.Start()
                    ' TransID restarts for each invoice and counts the lines added for it, so the
                    ' first new line gets 1.
                    TransID = 0
                    GLCode = Trim(tmpPBSSet("Glcode").Value & "")
                    AreaDivision = ""
                    ' Example: GLCode "4000.AB" has its dot at position 5, and Mid(GLCode, 5, 3)
                    ' gives ".AB". When GLDivision is non-empty or there is no dot, AreaDivision
                    ' stays "", and that value is what reaches genDivision for the labour, freight
                    ' and variance codes.
                    If InStr(GLCode, ".") > 0 And GLDivision = "" Then
                        DivStart = InStr(GLCode, ".")
                        AreaDivision = Trim(Mid(GLCode, DivStart, 3))
                    End If
                    ' The index key is "GJI" plus the due date as day, month and two-digit year,
                    ' together with the account code. All invoices due on the same day therefore
                    ' accumulate into one line per account instead of one line per invoice.
                    GLTrnSet.Seek("=", "GJI" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)
                    If GLTrnSet.NoMatch Then
                        ' A new batch number is drawn only when the sales line for this day and
                        ' account is new. Lines created later for the same invoice reuse the
                        ' current GLBatchNo.
                        AddNewRec(GLTrnSet)
                        TransID += 1

                        EditRec(GLInfoSet)
                        ' The incremented BatchNo is saved back to GLInfoSet before the new line
                        ' is stored, so the next new sales line gets the following number.
                        GLBatchNo = Val(GLInfoSet("BatchNo").Value & "") + 1
                        GLInfoSet("BatchNo").Value = GLBatchNo

                        UpdateRec(GLInfoSet)

                        GLTrnSet("GLCode").Value = GLCode
                        GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                        GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                        GLTrnSet("EnteredFrom").Value = Trim(tmpPBSSet("EnteredFrom").Value & "")
                        GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                        GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                        GLTrnSet("TrnType").Value = "GJ"
                        GLTrnSet("Reference").Value = "Daily Sales"

                        ' Net sales excludes every component posted separately. Example: Total
                        ' 115, Freight 5, Labour 10, GST 15, with AgentCost, OtherCost and Duty
                        ' all 0, credits 85 here. Labour, GST and freight then credit 10, 15 and
                        ' 5, which matches the 115 debited to the customer line. The & "" turns a
                        ' Null field into an empty string, which Val reads as 0.
                        GLTrnSet("Credit").Value = Val(GLTrnSet("Credit").Value & "") _
                                + (Val(tmpPBSSet("Total").Value & "") - Val(tmpPBSSet("Freight").Value & "") _
                                - Val(tmpPBSSet("Labour").Value & "") - Val(tmpPBSSet("GST").Value & "") - Val(tmpPBSSet("AgentCost").Value & "") - Val(tmpPBSSet("OtherCost").Value & "") - Val(tmpPBSSet("Duty").Value & "")) * DocAdj

                        GLTrnSet("GLStatus").Value = "GLC"
                        GLTrnSet("ExchangeRate").Value = DocAdj
                        GLTrnSet("Batch").Value = GLBatchNo
                        GLTrnSet("TransID").Value = TransID
                        GLAmount = (Val(tmpPBSSet("Total").Value & "") - Val(tmpPBSSet("Freight").Value & "") - Val(tmpPBSSet("Labour").Value & "") - Val(tmpPBSSet("GST").Value & "")) * DocAdj

                    Else
                        ' An existing line keeps its Batch, TransID and other fields; only the
                        ' credit grows by this invoice's share.
                        EditRec(GLTrnSet)
                        GLTrnSet("Credit").Value = Val(GLTrnSet("Credit").Value & "") _
                             + (Val(tmpPBSSet("Total").Value & "") - Val(tmpPBSSet("Freight").Value & "") _
                             - Val(tmpPBSSet("Labour").Value & "") - Val(tmpPBSSet("GST").Value & "") - Val(tmpPBSSet("AgentCost").Value & "") - Val(tmpPBSSet("OtherCost").Value & "") - Val(tmpPBSSet("Duty").Value & "")) * DocAdj
                    End If

                    ' This saves either the new record or the edited one; each block below follows
                    ' the same Seek, add-or-edit, UpdateRec pattern.
                    UpdateRec(GLTrnSet)

                    'LABOUR (INCOME)
                    If Val(tmpPBSSet("labour").Value & "") <> 0 Then

                        ' Labour and freight codes are passed through genDivision with
                        ' AreaDivision. GST, customer, stock and NSCOGS codes use SetGLDiv alone.
                        GLCode = genDivision(SetGLDiv(Trim(GLCtrlInfoSet("LabourCtrl").Value & "")), AreaDivision)
                        GLTrnSet.Seek("=", "GJI" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)

                        If GLTrnSet.NoMatch Then
                            AddNewRec(GLTrnSet)
                            TransID += 1

                            GLTrnSet("GLCode").Value = GLCode
                            GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                            GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = "Daily Sales"

                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("Labour").Value & "") * DocAdj)
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = DocAdj
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = TransID

                        Else
                            EditRec(GLTrnSet)
                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("Labour").Value & "") * DocAdj)
                        End If
                        UpdateRec(GLTrnSet)
                    End If

                    'GST (PAYABLE)
                    If Val(tmpPBSSet("GST").Value & "") <> 0 Then

                        ' The GST control code gets no area division, so GST from every area on
                        ' the same day accumulates into one line.
                        GLCode = SetGLDiv(Trim(GLCtrlInfoSet("GSTPayableCtrl").Value & ""))
                        GLTrnSet.Seek("=", "GJI" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)
                        If GLTrnSet.NoMatch Then
                            AddNewRec(GLTrnSet)
                            TransID += 1

                            GLTrnSet("GLCode").Value = GLCode
                            GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                            GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = "Daily Sales"
                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("GST").Value & "") * DocAdj)
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = DocAdj
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = TransID
                        Else
                            ' When the matching GST line is already marked Exported, it is left
                            ' untouched and a second line with the same ID and account is added to
                            ' hold this invoice's GST.
                            If GLTrnSet("Exported").Value = True Then
                                AddNewRec(GLTrnSet)
                                TransID += 1
                                GLTrnSet("GLCode").Value = GLCode
                                GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                                GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                                GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                                GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                                GLTrnSet("TrnType").Value = "GJ"
                                GLTrnSet("Reference").Value = "Daily Sales"
                                GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("GST").Value & "") * DocAdj)
                                GLTrnSet("GLStatus").Value = "GLC"
                                GLTrnSet("ExchangeRate").Value = DocAdj
                                GLTrnSet("Batch").Value = GLBatchNo
                                GLTrnSet("TransID").Value = TransID
                            Else
                                EditRec(GLTrnSet)
                                GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("GST").Value & "") * DocAdj)
                            End If
                        End If
                        UpdateRec(GLTrnSet)
                    End If

                    'FREIGHT (INCOME)
                    If Val(tmpPBSSet("Freight").Value & "") <> 0 Then

                        ' Freight follows the labour pattern, with the area division, plus the
                        ' Exported check used for GST.
                        GLCode = genDivision(SetGLDiv(Trim(GLCtrlInfoSet("FreightCtrl").Value & "")), AreaDivision)
                        GLTrnSet.Seek("=", "GJI" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)
                        If GLTrnSet.NoMatch Then
                            AddNewRec(GLTrnSet)
                            TransID += 1
                            GLTrnSet("GLCode").Value = GLCode
                            GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                            GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = "Daily Sales"
                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("Freight").Value & "") * DocAdj)
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = DocAdj
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = TransID
                        Else
                            If GLTrnSet("Exported").Value = True Then
                                AddNewRec(GLTrnSet)
                                TransID += 1
                                GLTrnSet("GLCode").Value = GLCode

                                GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                                GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                                GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                                GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                                GLTrnSet("TrnType").Value = "GJ"
                                GLTrnSet("Reference").Value = "Daily Sales"
                                GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("Freight").Value & "") * DocAdj)
                                GLTrnSet("GLStatus").Value = "GLC"
                                GLTrnSet("ExchangeRate").Value = DocAdj
                                GLTrnSet("Batch").Value = GLBatchNo
                                GLTrnSet("TransID").Value = TransID
                            Else
                                EditRec(GLTrnSet)
                                GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + Val(tmpPBSSet("Freight").Value & "") * DocAdj)
                            End If
                        End If
                        UpdateRec(GLTrnSet)
                    End If

                    ' The customer control account is the default target for the invoice total
                    ' debit.
                    GLCode = SetGLDiv(Trim(GLCtrlInfoSet("CustCtrl").Value & ""))

                    ' Both conditions must hold to switch to the deposit account. If DepositCtrl
                    ' is blank, prior payments still post to CustCtrl. Any non-empty trimmed
                    ' string compares greater than "".
                    If Trim(GLCtrlInfoSet("DepositCtrl").Value & "") > "" Then
                        If Val(tmpPBSSet("PriorPayments").Value & "") > 0 Then
                            GLCode = SetGLDiv(Trim(GLCtrlInfoSet("DepositCtrl").Value & ""))
                        End If
                    End If

                    GLTrnSet.Seek("=", "GJI" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)

                    If GLTrnSet.NoMatch Then
                        AddNewRec(GLTrnSet)
                        TransID += 1
                        GLTrnSet("GLCode").Value = GLCode
                        GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                        GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                        GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                        GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                        GLTrnSet("TrnType").Value = "GJ"
                        GLTrnSet("Reference").Value = "Daily Sales"
                        ' The invoice total is debited to the line, whether or not there are prior
                        ' payments or a deposit account.
                        GLTrnSet("Debit").Value = (Val(GLTrnSet("Debit").Value & "") + Val(tmpPBSSet("Total").Value & "") * DocAdj)
                        GLTrnSet("GLStatus").Value = "GLC"
                        GLTrnSet("ExchangeRate").Value = DocAdj
                        GLTrnSet("Batch").Value = GLBatchNo
                        GLTrnSet("TransID").Value = TransID
                    Else
                        EditRec(GLTrnSet)
                        ' For an existing customer line, TransID is reloaded from GLInfoSet's
                        ' TransID field, so any line added later for this invoice is numbered from
                        ' that value instead of from the per-invoice count.
                        TransID = Val(GLInfoSet("TransID").Value & "")
                        GLTrnSet("Debit").Value = (Val(GLTrnSet("Debit").Value & "") + Val(tmpPBSSet("Total").Value & "") * DocAdj)
                    End If

                    UpdateRec(GLTrnSet)

                    ' Stock cost excludes the non-stock part. Example: COGS 60 and NSCOGS 20 give
                    ' 40, credited to StockCtrl and debited to StockVarCtrl under "Daily COGS".
                    ' The 20 is posted by the next block.
                    If (Val(tmpPBSSet("COGS").Value & "") - Val(tmpPBSSet("NSCOGS").Value & "")) <> 0 Then

                        GLCode = SetGLDiv(Trim(GLCtrlInfoSet("StockCtrl").Value & ""))
                        GLTrnSet.Seek("=", "GJI" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)
                        If GLTrnSet.NoMatch Then
                            AddNewRec(GLTrnSet)
                            TransID += 1
                            GLTrnSet("GLCode").Value = GLCode
                            GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                            GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = "Daily COGS"
                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + (Val(tmpPBSSet("COGS").Value & "") - Val(tmpPBSSet("NSCOGS").Value & "")) * DocAdj)
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = DocAdj
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = TransID

                        Else
                            EditRec(GLTrnSet)
                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + (Val(tmpPBSSet("COGS").Value & "") - Val(tmpPBSSet("NSCOGS").Value & "")) * DocAdj)
                        End If
                        UpdateRec(GLTrnSet)

                        ' The variance debit uses the area division, while the stock credit above
                        ' does not.
                        GLCode = genDivision(SetGLDiv(Trim(GLCtrlInfoSet("StockVarCtrl").Value & "")), AreaDivision)
                        GLTrnSet.Seek("=", "GJI" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)

                        If GLTrnSet.NoMatch Then
                            AddNewRec(GLTrnSet)
                            TransID += 1
                            GLTrnSet("GLCode").Value = GLCode
                            GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                            GLTrnSet("ID").Value = "GJI" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = "Daily COGS"
                            GLTrnSet("Debit").Value = (Val(GLTrnSet("Debit").Value & "") + (Val(tmpPBSSet("COGS").Value & "") - Val(tmpPBSSet("NSCOGS").Value & "")) * DocAdj)
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = DocAdj
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = TransID
                        Else
                            EditRec(GLTrnSet)
                            GLTrnSet("Debit").Value = (Val(GLTrnSet("Debit").Value & "") + (Val(tmpPBSSet("COGS").Value & "") - Val(tmpPBSSet("NSCOGS").Value & "")) * DocAdj)

                        End If
                        UpdateRec(GLTrnSet)
                    End If

                    ' The non-stock cost posts only when NSCOGSCtrl is set. With `And`, both sides
                    ' are evaluated even when NSCOGS is 0.
                    If Val(tmpPBSSet("NSCOGS").Value & "") <> 0 And Trim(GLCtrlInfoSet("NSCOGSCtrl").Value & "") > "" Then

                        GLCode = SetGLDiv(Trim(GLCtrlInfoSet("NSCOGSCtrl").Value & ""))
                        ' The GJN prefix keeps this variance debit in a separate row from the GJI
                        ' "Daily COGS" variance line, even though both use the same StockVarCtrl
                        ' code.
                        GLTrnSet.Seek("=", "GJN" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)
                        If GLTrnSet.NoMatch Then
                            AddNewRec(GLTrnSet)
                            TransID += 1
                            GLTrnSet("GLCode").Value = GLCode
                            GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                            GLTrnSet("ID").Value = "GJN" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = "Daily NSCOGS"
                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + (Val(tmpPBSSet("NSCOGS").Value & "") * DocAdj))
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = DocAdj
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = TransID
                        Else
                            EditRec(GLTrnSet)
                            GLTrnSet("Credit").Value = (Val(GLTrnSet("Credit").Value & "") + (Val(tmpPBSSet("NSCOGS").Value & "") * DocAdj))
                        End If
                        UpdateRec(GLTrnSet)

                        ' Same variance account as the COGS block, but it is sought under the GJN
                        ' key so the amount lands on the non-stock line.
                        GLCode = genDivision(SetGLDiv(Trim(GLCtrlInfoSet("StockVarCtrl").Value & "")), AreaDivision)

                        GLTrnSet.Seek("=", "GJN" & Format(tmpPBSSet("DueDate").Value, "ddMMyy"), GLCode)
                        If GLTrnSet.NoMatch Then
                            AddNewRec(GLTrnSet)
                            TransID += 1
                            GLTrnSet("GLCode").Value = GLCode
                            GLTrnSet("DueDate").Value = tmpPBSSet("DueDate").Value
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("FromArea").Value = tmpPBSSet("Area").Value & ""
                            GLTrnSet("Date").Value = tmpPBSSet("Date").Value
                            GLTrnSet("ID").Value = "GJN" & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = "Daily NSCOGS"
                            GLTrnSet("Debit").Value = (Val(GLTrnSet("Debit").Value & "") + (Val(tmpPBSSet("NSCOGS").Value & "") * DocAdj))
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = DocAdj
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = TransID
                        Else
                            EditRec(GLTrnSet)
                            GLTrnSet("Debit").Value = (Val(GLTrnSet("Debit").Value & "") + (Val(tmpPBSSet("NSCOGS").Value & "") * DocAdj))
                        End If
                        UpdateRec(GLTrnSet)
                    End If

                    tmpPBSSet.MoveNext()
                Loop

            End If
            ' The invoice recordset is closed before the monthly rebuild. The tmpPBSSet variable
            ' still refers to it, so the Catch also passes it to closeRS.
            tmpPBSSet.Close()

            ' No GLCode filter is applied, so every account's figures for the months in range are
            ' cleared, including OpenBal and Balance.
            tmpSQLstring = "Update GLGrph Set pmt=0,inv=0,rcpt=0,jnl=0,nett=0,openbal=0,balance=0"
            ' Every month from GLFromDate through GLTodate is cleared, so each month in the range
            ' is rebuilt from zero.
            tmpSQLstring = tmpSQLstring & " where ([Year]*12+[Month])>=" & (Year(CDate(GLFromDate)) * 12 + Month(CDate(GLFromDate))) & " And ([Year]*12+[Month])<=" & (Year(CDate(GLTodate)) * 12 + Month(CDate(GLTodate)))
            ' Month keys use Year*12+Month, so adjacent months differ by 1 across a year end.
            ' Example: year 10, month 12 gives 132, and year 11, month 1 gives 133.
            Pbsdb.Execute(tmpSQLstring)

            Dim newGLGRPH As Integer = 0
            Dim editGLGRPH As Integer = 0

            ' GLCode > '.' skips lines whose code is Null or empty, because those do not sort
            ' after ".".
            tmpSQLstring = "Select * from GLTRN where Duedate>=#" & GLFromDate & "# and DueDate <=#" & GLTodate & "# and GLCode>'.'"
            ' DueDate order only affects the visiting order; the totals are sums, so they do not
            ' depend on it.
            tmpSQLstring = tmpSQLstring & " Order By DueDate"

            tmpSet = Pbsdb.OpenRecordset(tmpSQLstring)

            ' This uses an EOF check rather than RecordCount for the same empty-set case guarded
            ' above.
            If Not tmpSet.EOF Then
                tmpSet.MoveFirst()
                JnlTotal = 0
                NettTotal = 0
                OpenTotal = 0

                Do While Not tmpSet.EOF
                    GLCode = tmpSet("GLCode").Value & ""
                    ' Every GLTrn line in the range must name an existing account. Otherwise the
                    ' Else throws "No matching GLCode -" and the whole repost returns "!".
                    GLSet.Seek("=", GLCode)
                    If Not GLSet.NoMatch Then

                        GLType = tmpSet("TrnType").Value & ""

                        GLyear = Year(CDate(tmpSet("DueDate").Value & ""))
                        GLmth = Month(CDate(tmpSet("DueDate").Value & ""))

                        ' The Seek arguments must follow the GLGrph index order: code, month, then
                        ' year. A missing row is created with zero totals taken from field
                        ' defaults.
                        GLGrphSet.Seek("=", GLCode, GLmth, GLyear)
                        If GLGrphSet.NoMatch Then
                            AddNewRec(GLGrphSet)

                            GLGrphSet("GLCode").Value = GLCode
                            GLGrphSet("Year").Value = GLyear
                            GLGrphSet("Month").Value = GLmth
                            newGLGRPH += 1
                        Else

                            EditRec(GLGrphSet)
                            editGLGRPH += 1
                        End If

                        ' Debit and BS start True but are overwritten whenever the account's type
                        ' is found. A missing type throws, so the True defaults are never used for
                        ' posting.
                        GLTypeSet.Seek("=", GLSet("Type").Value & "")
                        Debit = True
                        BS = True
                        If Not GLTypeSet.NoMatch Then
                            Debit = GLTypeSet("Debit").Value
                            BS = GLTypeSet("BS").Value
                        Else

                            Throw New System.Exception("GLType:" & Trim(GLSet("Type").Value & "") & " not found")
                        End If

                        ' The first two characters of the line's ID choose which monthly column
                        ' also receives the amount besides Nett.
                        ID = Mid(tmpSet("ID").Value, 1, 2)

                        If ID = "GJ" Then
                            If Debit Then
                                ' Example: a GJ line with Debit 100 and Credit 0 adds 100 to Nett
                                ' and Jnl on a debit-natured account. On a credit-natured account
                                ' it subtracts 100.
                                GLGrphSet("Nett").Value = (Val(GLGrphSet("Nett").Value & "") + Val(tmpSet("Debit").Value & "") - Val(tmpSet("Credit").Value & ""))
                                GLGrphSet("Jnl").Value = (Val(GLGrphSet("Jnl").Value & "") + Val(tmpSet("Debit").Value & "") - Val(tmpSet("Credit").Value & ""))
                            Else
                                GLGrphSet("Nett").Value = (Val(GLGrphSet("Nett").Value & "") - Val(tmpSet("Debit").Value & "") + Val(tmpSet("Credit").Value & ""))
                                GLGrphSet("Jnl").Value = (Val(GLGrphSet("Jnl").Value & "") - Val(tmpSet("Debit").Value & "") + Val(tmpSet("Credit").Value & ""))
                            End If
                            UpdateRec(GLGrphSet)
                        End If

                        ' Cash-book lines update Nett plus one of Pmt, Inv or Rcpt. Lines with
                        ' other prefixes put GLGrphSet into add or edit mode but add nothing.
                        If ID = "CP" Or ID = "CI" Or ID = "CR" Then

                            If Debit Then
                                GLGrphSet("Nett").Value = (Val(GLGrphSet("Nett").Value & "") + Val(tmpSet("Debit").Value & "") - Val(tmpSet("Credit").Value & ""))
                                If ID = "CP" Then
                                    GLGrphSet("Pmt").Value = (Val(GLGrphSet("Pmt").Value & "") + Val(tmpSet("Debit").Value & "") - Val(tmpSet("Credit").Value & ""))
                                End If
                                If ID = "CI" Then
                                    GLGrphSet("Inv").Value = (Val(GLGrphSet("Inv").Value & "") + Val(tmpSet("Debit").Value & "") - Val(tmpSet("Credit").Value & ""))
                                End If
                                If ID = "CR" Then
                                    ' Receipts on debit-natured accounts count Credit minus Debit.
                                    ' Example: a credit of 50 adds 50 to Rcpt while Nett drops by
                                    ' 50.
                                    GLGrphSet("Rcpt").Value = (Val(GLGrphSet("Rcpt").Value & "") + Val(tmpSet("Credit").Value & "") - Val(tmpSet("Debit").Value & ""))
                                End If
                            Else
                                GLGrphSet("Nett").Value = (Val(GLGrphSet("Nett").Value & "") - Val(tmpSet("Debit").Value & "") + Val(tmpSet("Credit").Value & ""))
                                If ID = "CP" Then
                                    GLGrphSet("Pmt").Value = (Val(GLGrphSet("Pmt").Value & "") - Val(tmpSet("Debit").Value & "") + Val(tmpSet("Credit").Value & ""))
                                End If
                                If ID = "CI" Then
                                    GLGrphSet("Inv").Value = (Val(GLGrphSet("Inv").Value & "") - Val(tmpSet("Debit").Value & "") + Val(tmpSet("Credit").Value & ""))
                                End If
                                If ID = "CR" Then
                                    GLGrphSet("Rcpt").Value = (Val(GLGrphSet("Rcpt").Value & "") - Val(tmpSet("Debit").Value & "") + Val(tmpSet("Credit").Value & ""))
                                End If
                            End If

                            UpdateRec(GLGrphSet)
                        End If
                    Else
                        Throw New System.Exception("No matching GLCode -" & GLCode)

                    End If

                    tmpSet.MoveNext()
                Loop
            End If
            tmpSet.Close()

            ' GLBalance runs after all monthly rows are rebuilt and while the shared recordsets
            ' are still open; closeRecordSets follows it.
            GLBalance(DBLocation, "ALL", True)
            closeRecordSets(True)


            GLRepostTrading = "Success"

        Catch ex As Exception

            ' The error is logged under the class and method name before cleanup.
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Both temporary recordsets start as Nothing, so either may still be Nothing here if
            ' the error came before it was opened.
            closeRS(tmpPBSSet)
            closeRS(tmpSet)
            closeRecordSets(True)
            ' Callers tell failure from success by the leading "!".
            GLRepostTrading = "!" + ex.Message

        End Try
    End Function

    ''' <summary>
    ''' The text passes if VB's IsDate accepts it under the current culture or if it parses under
    ''' the invariant culture. The same text is later embedded between # marks in SQL and passed to
    ''' CDate.
    ''' </summary>
    Private Shared Function IsDateText(ByVal value As String) As Boolean
        Dim parsed As Date
        Return IsDate(value) OrElse Date.TryParse(value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, parsed)
    End Function

End Class
