' Posts a customer order, quote or back order into the PBS and PBO Access databases through DAO,
' in one transaction, and then tidies up. UpdateCustomerOrderDAO opens the shared recordsets and
' copies header values from row 1 of pbsO into class fields. It refuses a posting whose dates
' differ or that repeats a batch, and then runs the posting steps inside BeginTrans. It advances
' LastPostingUID, commits, and removes CO headers that have no stock lines. updateLcnDAO spreads a
' quantity across ProdLcn locations, and InfoUpdateDAO draws the next pack slip number. Failures
' are logged, kept in errorMessage and shown through Status with a leading "!".
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop.Access.Dao
Partial Class UpdateCustomerOrder
    'Totals

    Private Sub UpdateCustomerOrderDAO()
        'This updates the Customer Order to PBS DB, Prodcsgn, scrtrans, prodcsgntrn ans stkup 
        Try
            ' DBBeginTrans starts at 0 so that the catch block skips Rollback until BeginTrans has
            ' run. OpenRecordsets must come before any of the field reads below, because it sets
            ' every recordset they use.
            DBBeginTrans = 0
            OpenRecordsets()

            ' A non-zero _PostingUID means a re-posting, which must pass checkUIDS first. The
            ' reason for a failure comes back through errorMessage.
            If _PostingUID > 0 Then
                If Not checkUIDS() Then Throw New Exception(errorMessage)
            End If

            ' Appending "" turns a Null field into an empty string, so Val gives 0 instead of
            ' failing.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

            CsgnFrom = Trim(getO(pbsO, 1, "CsgnFrom"))
            CsgnList = Trim(getO(pbsO, 1, "CsgnList"))
            PBSUser = Trim(getO(pbsO, 1, "UserID"))
            Recall = Trim(getO(pbsO, 1, "Recall"))
            Account = Val(getO(pbsO, 1, "Account"))
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))
            CustomerCode = Trim(getO(pbsO, 1, "CustCode"))


            RetrievedFromQuote = 0
            RetrievedFromOrder = 0
            ' The ID prefix records where the document came from: "QT" sets RetrievedFromQuote and
            ' "CO" sets RetrievedFromOrder. Both flags stay 0 for a blank ID, and InfoUpdateDAO
            ' reads them with QOType to decide how a recall is treated.
            If Trim(getO(pbsO, 1, "ID")) > "" Then
                If Mid(Trim(getO(pbsO, 1, "ID")), 1, 2) = "QT" Then
                    RetrievedFromQuote = 1
                End If
                If Mid(Trim(getO(pbsO, 1, "ID")), 1, 2) = "CO" Then
                    RetrievedFromOrder = 1
                End If
            End If


            PackSlipNo = Trim(getO(pbsO, 1, "PackSlipNo"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")

            PBSDateDT = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYN").Value & ""
            PBSUser = Trim(getO(pbsO, 1, "UserID"))
            GSTIncPrice = Pbsinfoset.Fields("GSTIncPrice").Value

            SubTotal = Val(getO(pbsO, 1, "SubTotal"))
            Freight = Val(getO(pbsO, 1, "Freight"))
            SalesTax = Val(getO(pbsO, 1, "SalesTax"))
            Total = Val(getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(getO(pbsO, 1, "FreightSalesTax"))
            StockOrder = Val(getO(pbsO, 1, "StockOrder"))
            QOType = Trim(getO(pbsO, 1, "QOType"))
            Note = Trim(getO(pbsO, 1, "Note"))

            OrderNo = Trim(getO(pbsO, 1, "OrderNo"))
            RefNote = Trim(getO(pbsO, 1, "RefNote"))
            OrderStatus = Trim(getO(pbsO, 1, "OrderStatus"))
            SalesMan = Trim(getO(pbsO, 1, "SalesMan"))

            DueDate = Trim(getO(pbsO, 1, "DueDate"))
            DueDateDT = Trim(getO(pbsO, 1, "DueDate"))

            '------------------------------------------------------------------------------------
            Dim MyPbsDate As Date
            Dim tm As Stopwatch
            ' Only a new posting compares dates. If the menu PbsDate in pbsO and the server Info
            ' date both parse and differ, the posting stops before anything is written.
            If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                MyPbsDate = CDate(getO(pbsO, 1, "PbsDate"))
                If PBSDateDT <> MyPbsDate Then
                    Throw New Exception("Server Date: " & PBSDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & MyPbsDate.ToString("dd/MMM/yyyy"))
                End If
            End If

            tm = New Stopwatch
            tm.Start()
            If _PostingUID = 0 Then
                Dim myStr As String
                Dim lastUpdate As Recordset

                ' This duplicate guard fetches the newest CO transaction, by highest UID, for the
                ' same customer and due date. The posting is refused when that row's BatchID
                ' equals the incoming one. The comparison is a string test, so a BatchID of "0" or
                ' blank skips the guard.
                myStr = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                myStr &= "and CustCode ='" & Replace(getO(pbsO, 1, "CustCode"), "'", "''") & "' and TrnType= 'CO' order By UID Desc"
                myStr = setDBOpenString(myStr, dbLocation)
                lastUpdate = Pbsdb.OpenRecordset(myStr)
                If lastUpdate.RecordCount > 0 Then
                    If Trim(lastUpdate.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                        If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(lastUpdate.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Customer Order has already processed so it was not updated again. If this continues to happen please advise Northwind Labs...")
                            End If
                        End If
                    End If
                End If
                lastUpdate.Close()
            End If
            tm.Stop()

            ' Everything from here to CommitTrans is one DAO transaction. Setting DBBeginTrans to
            ' -1 tells the catch block that a Rollback is needed.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            ' A "BO" transaction only creates back-order data. Other types run the info, stock,
            ' transaction and row-delete steps in that order. Each step returns False with
            ' errorMessage set, and throwing at that point rolls back every earlier step.
            If Trim(getO(pbsO, 1, "TransactionType")) = "BO" Then
                If Not CreateBODAO() Then Throw New Exception("Error-StkUpdate " & errorMessage)
            Else
                Status = "Updating Info..."
                If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & errorMessage)

                Status = "Updating Products..."
                Dim stk As New Stopwatch
                stk.Start()
                If Not StkUpdateDAO() Then Throw New Exception("Error-StkUpdate " & errorMessage)
                stk.Stop()

                Status = "Updating Transactions..."
                If Not PbsupdateDAO() Then Throw New Exception("Error-PBSUpdate " & errorMessage)

                If Not StkDeleteRowsDAO() Then Throw New Exception("Error-StkDeleteRows " & errorMessage)

            End If
            'Update Business Record....
            Status = "Finalising Update ..."
            ' BusInfo holds the posting counter, and it is edited inside the same transaction so
            ' the counter only moves when the posted rows commit.
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & errorMessage)

            ' A new posting takes the next number, so a LastPostingUID of 41 gives 42. A
            ' re-posting writes a higher UID back as LastPostingUID.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If

            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & errorMessage)

            DBEngine.CommitTrans(0)
            ' Resetting the flag after the commit stops a later failure during cleanup or closing
            ' from calling Rollback.
            DBBeginTrans = 0

            Try
                ' This removes StkTrans rows whose ID is 'XX' outside the transaction, and any
                ' error here is ignored.
                Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
            Catch ex As Exception

            End Try

            Dim t As Stopwatch
            Dim strSQL As String
            Dim rs As Recordset

            t = New Stopwatch
            t.Start()
            ' The query groups this customer's PbsTrans rows whose ID starts with CO (* is the
            ' Access wildcard) and counts their StkTrans rows. The LEFT join gives Lines = 0 for a
            ' header that has no lines.
            strSQL = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id where pbstrans.custcode = '" & Replace(CustomerCode, "'", "''") & "' and Pbstrans.ID like 'CO*' group by pbstrans.id"
            rs = Pbodb.OpenRecordset(strSQL)


            Try
                ' Headers with zero lines are found through the ID index and deleted. Errors are
                ' swallowed so that a cleanup failure does not report the committed posting as
                ' failed.
                PboSet.Index = "ID"
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Do While Not rs.EOF
                        If Val(rs.Fields("Lines").Value & "") = 0 Then
                            PboSet.Seek("=", Trim(rs.Fields("ID").Value & ""))
                            If Not PboSet.NoMatch Then
                                DeleteRec(PboSet)
                            End If
                        End If
                        rs.MoveNext()
                    Loop
                End If
            Catch ex As Exception

            End Try

            rs.Close()

            t.Stop()

            ' A close failure jumps to the catch block. DBBeginTrans is 0 by then, so there is no
            ' rollback, but Status still gets "!" and the message.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)
            Status = "Completed..."

        Catch ex As Exception
            ' _dxTransaction is added to the log entry. The second CloseRecordsets call below
            ' ignores its own result.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' DBBeginTrans holds -1 only between BeginTrans and the commit, and True converts
            ' to -1 here, so Rollback runs only for failures inside that span.
            If DBBeginTrans = True Then
                DBEngine.Rollback()
            End If
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Reserves qty of Part in Area, starting at lcn and then moving through the other locations in
    ''' ascending order. Free stock is InStkQty minus CustOrdQty. The result is comma-joined
    ''' "location:qty" pairs, and each pair is added to that location's CustOrdQty. Example: qty 10
    ''' with A free 4, B free 3 and C free 0 gives "A:4,B:3,A:3*". The unmet rest goes back on lcn,
    ''' marked with "*". Passing priorLocations skips the lookups and subtracts those pairs instead.
    ''' A blank lcn returns "", and an error returns "!" and the message.
    ''' </summary>
    Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single, Optional ByVal priorLocations As String = "") As String
        'returns a string containing remaining locations if overdrawn
        'on the assumption that the passed location 
        Dim strLocations As String
        Dim bal As Single
        Dim availQty As Single
        Dim CustOrders As String
        Dim mQty As Single
        Dim mLcn As String
        Dim rs As Recordset
        Dim lSign As Integer
        Dim strTest As String
        Dim rowNo As Integer
        Dim Desc As String

        mQty = qty
        availQty = 0
        bal = 0
        mLcn = ""
        strTest = ""
        Desc = ""
        lSign = 1
        strLocations = ""

        updateLcnDAO = ""

        Try
            If Trim(lcn) = "" Then
                updateLcnDAO = ""
                Exit Function
            End If

            ' Makes sure a ProdLcn row exists. Only when Area is blank, and neither the Area seek
            ' nor the Null-CsgnArea seek finds the row, is a new Part/lcn row added. A non-blank
            ' Area never creates a row.
            lcnSet.Seek("=", Part, Area, lcn)
            If lcnSet.NoMatch And Trim(Area) = "" Then
                lcnSet.Seek("=", Part, DBNull.Value, lcn)
                If lcnSet.NoMatch Then
                    AddNewRec(lcnSet)
                    lcnSet.Fields("Part").Value = Part
                    lcnSet.Fields("CsgnArea").Value = Area
                    lcnSet.Fields("Location").Value = lcn
                    UpdateRec(lcnSet)
                End If
            End If

            If priorLocations = "" Then

                If Area = "" Then
                    ' A blank Area also matches rows whose CsgnArea is Null, mirroring the
                    ' fallback seek above.
                    strTest &= "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and (CsgnArea = '" & Replace(Area, "'", "''") & "'  or isnull(CsgnArea)) and Location = '" & Replace(lcn, "'", "''") & "'"
                Else
                    strTest &= "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and CsgnArea = '" & Replace(Area, "'", "''") & "' and Location = '" & Replace(lcn, "'", "''") & "'"
                End If

                rs = Pbsdb.OpenRecordset(strTest)
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    'Get Available Qty in main Location
                    availQty = Val(rs.Fields("InStkQty").Value & "") - Val(rs.Fields("CustOrdQty").Value & "")
                    ' Only positive free stock is taken. When free stock is greater than the need,
                    ' only mQty is recorded. When it is equal or smaller, all of it is taken and
                    ' mQty drops by that much.
                    If availQty > 0 Then
                        If availQty > mQty Then
                            strLocations = fnComma(strLocations) & lcn & ":" & mQty
                            mQty = 0
                        Else
                            strLocations = fnComma(strLocations) & lcn & ":" & availQty
                            mQty -= availQty
                        End If
                    End If
                End If
                rs.Close()

                'if mQty > 0 then find first available location sort in location ascending order

                strTest = ""

                If Area = "" Then
                    ' The same filters as before, but excluding lcn and ordered by location, so
                    ' other locations are drawn on alphabetically.
                    strTest &= "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and (CsgnArea = '" & Replace(Area, "'", "''") & "'  or isnull(CsgnArea)) and Location <> '" & Replace(lcn, "'", "''") & "' order by location"
                Else
                    strTest &= "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and CsgnArea = '" & Replace(Area, "'", "''") & "' and Location <> '" & Replace(lcn, "'", "''") & "' order by location"
                End If

                rs = Pbsdb.OpenRecordset(strTest)
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    ' The loop ends at the last row or as soon as the quantity is covered.
                    Do While Not rs.EOF AndAlso mQty <> 0
                        availQty = Val(rs.Fields("InStkQty").Value & "") - Val(rs.Fields("CustOrdQty").Value & "")
                        If availQty > 0 Then
                            If availQty > mQty Then
                                strLocations = fnComma(strLocations) & Trim(rs.Fields("Location").Value & "") & ":" & mQty
                                mQty = 0
                            Else
                                strLocations = fnComma(strLocations) & Trim(rs.Fields("Location").Value & "") & ":" & availQty
                                mQty -= availQty
                            End If
                            If mQty = 0 Then Exit Do
                        End If
                        rs.MoveNext()
                    Loop
                    ' A "*" remainder is only recorded when other locations exist. If lcn is the
                    ' only row, any shortfall is left out of the string.
                    If mQty > 0 Then
                        strLocations = fnComma(strLocations) & lcn & ":" & mQty & "*"
                    End If
                End If
                rs.Close()
            Else
                strLocations = priorLocations
            End If

            'error if remainder "*" is at the end
            'so send back the Locations string that contains the unchanged section "*"
            'the function that calls this one will see the alert close it and then reassign the
            '"*" section back to this function which will then be able to complete the address matching

            If strLocations > "" Then
                'not yet all unallocated (could be split between 2 locations)
                Dim strArr() As String
                strArr = strLocations.Split(","c)
                Desc = ""
                mLcn = ""
                CustOrders = ""
                rowNo = 0
                lSign = 1
                'if we are adjusting the revdistribution rather than just doing an 
                'update then we want to subtract the orders from custOrder so set lsign
                If priorLocations > "" Then lSign = -1
                For rowNo = 0 To strArr.Length - 1
                    ' Entries without a colon are skipped. Val("3*") reads 3, so the remainder
                    ' entry is added to lcn's CustOrdQty like the other entries.
                    If strArr(rowNo).Split(":"c).Length >= 2 Then
                        mLcn = strArr(rowNo).Split(":"c)(0)
                        CustOrders = strArr(rowNo).Split(":"c)(1)
                        lcnSet.Seek("=", Part, Area, mLcn)
                        ' Uses the same Null-area fallback as the lookup. A location that still is
                        ' not found is skipped without error.
                        If lcnSet.NoMatch And Area = "" Then
                            lcnSet.Seek("=", Part, DBNull.Value, mLcn)
                        End If
                        If Not lcnSet.NoMatch Then
                            EditRec(lcnSet)
                            lcnSet.Fields("CustOrdQty").Value = Val(lcnSet.Fields("CustOrdQty").Value & "") + (Val(CustOrders) * lSign)
                            UpdateRec(lcnSet)
                        End If
                    End If
                Next
            End If

            Return strLocations

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return "!" & errorMessage
        End Try

    End Function

    ''' <summary>
    ''' Adds a comma only when the string already has non-blank content, so the first pair gets no
    ''' leading comma.
    ''' </summary>
    Private Function fnComma(ByVal strFld As String) As String
        If Len(Trim(strFld)) > 0 Then
            Return strFld & ","
        Else
            Return strFld
        End If

    End Function

    Private Sub OpenRecordsets()

        ' Both databases open with dbPwd. The indexes set below are the ones every Seek relies on;
        ' for example, lcnSet's "Part" index is sought with Part, area and location.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product") 'new version
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")

        COInvSet = Pbsdb.OpenRecordset("COInv")

        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")

        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        lcnSet = Pbsdb.OpenRecordset("ProdLcn")
        lcnSet.Index = "Part"

        CsgnAreaSet.Index = "Area"

        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        COInvSet.Index = "COPart"
        Prodset.Index = "Part"  'new version
        CsgnSet.Index = "Part"
        Custset.Index = "CustCode"

        ' Info, PBSInfo and BusInfo are read as single rows, so each is placed on its first
        ' record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()


    End Sub


    ''' <summary>
    ''' The first failing Close stops the remaining recordset closes, but both databases are still
    ''' closed, and returns False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        ' Recordsets are closed before the databases that own them.
        Try
            Infoset.Close()

            Pbsinfoset.Close()
            Businfoset.Close()
            Custset.Close()
            Prodset.Close()    'new version
            CsgnSet.Close()
            COInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close()
            CsgnAreaSet.Close()
            lcnSet.Close()

            Pbsdb.Close()
            Pbodb.Close()
            Return True

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs inside the caller's open transaction. For a recall that is not converting a document
    ''' (an order that did not come from a quote, or a quote that did not come from an order), it
    ''' only reads BatchNo of the first stkO line into recBatchNo and returns True without drawing a
    ''' number. Otherwise it draws the next pack slip number from series "Q" for quotes and "O" for
    ''' every other type.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean

        Try
            'Assumption is that you are in a transaction....
            Dim RecordID As Double

            Infoset.MoveFirst() 'only 1 record in here!!
            'Delete any changes that were by this user if the transaction is being RECALLED.
            If Trim(getO(pbsO, 1, "Recall")) > "" And ((QOType = "O" And RetrievedFromQuote = 0) Or (QOType = "Q" And RetrievedFromOrder = 0)) Then
                'This was a Customer Quote, Invoice or Order that was recalled so you must delete the Quote/Order/Invoice.
                If stkO.Length > 1 Then
                    ' stkO must have more than one entry before row 1 is read. Its uid is sought
                    ' through the StkTrans "UID" index.
                    RecordID = Val(getO(stkO, 1, "uid"))
                    If RecordID > 0 Then
                        StkOrderSet.Seek("=", RecordID)
                        If Not StkOrderSet.NoMatch Then
                            recBatchNo = Val(StkOrderSet.Fields("BatchNo").Value & "")
                        End If
                    End If
                End If
                Return True

            End If

            'Increment the NEXT NUMBER....
            If QOType <> "Q" Then
                PackSlipNo = NextNumberSeriesDAO("O", -1)
            Else
                PackSlipNo = NextNumberSeriesDAO("Q", -1)
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False

        End Try

    End Function

End Class
