' Reposts the daily sales journal for a date range and then rebuilds the monthly GLGrph totals
' from GLTrn. GLRepostTrading works on the class-level recordsets that OpenRecordsets opens, with
' GLTrnSet on the IDGlCode index and GLGrphSet on GLCode, and it closes them through
' closeRecordSets on both success and failure. Each completed invoice in Pbstrans is folded into
' one GLTrn line per day and GL code, so all invoices due on the same date share those lines.
' After that, GLGrph months in the range are zeroed, refilled from GLTrn and passed to GLBalance.
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Partial Class UpdateGL


    ''' <summary>
    ''' Returns "Success", or "!" followed by the error text after the exception is logged. Both
    ''' dates are inclusive and are placed inside Access # date literals. GLReBuild calls this
    ''' method when SalesOnly is set.
    ''' </summary>
    Friend Function GLRepostTrading(ByVal DBLocation As String,
                               ByVal GLFromDate As String,
                               ByVal GLTodate As String) As String
        Dim GLDebit As Double = 0.0
        Dim GLCredit As Double = 0.0
        Dim PresentBalance As Double = 0.0
        Dim CurrMonth As Integer = 0
        Dim CurrYear As Integer = 0
        Dim Debit As Boolean
        Dim BS As Boolean
        Dim TrnType As String
        Dim TransType As String

        Debit = False
        BS = False
        TrnType = ""

        ' Passing Trading as True also opens PBO.Mdb into Pbodb, along with the customer, supplier
        ' and consignment recordsets used by the trading side.
        OpenRecordsets(DBLocation, True)
        Dim pbsrst As Recordset = Nothing
        Dim GLTrnRst As Recordset = Nothing ''Snapshot ''Dynaset
        Try
            ' Activated999 chooses which database the Pbstrans invoices are read from: PBO.Mdb
            ' when True and PBS.Mdb otherwise.
            Activated999 = Businfoset.Fields("Activated999").Value

            ' Keep the dates inside their # delimiters
            GLFromDate = Replace(GLFromDate, "#", "")
            GLTodate = Replace(GLTodate, "#", "")

            Dim SQL As String
            ' Daily sales, COGS and NSCOGS lines in the range are zeroed instead of deleted. They
            ' keep their ID and GLCode, so the Seek calls below find them again and the invoice
            ' amounts are added onto zero, not onto the old totals.
            SQL = "Update GLTrn set debit=0,credit=0 where Duedate>=#" & GLFromDate & "# and DueDate <=#" & GLTodate & "# and GLSTATUS= 'GLC' "
            SQL = SQL & " and (ID like 'GJI*' or ID like 'GJN*') and (Reference = 'Daily Sales' or Reference = 'Daily COGS'  or Reference = 'Daily NSCOGS')"

            Pbsdb.Execute(SQL)

            SQL = "Select * from pbstrans where Duedate>=#" & GLFromDate & "# and duedate <=#" & GLTodate & "# and ID Like 'IE*' and GLSTATUS = 'GLC' " ' only completed invoices are reposted
            If Not Activated999 Then
                pbsrst = Pbsdb.OpenRecordset(SQL)
            Else
                pbsrst = Pbodb.OpenRecordset(SQL)
            End If
            ' Exch is never changed in this method, so every amount is posted as stored on the
            ' invoice, and ExchangeRate is written as 1.
            Dim TotalCredit As Double = 0.0
            Dim TransID As Double = 0.0
            Dim Exch As Double = 1.0
            Dim VarDivCode As String = ""
            Dim sw As Stopwatch

            Dim GlDiv As String
            If pbsrst.RecordCount > 0 Then
                pbsrst.MoveFirst()
                Do While pbsrst.EOF = False
                    sw = New Stopwatch
                    sw.Start()
                    ' TransID restarts at 0 for each invoice and counts the new GLTrn lines that
                    ' this invoice adds.
                    TransID = 0
                    ' The sales code starts as SalesCtrl. It becomes WISalesCtrl for invoices
                    ' entered from "WI" when that control is set, and finally becomes the
                    ' invoice's own Glcode when Seek finds that code in GLedger.
                    GlDiv = SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("SalesCtrl").Value))
                    If Trim("" & pbsrst.Fields("EnteredFrom").Value) = "WI" Then
                        If Trim("" & GLCTRLInfoSet.Fields("WISalesCtrl").Value) > "" Then GlDiv = SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("WISalesCtrl").Value))
                    End If
                    If Trim("" & pbsrst.Fields("Glcode").Value) > "" Then
                        GLSet.Seek("=", Trim("" & pbsrst.Fields("Glcode").Value))
                        If Not GLSet.NoMatch Then
                            GlDiv = Trim("" & pbsrst.Fields("Glcode").Value)
                        End If
                    End If
                    VarDivCode = ""
                    ' VarDivCode holds the division part of the sales code, taken only when
                    ' GLDivision is empty: three characters starting at the dot. For "4000.01" the
                    ' dot is at position 5, so VarDivCode is ".01". genDivision then applies it to
                    ' the labour, freight and stock variance codes.
                    If InStr(GlDiv, ".") > 0 And GLDivision = "" Then
                        Dim iPos As Integer = InStr(GlDiv, ".")
                        VarDivCode = Trim(Mid(GlDiv, iPos, 3))
                    End If
                    ' The IDGlCode index is searched on ID and then GLCode. The ID is "GJI" plus
                    ' DueDate formatted as ddMMyy, so a DueDate of 5 March 2023 looks for
                    ' "GJI050323", and every invoice due that day adds into the same line for this
                    ' code.
                    GLTrnSet.Seek("=", "GJI" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                    If GLTrnSet.NoMatch Then
                        ' Only a new sales line takes a new batch. GLInfo.BatchNo is raised by one
                        ' and stored, and GLBatchNo then stamps the other new lines for this
                        ' invoice and for later invoices until the next new sales line.
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        TransID += 1
                        If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                        GLBatchNo = Val("" & GLInfoSet.Fields("BatchNo").Value) + 1
                        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                        If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                        GLTrnSet.Fields("GLCode").Value = GlDiv
                        GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                        GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                        GLTrnSet.Fields("EnteredFrom").Value = Trim("" & pbsrst.Fields("EnteredFrom").Value)
                        GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                        GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                        GLTrnSet.Fields("TrnType").Value = "GJ"
                        GLTrnSet.Fields("Reference").Value = "Daily Sales"
                        ' The sales line is credited with Total less Freight, Labour, GST,
                        ' AgentCost, OtherCost and Duty. For Total 115, GST 15, Freight 10 and the
                        ' rest zero, it receives 90, the GST and freight lines below take 15 and
                        ' 10, and the customer line is debited 115.
                        GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + (Val("" & pbsrst.Fields("Total").Value) - Val("" & pbsrst.Fields("Freight").Value) - Val("" & pbsrst.Fields("Labour").Value) - Val("" & pbsrst.Fields("GST").Value) - Val("" & pbsrst.Fields("AgentCost").Value) - Val("" & pbsrst.Fields("OtherCost").Value) - Val("" & pbsrst.Fields("Duty").Value)) * Exch
                        GLTrnSet.Fields("GLStatus").Value = "GLC"
                        GLTrnSet.Fields("ExchangeRate").Value = Exch
                        GLTrnSet.Fields("Batch").Value = GLBatchNo
                        GLTrnSet.Fields("TransID").Value = TransID
                        TotalCredit = (Val("" & pbsrst.Fields("Total").Value) - Val("" & pbsrst.Fields("Freight").Value) - Val("" & pbsrst.Fields("Labour").Value) - Val("" & pbsrst.Fields("GST").Value)) * Exch
                    Else
                        ' An existing line has only its Credit changed; all of its other fields
                        ' keep the values written when it was created.
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + (Val("" & pbsrst.Fields("Total").Value) - Val("" & pbsrst.Fields("Freight").Value) - Val("" & pbsrst.Fields("Labour").Value) - Val("" & pbsrst.Fields("GST").Value) - Val("" & pbsrst.Fields("AgentCost").Value) - Val("" & pbsrst.Fields("OtherCost").Value) - Val("" & pbsrst.Fields("Duty").Value)) * Exch
                    End If
                    ' UpdateRec commits whichever AddNew or Edit was started. A failure of
                    ' AddNewRec, EditRec or UpdateRec is raised as an exception carrying
                    ' errorMessage.
                    If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)


                    ' Labour, freight and stock variance codes go through genDivision with
                    ' VarDivCode, so they follow the division of the sales code. The GST, customer
                    ' and stock control codes do not.
                    If Val("" & pbsrst.Fields("labour").Value) <> 0.0 Then
                        GlDiv = genDivision(SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("LabourCtrl").Value)), VarDivCode)
                        GLTrnSet.Seek("=", "GJI" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                        If GLTrnSet.NoMatch Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                            GLTrnSet.Fields("GLCode").Value = GlDiv
                            GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = "Daily Sales"
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("Labour").Value) * Exch
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = Exch
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TransID
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("Labour").Value) * Exch
                        End If
                        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    End If

                    If Val("" & pbsrst.Fields("GST").Value) <> 0.0 Then
                        GlDiv = SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("GSTPayableCtrl").Value))
                        GLTrnSet.Seek("=", "GJI" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                        ' OrElse means Exported is read only when Seek found a row. A matching GST
                        ' line already marked Exported is left unchanged, and a fresh line is
                        ' added and credited in its place.
                        If GLTrnSet.NoMatch OrElse GLTrnSet.Fields("Exported").Value = True Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                            GLTrnSet.Fields("GLCode").Value = GlDiv
                            GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = "Daily Sales"
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("GST").Value) * Exch
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = Exch
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TransID
                        ElseIf GLTrnSet.Fields("Exported").Value = True Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("GST").Value) * Exch
                        End If
                        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    End If
                    If Val("" & pbsrst.Fields("Freight").Value) <> 0.0 Then
                        GlDiv = genDivision(SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("FreightCtrl").Value)), VarDivCode)
                        GLTrnSet.Seek("=", "GJI" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                        ' Freight follows the same Exported rule as GST, so an exported freight
                        ' line is never added onto.
                        If GLTrnSet.NoMatch OrElse GLTrnSet.Fields("Exported").Value = True Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                            GLTrnSet.Fields("GLCode").Value = GlDiv
                            GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = "Daily Sales"
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("Freight").Value) * Exch
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = Exch
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TransID
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("Freight").Value) * Exch
                        End If
                        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    End If

                    '2 Customer
                    GlDiv = SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("CustCtrl").Value))
                    ' DepositCtrl replaces CustCtrl only when that control is set and the invoice
                    ' has PriorPayments above zero. In either case the line is debited the full
                    ' Total, including GST and freight.
                    If Trim("" & GLCTRLInfoSet.Fields("DepositCtrl").Value) > "" Then
                        If Val("" & pbsrst.Fields("PriorPayments").Value) > 0.0 Then
                            GlDiv = SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("DepositCtrl").Value))
                        End If
                    End If
                    GLTrnSet.Seek("=", "GJI" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                    If GLTrnSet.NoMatch Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        TransID += 1
                        GLTrnSet.Fields("GLCode").Value = GlDiv
                        GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                        GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                        GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                        GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                        GLTrnSet.Fields("TrnType").Value = "GJ"
                        GLTrnSet.Fields("Reference").Value = "Daily Sales"
                        GLTrnSet.Fields("Debit").Value = Val("" & GLTrnSet.Fields("Debit").Value) + Val("" & pbsrst.Fields("Total").Value) * Exch
                        GLTrnSet.Fields("GLStatus").Value = "GLC"
                        GLTrnSet.Fields("ExchangeRate").Value = Exch
                        GLTrnSet.Fields("Batch").Value = GLBatchNo
                        GLTrnSet.Fields("TransID").Value = TransID
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        TransID = Val("" & GLInfoSet.Fields("TransID").Value)
                        GLTrnSet.Fields("Debit").Value = Val("" & GLTrnSet.Fields("Debit").Value) + Val("" & pbsrst.Fields("Total").Value) * Exch
                    End If
                    If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    ' The stock part of cost, COGS minus NSCOGS, is credited to StockCtrl and
                    ' debited to the StockVarCtrl division code. Both lines use the GJI ID with
                    ' the reference "Daily COGS". For COGS 60 and NSCOGS 20, each side moves 40.
                    If Val("" & pbsrst.Fields("COGS").Value) - Val("" & pbsrst.Fields("NSCOGS").Value) <> 0 Then
                        GlDiv = SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("StockCtrl").Value))
                        GLTrnSet.Seek("=", "GJI" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                        If GLTrnSet.NoMatch Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                            GLTrnSet.Fields("GLCode").Value = GlDiv
                            GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = "Daily COGS"
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + (Val("" & pbsrst.Fields("COGS").Value) - Val("" & pbsrst.Fields("NSCOGS").Value)) * Exch
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = Exch
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TransID
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + (Val("" & pbsrst.Fields("COGS").Value) - Val("" & pbsrst.Fields("NSCOGS").Value)) * Exch
                        End If
                        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        GlDiv = genDivision(SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("StockVarCtrl").Value)), VarDivCode)
                        GLTrnSet.Seek("=", "GJI" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                        If GLTrnSet.NoMatch Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                            GLTrnSet.Fields("GLCode").Value = GlDiv
                            GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = "Daily COGS"
                            GLTrnSet.Fields("Debit").Value = Val("" & GLTrnSet.Fields("Debit").Value) + (Val("" & pbsrst.Fields("COGS").Value) - Val("" & pbsrst.Fields("NSCOGS").Value)) * Exch
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = Exch
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TransID
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            GLTrnSet.Fields("Debit").Value = Val("" & GLTrnSet.Fields("Debit").Value) + (Val("" & pbsrst.Fields("COGS").Value) - Val("" & pbsrst.Fields("NSCOGS").Value)) * Exch
                        End If
                        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    End If

                    'NSCOGS
                    If Val("" & pbsrst.Fields("NSCOGS").Value) <> 0.0 And Trim("" & GLCTRLInfoSet.Fields("NSCOGSCtrl").Value) > "" Then

                        ' Non-stock cost uses its own GJN ID, so its lines are kept apart from the
                        ' GJI lines of the same code. It runs only when NSCOGSCtrl is set,
                        ' crediting that account and debiting the StockVarCtrl division code with
                        ' NSCOGS.
                        GlDiv = SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("NSCOGSCtrl").Value))
                        GLTrnSet.Seek("=", "GJN" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                        If GLTrnSet.NoMatch Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                            GLTrnSet.Fields("GLCode").Value = GlDiv
                            GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                            GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = "Daily NSCOGS"
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("NSCOGS").Value) * Exch
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = Exch
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TransID
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            GLTrnSet.Fields("Credit").Value = Val("" & GLTrnSet.Fields("Credit").Value) + Val("" & pbsrst.Fields("NSCOGS").Value) * Exch
                        End If
                        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        GlDiv = genDivision(SetGLDiv(Trim("" & GLCTRLInfoSet.Fields("StockVarCtrl").Value)), VarDivCode)
                        GLTrnSet.Seek("=", "GJN" & Format(pbsrst.Fields("DueDate").Value, "ddMMyy"), GlDiv)
                        If GLTrnSet.NoMatch Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            TransID += 1
                            GLTrnSet.Fields("GLCode").Value = GlDiv
                            GLTrnSet.Fields("DueDate").Value = pbsrst.Fields("DueDate").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("FromArea").Value = "" & pbsrst.Fields("Area").Value
                            GLTrnSet.Fields("Date").Value = pbsrst.Fields("Date").Value
                            GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = "Daily NSCOGS"
                            GLTrnSet.Fields("Debit").Value = Val("" & GLTrnSet.Fields("Debit").Value) + Val("" & pbsrst.Fields("NSCOGS").Value) * Exch
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = Exch
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TransID
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            GLTrnSet.Fields("Debit").Value = Val("" & GLTrnSet.Fields("Debit").Value) + Val("" & pbsrst.Fields("NSCOGS").Value) * Exch
                        End If
                        If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    End If
                    pbsrst.MoveNext()
                Loop
            End If
            pbsrst.Close()

            ' Clear the Grphset
            SQL = "Update GLGrph Set pmt=0,inv=0,rcpt=0,jnl=0,nett=0,openbal=0,balance=0"
            ' Months in the range are zeroed first because the loop below adds onto the stored
            ' GLGrph totals. Months are compared as Year*100+Month, so March 2023 is 202303 and
            ' January 2024 is 202401, which keeps the order correct across year ends.
            SQL = SQL & " where ([Year]*100+[Month]) >= " & (Year(GLFromDate) * 100 + Month(GLFromDate)) & " And ([Year]*100+[Month]) <= " & (Year(GLTodate) * 100 + Month(GLTodate))
            Pbsdb.Execute(SQL)

            Dim GLGrphAdded As Integer
            Dim GLGrphEdited As Integer
            GLGrphAdded = 0
            GLGrphEdited = 0
            ' Every GLTrn line in the day range is read, not only the sales lines rebuilt above,
            ' since their months were just zeroed. GLCode>'.' excludes empty codes, and lines come
            ' in date order.
            SQL = "Select * from GLTRN where Duedate>=#" & GLFromDate & "# and DueDate <=#" & GLTodate & "# and GLCode>'.'"
            SQL = SQL & " Order By DueDate"
            GLTrnRst = Pbsdb.OpenRecordset(SQL)
            If GLTrnRst.EOF = False Then
                GLTrnRst.MoveFirst()
                PresentBalance = 0.0
                GLDebit = 0.0
                GLCredit = 0.0
                Do While GLTrnRst.EOF = False
                    GlDiv = "" & GLTrnRst.Fields("GLCode").Value
                    GLSet.Seek("=", GlDiv)
                    ' A code missing from GLedger throws and ends the repost. No transaction is
                    ' open, so the rebuilt sales lines and any GLGrph rows already written stay as
                    ' they are.
                    If GLSet.NoMatch = False Then
                        TransType = "" & GLTrnRst.Fields("TrnType").Value
                        CurrYear = Year("" & GLTrnRst.Fields("DueDate").Value)
                        CurrMonth = Month("" & GLTrnRst.Fields("DueDate").Value)
                        ' GLGrph is searched by code, month and year in that order. A missing
                        ' month row is created with those three key fields before any amounts are
                        ' added.
                        GLGrphSet.Seek("=", GlDiv, CurrMonth, CurrYear)
                        If GLGrphSet.NoMatch Then
                            If AddNewRec(GLGrphSet) = False Then Throw New Exception(errorMessage)
                            GLGrphSet.Fields("GLCode").Value = GlDiv
                            GLGrphSet.Fields("Year").Value = CurrYear
                            GLGrphSet.Fields("Month").Value = CurrMonth
                            GLGrphAdded = GLGrphAdded + 1
                        Else
                            If EditRec(GLGrphSet) = False Then Throw New Exception(errorMessage)
                            GLGrphEdited = GLGrphEdited + 1
                        End If
                        GLTypeSet.Seek("=", "" & GLSet.Fields("Type").Value)
                        Debit = True
                        BS = True
                        ' An account Type missing from GLType throws, so the True defaults above
                        ' are never used in a calculation.
                        If GLTypeSet.NoMatch = False Then
                            Debit = GLTypeSet.Fields("Debit").Value
                            BS = GLTypeSet.Fields("BS").Value
                        Else
                            Throw New Exception("GLType:" & Trim("" & GLSet.Fields("Type").Value) & " not found")
                        End If
                        ' The first two characters of the ID choose the columns, and the GJI and
                        ' GJN lines rebuilt above fall under GJ.
                        TrnType = Mid(GLTrnRst.Fields("ID").Value, 1, 2)
                        If TrnType = "GJ" Then
                            ' A debit-type account adds Debit minus Credit to Nett and Jnl, and a
                            ' credit-type account adds the reverse. A line with Debit 100 gives
                            ' +100 on the first and -100 on the second.
                            If Debit Then
                                GLGrphSet.Fields("Nett").Value = Val("" & GLGrphSet.Fields("Nett").Value) + Val("" & GLTrnRst.Fields("Debit").Value) - Val("" & GLTrnRst.Fields("Credit").Value)
                                GLGrphSet.Fields("Jnl").Value = Val("" & GLGrphSet.Fields("Jnl").Value) + Val("" & GLTrnRst.Fields("Debit").Value) - Val("" & GLTrnRst.Fields("Credit").Value)
                            Else
                                GLGrphSet.Fields("Nett").Value = Val("" & GLGrphSet.Fields("Nett").Value) - Val("" & GLTrnRst.Fields("Debit").Value) + Val("" & GLTrnRst.Fields("Credit").Value)
                                GLGrphSet.Fields("Jnl").Value = Val("" & GLGrphSet.Fields("Jnl").Value) - Val("" & GLTrnRst.Fields("Debit").Value) + Val("" & GLTrnRst.Fields("Credit").Value)
                            End If
                            If UpdateRec(GLGrphSet) = False Then Throw New Exception(errorMessage)
                        End If
                        If TrnType = "CP" Or TrnType = "CI" Or TrnType = "CR" Then
                            ' Pmt, Inv and Rcpt are signed here, unlike the gross sums in
                            ' GLReBuild. On a debit-type account, Pmt and Inv add Debit minus
                            ' Credit and Rcpt adds Credit minus Debit, so a CR line with Credit 50
                            ' adds 50 to Rcpt and takes 50 from Nett. On a credit-type account all
                            ' three add Credit minus Debit.
                            If Debit Then
                                GLGrphSet.Fields("Nett").Value = Val("" & GLGrphSet.Fields("Nett").Value) + Val("" & GLTrnRst.Fields("Debit").Value) - Val("" & GLTrnRst.Fields("Credit").Value)
                                If TrnType = "CP" Then GLGrphSet.Fields("Pmt").Value = Val("" & GLGrphSet.Fields("Pmt").Value) + Val("" & GLTrnRst.Fields("Debit").Value) - Val("" & GLTrnRst.Fields("Credit").Value)
                                If TrnType = "CI" Then GLGrphSet.Fields("Inv").Value = Val("" & GLGrphSet.Fields("Inv").Value) + Val("" & GLTrnRst.Fields("Debit").Value) - Val("" & GLTrnRst.Fields("Credit").Value)
                                If TrnType = "CR" Then GLGrphSet.Fields("Rcpt").Value = Val("" & GLGrphSet.Fields("Rcpt").Value) + Val("" & GLTrnRst.Fields("Credit").Value) - Val("" & GLTrnRst.Fields("Debit").Value)
                            Else
                                GLGrphSet.Fields("Nett").Value = Val("" & GLGrphSet.Fields("Nett").Value) - Val("" & GLTrnRst.Fields("Debit").Value) + Val("" & GLTrnRst.Fields("Credit").Value)
                                If TrnType = "CP" Then GLGrphSet.Fields("Pmt").Value = Val("" & GLGrphSet.Fields("Pmt").Value) - Val("" & GLTrnRst.Fields("Debit").Value) + Val("" & GLTrnRst.Fields("Credit").Value)
                                If TrnType = "CI" Then GLGrphSet.Fields("Inv").Value = Val("" & GLGrphSet.Fields("Inv").Value) - Val("" & GLTrnRst.Fields("Debit").Value) + Val("" & GLTrnRst.Fields("Credit").Value)
                                If TrnType = "CR" Then GLGrphSet.Fields("Rcpt").Value = Val("" & GLGrphSet.Fields("Rcpt").Value) - Val("" & GLTrnRst.Fields("Debit").Value) + Val("" & GLTrnRst.Fields("Credit").Value)
                            End If
                            If UpdateRec(GLGrphSet) = False Then Throw New Exception(errorMessage)
                        End If
                    Else
                        Throw New Exception("No matching GLCode -" & GlDiv)
                    End If
                    GLTrnRst.MoveNext()
                Loop
            End If
            GLTrnRst.Close()
            ' GLBalance runs over all accounts only after every month total is rebuilt.
            ' closeRecordSets then releases the recordsets that OpenRecordsets opened.
            GLBalance(DBLocation, "ALL", True)
            closeRecordSets(True)
            Return "Success"
        Catch ex As Exception
            ' Any failure is logged and returned with the "!" prefix. pbsrst and GLTrnRst are
            ' handed to closeRS even when the failure came before they were opened, in which case
            ' they are still Nothing.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeRS(pbsrst)
            closeRS(GLTrnRst)
            closeRecordSets(True)
            Return "!" & ex.Message
        End Try
    End Function

End Class
