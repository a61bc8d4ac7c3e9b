' Posts one sales record from PbsSet into the general ledger as a set of balanced daily journal
' rows in GLTrnSet, all inside one database transaction. Each amount is multiplied by the exchange
' rate and written to an account taken from GLCTRLInfoSet. Sales net of charges, labour, GST,
' freight, other cost, agent cost and duty are credited, and the full total is debited to the
' customer or deposit account. Cost of goods is then moved between stock, variance and floor plan
' accounts. Rows are keyed by a dated journal ID plus account code, so records posted for the same
' due date and account add onto one unexported row. Every account touched is collected in a post
' list, which GLBalance receives after commit when a transaction ID is passed.
Imports Microsoft.Office.Interop
Imports System.Math

Partial Class UpdateGL

    ''' <summary>
    ''' Returns "Success" or an error text prefixed with "!", so callers check the first character
    ''' rather than catch exceptions. A non-empty trnID decides whether GLBalance runs after commit.
    ''' DontPostGraph suppresses every PostGraph call but still writes all ledger rows.
    ''' </summary>
    Function IEUpdate(ByVal exrate As Single, Optional ByVal trnID As String = "", Optional DontPostGraph As Boolean = False) As String
        Dim sw As New Stopwatch
        sw.Start()

        ' Grows through AddGLPost after each row is written and is handed to GLBalance once the
        ' transaction is committed.
        Dim postList As String = ""

        ' IEDiv holds the account code of the line currently being posted. It is reassigned before
        ' every Seek and is also the code passed to PostGraph and AddGLPost for that line.
        Dim IEDiv As String
        Dim FPtaken As Double
        ' FPCOGS is the floor plan part of cost of goods. It is subtracted from the ordinary stock
        ' movement and posted on its own pair of accounts further down.
        Dim FPCOGS As Double
        ' NewTrnID starts at 0 on each call. A new row takes the current value plus one, an edited
        ' row takes TransID from GLInfoSet, and each later line continues from whatever value the
        ' previous line left.
        Dim NewTrnID As Double = 0

        ' Everything up to CommitTrans belongs to one transaction; DBBeginTrans tells the catch
        ' block whether a rollback is still owed.
        DBEngine.BeginTrans()
        DBBeginTrans = True
        Try
            ' Floor plan cost is used only when both FloorPlanCtrl and FloorPlanStockCtrl are
            ' configured; otherwise it stays 0 and all of COGS less NSCOGS goes through StockCtrl.
            ' Appending "" turns a null field into an empty string, so Val yields 0 and Trim
            ' yields "".
            If Trim(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & "") > "" And Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & "") > "" Then
                FPCOGS = Val(PbsSet.Fields("FloorPlanCost").Value & "")
            Else
                FPCOGS = 0
            End If

            ' The sales account is chosen in rising priority: SalesCtrl, then WISalesCtrl for
            ' records entered from "WI" when it is configured, then the record's own Glcode if
            ' that code exists in GLSet.
            IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("SalesCtrl").Value & ""))

            If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "WI" Then
                If Trim(GLCTRLInfoSet.Fields("WISalesCtrl").Value & "") > "" Then
                    IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WISalesCtrl").Value & ""))
                End If
            End If

            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                ' A Glcode that is not found in GLSet is ignored, and the account chosen before
                ' stands.
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If Not GLSet.NoMatch Then
                    IEDiv = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If

            Dim GLdiv As String

            gldiv = ""
            ' Extracts a division suffix from the sales account, but only while the global
            ' GLDivision is empty. For "4000.01" the dot is at position 5 and Mid takes three
            ' characters from there, giving ".01"; with no dot gldiv stays empty. genDivision
            ' receives it for the labour, freight, other, agent, duty, stock variance and floor
            ' plan lines, but not for GST, customer, stock, NSCOGS or floor plan stock.
            If InStr(IEDiv, ".") > 0 And GLDivision = "" Then
                Dim pos As Integer = InStr(IEDiv, ".")
                gldiv = Trim(Mid(IEDiv, pos, 3))
            End If

            ' Rows are found by journal ID plus account code. The ID is "GJI" followed by the due
            ' date as day, month and two-digit year, so each account gets one row per due date
            ' that collects all sales posted for that day.
            GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

            ' The sales line is the only step that moves the batch counter. A fresh row bumps
            ' BatchNo in GLInfoSet, and every later line of this call reuses the same GLBatchNo.
            If GLTrnSet.NoMatch Then
                AddNewRec(GLTrnSet)
                NewTrnID = NewTrnID + 1
                EditRec(GLInfoSet)
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                UpdateRec(GLInfoSet)
            Else
                ' An exported row is never added to. A new row is started for the same ID and
                ' account instead, and it also gets a new batch number.
                If GLTrnSet.Fields("Exported").Value = True Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                    EditRec(GLInfoSet)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    UpdateRec(GLInfoSet)
                Else
                    ' An unexported row is edited in place, so its Credit keeps what earlier
                    ' postings put there and this record's amount is added on top. Batch and
                    ' TransID are read back from GLInfoSet rather than incremented.
                    EditRec(GLTrnSet)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "")
                    NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If

            ' These fields are rewritten on both new and edited rows; only Credit and Debit
            ' accumulate.
            GLTrnSet.Fields("GLCode").Value = IEDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")

            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

            ' ID is rebuilt from the stored DueDate, so it matches the key the row was sought by.
            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Sales"
            ' The sales credit is the total less every charge that gets its own line below, times
            ' exrate. Example at exrate 1: Total 1150, Freight 50, Labour 100, GST 150 and no
            ' agent cost, other cost or duty gives 850. The later lines credit 100, 150 and 50,
            ' and the customer line debits 1150, so the journal balances. On a new row Credit is
            ' null, which Val reads as 0.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("Freight").Value & "") - Val(PbsSet.Fields("Labour").Value & "") - Val(PbsSet.Fields("GST").Value & "") - Val(PbsSet.Fields("AgentCost").Value & "") - Val(PbsSet.Fields("OtherCost").Value & "") - Val(PbsSet.Fields("Duty").Value & "")) * exrate
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = NewTrnID

            ' FPtaken, the amount given to PostGraph for the sales account, subtracts only
            ' freight, labour and GST. It therefore equals the credited amount only when agent
            ' cost, other cost and duty are all zero.
            FPtaken = (Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("Freight").Value & "") - Val(PbsSet.Fields("Labour").Value & "") - Val(PbsSet.Fields("GST").Value & "")) * exrate

            UpdateRec(GLTrnSet)

            ' PostGraph receives 0 as its last argument on every credit line in this method and -1
            ' on every debit line.
            If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", FPtaken, 0)
            postList = AddGLPost(postList, IEDiv)


            'Next CODE UNIT____________________________________________________________
            'Insert : Labour,GST,freight and then Other Cost Cntrl

            '''''''''''''''''''''''''''labour

            If Val(PbsSet.Fields("labour").Value & "") <> 0 Then
                ' Each charge line follows the sales line's find-or-create pattern but never
                ' touches BatchNo, so all rows share the batch fixed above. A zero charge skips
                ' its line entirely, leaving no row and no postList entry.
                IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), gldiv)

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value

                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' Labour times exrate is added to whatever Credit the row already holds.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Labour").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)

                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Labour").Value & "") * exrate, 0)
                postList = AddGLPost(postList, IEDiv)

            End If
            ''''''''''''''''''''GST

            If Val(PbsSet.Fields("GST").Value & "") <> 0 Then

                ' GST goes to GSTPayableCtrl without the division suffix, so GST from every
                ' division lands on one account.
                IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("GST").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)

                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * exrate, 0)
                postList = AddGLPost(postList, IEDiv)
                ''''Freight

            End If
            ' Any non-zero amount is posted, so a negative freight value lowers the accumulated
            ' Credit.
            If Val(PbsSet.Fields("Freight").Value & "") <> 0 Then
                ' Freight uses FreightCtrl with no fallback account, unlike the other cost, agent
                ' cost and duty lines below.
                IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & "")), gldiv)

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                ' Duty may later target this same FreightCtrl account. That row is then found
                ' unexported, so the duty is added to the freight credit on the same row and no
                ' second row is created.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Freight").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)
                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Freight").Value & "") * exrate, 0)
                postList = AddGLPost(postList, IEDiv)

            End If


            'Other Cost

            If Val(PbsSet.Fields("OtherCost").Value & "") <> 0 Then
                ' Other cost goes to WISubletCtrl when it is configured, otherwise to LabourCtrl,
                ' where it merges into any labour credit for the same day.
                If Trim(GLCTRLInfoSet.Fields("WISubletCtrl").Value & "") > "" Then
                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("WISubletCtrl").Value & "")), gldiv)
                Else
                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), gldiv)
                End If

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("OtherCost").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)

                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("OtherCost").Value & "") * exrate, 0)
                postList = AddGLPost(postList, IEDiv)

            End If


            If Val(PbsSet.Fields("AgentCost").Value & "") <> 0 Then
                ' Agent cost goes to WIChargesCtrl when it is configured, otherwise to LabourCtrl.
                If Trim(GLCTRLInfoSet.Fields("WIChargesCtrl").Value & "") > "" Then
                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("WIChargesCtrl").Value & "")), gldiv)
                Else
                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), gldiv)
                End If

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("AgentCost").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)

                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("AgentCost").Value & "") * exrate, 0)
                postList = AddGLPost(postList, IEDiv)
            End If
            If Val(PbsSet.Fields("Duty").Value & "") <> 0 Then
                ' Duty uses FreightCtrl when it is configured, otherwise LabourCtrl.
                If Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & "") > "" Then
                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & "")), gldiv)
                Else
                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & "")), gldiv)
                End If

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily Sales"
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Duty").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)

                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Duty").Value & "") * exrate, 0)
                postList = AddGLPost(postList, IEDiv)
            End If

            'Also, need to handle Deposit Account + Customer Control Account 
            'GLCode Var(CustCtrl)
            IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))

            ' The debit goes to DepositCtrl instead of CustCtrl only when a deposit account is
            ' configured and PriorPayments is above zero; zero or negative prior payments keep
            ' CustCtrl. The whole Total is debited in either case.
            If Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & "") > "" Then
                If Val(PbsSet.Fields("PriorPayments").Value & "") > 0 Then
                    IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & ""))
                End If
            End If


            ' No division suffix is applied to the customer or deposit account.
            GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

            If GLTrnSet.NoMatch Then
                AddNewRec(GLTrnSet)
                NewTrnID = NewTrnID + 1

            Else
                If GLTrnSet.Fields("Exported").Value = True Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    EditRec(GLTrnSet)
                    NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If

            GLTrnSet.Fields("GLCode").Value = IEDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

            GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"

            GLTrnSet.Fields("Reference").Value = "Daily Sales"
            ' This is the only debit on the sales side: the full Total, including GST and all
            ' charges, times exrate. It balances the credits written above.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") * exrate)

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = NewTrnID
            UpdateRec(GLTrnSet)

            ' The -1 flag matches the Debit column written on this row.
            If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)
            postList = AddGLPost(postList, IEDiv)
            '-----------------------------------------------------------------------------------------------------------------

            ' Now Start creating codes DR Cost of Goods and CR Stock 

            If (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - FPCOGS) <> 0 Then

                ' Runs only when the ordinary stock movement, COGS less NSCOGS less FPCOGS, is
                ' non-zero. It posts that movement twice: a credit on StockCtrl and a matching
                ' debit on StockVarCtrl. Example: COGS 600, NSCOGS 100 and FPCOGS 200 give 300 on
                ' each side. These rows keep the "GJI" prefix, so they share IDs with the sales
                ' rows but differ by account.
                IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))

                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily COGS"
                ' When NSCOGS and FPCOGS together exceed COGS, the movement is negative and is
                ' still posted, lowering the accumulated Credit.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + ((Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - FPCOGS) * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)

                ' The stock amount is recomputed here with the same expression as the Credit line
                ' and the debit below, so all three must change together.
                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - FPCOGS) * exrate, 0)

                postList = AddGLPost(postList, IEDiv)


                '----- now do the var control

                IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), gldiv)

                ' StockVarCtrl carries the division suffix, whereas StockCtrl above does not.
                GLTrnSet.Seek("=", "GJI" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJI" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily COGS"
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + ((Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - FPCOGS) * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)
                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") - FPCOGS) * exrate, -1)
                postList = AddGLPost(postList, IEDiv)

            End If

            ' What about NSCOGS
            If Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then

                ' Runs only when NSCOGS is non-zero and NSCOGSCtrl is configured. If NSCOGSCtrl is
                ' blank the block is skipped, while the stock movement above excludes NSCOGS in
                ' either case.
                IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))

                ' NSCOGS and floor plan rows use the "GJN" prefix. They accumulate on rows
                ' separate from the "GJI" sales and stock rows, even when the account code is the
                ' same, as with StockVarCtrl.
                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily NSCOGS"
                ' Example: NSCOGS 100 at exrate 1 credits 100 here and debits 100 to StockVarCtrl
                ' below.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("NSCOGS").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)
                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, 0)
                postList = AddGLPost(postList, IEDiv)

                ' This is the debit half of the NSCOGS pair, posting the same amount to
                ' StockVarCtrl with the division suffix.
                IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), gldiv)
                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily NSCOGS"
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("NSCOGS").Value & "") * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)
                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, -1)
                postList = AddGLPost(postList, IEDiv)

            End If

            ' FPCOGS is non-zero only when both floor plan accounts were configured at the top. It
            ' is then credited to FloorPlanStockCtrl and debited to a second account chosen below.
            If FPCOGS <> 0 Then

                IEDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))

                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")

                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily FPCOGS"
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (FPCOGS * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)

                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", FPCOGS * exrate, 0)

                postList = AddGLPost(postList, IEDiv)

                ' When PurchCtrl and StockCtrl name the same account, the floor plan debit goes to
                ' StockVarCtrl; otherwise it goes to FloorPlanCtrl. In the first case it shares
                ' the "GJN" StockVarCtrl row with the NSCOGS debit, so the two add up there.
                ' Example: NSCOGS 100 and FPCOGS 200 at exrate 1 leave that row with Debit 300.
                If Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), gldiv)

                Else
                    'should be floorplan variable 

                    IEDiv = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & "")), gldiv)
                End If

                GLTrnSet.Seek("=", "GJN" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), IEDiv)

                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    NewTrnID = NewTrnID + 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        NewTrnID = NewTrnID + 1
                    Else
                        EditRec(GLTrnSet)
                        NewTrnID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = IEDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

                GLTrnSet.Fields("ID").Value = "GJN" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"

                GLTrnSet.Fields("Reference").Value = "Daily FPCOGS"
                ' This debit matches the floor plan stock credit above, so the pair nets to zero
                ' across the two accounts.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (FPCOGS * exrate)
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = NewTrnID

                UpdateRec(GLTrnSet)
                If Not DontPostGraph Then PostGraph(IEDiv, PbsSet.Fields("DueDate").Value, "Jnl", FPCOGS * exrate, -1)
                postList = AddGLPost(postList, IEDiv)


            End If


            ' Marks the source record as posted inside the same transaction as the ledger rows, so
            ' a failure anywhere rolls both back together. GLPosted takes PBSDateDT rather than
            ' the record's own date.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)

            sw.Stop()
            ' Cleared once the commit succeeds, so from there on the catch block no longer calls Rollback.
            DBEngine.CommitTrans(0)
            DBBeginTrans = False
            ' Balancing runs only when a transaction ID was given, and only after commit. If it
            ' throws, the catch block returns an error, but the committed rows stay written.
            If trnID > "" Then
                Dim CrosYear As Boolean = False
                ' CrosYear is True whenever the posting month or year differs from the due date's.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then CrosYear = True
                ' postList carries the codes gathered by AddGLPost over every line posted above.
                GLBalance(dbLocation, postList, CrosYear)
            End If
            Return "Success"
        Catch ex As Exception
            ' The failure is logged under the class and method name, and the message is also kept
            ' in errorMessage for the caller.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans Then DBEngine.Rollback()
            errorMessage = ex.Message
            ' The leading "!" lets callers tell an error text apart from "Success".
            Return "!" & errorMessage

        End Try


    End Function
End Class
