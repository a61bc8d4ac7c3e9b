Imports System.Web.HttpContext
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Friend Class RennezaData12

    ''' <summary>
    ''' Handles only exact steps of 0.01 or 0.05 by adding half a step, scaling, and taking Int
    ''' (floor); any other RoundTo returns Temp unchanged.
    ''' </summary>
    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        Dim Result As Double
        Result = Temp
        ' Example: 2.344 becomes 2.349, times 100 is 234.9, Int gives 234, so the result is 2.34;
        ' 2.346 gives 235.1, then 235, so the result is 2.35.
        If RoundTo = 0.01 Then
            Result = Int((Temp + 0.005) * 100) / 100
        End If
        ' Example: 2.37 becomes 2.395, times 20 is 47.9, Int gives 47, so the result is 2.35; 2.38
        ' gives 48.1, then 48, so the result is 2.40.
        If RoundTo = 0.05 Then
            Result = Int((Temp + 0.025) * 20) / 20
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Runs SrchSQL against PBS.Mdb and returns a DataSet that holds one table named SrchTbl.
    ''' Success or failure is reported through DataSetName rather than by throwing, so callers must
    ''' check that name before using the table.
    ''' </summary>
    Friend Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String) As DataSet
        Dim DetLine As Int32
        Dim NoDetLines As Int32
        Dim NoRows As Int32
        Dim RowCnt As Int32
        Dim SDataSet As New DataSet
        Dim fldName As String
        Dim myRecords As DAO.Recordset
        Dim SPBSDataTable As DataTable
        Dim fld As DAO.Field
        Dim fldDataType As Integer
        Dim dbPwd As String
        Dim dbs As DAO.Database
        Dim myPBOdatabase As DAO.Database
        Dim rowNo As Integer
        Dim dsRow As DataRow
        Dim SPBSDataTable_DT As DataTable
        Dim successColumn As DataColumn
        Dim noteColumn As DataColumn
        Dim sqlColumn As DataColumn
        Dim recordsColumn As DataColumn

        Dim tmpCol As DataColumn
        Dim ErrMsg As String

        ' A new DBEngine is created on each call, so this method shares no DAO engine or
        ' connection with other calls.
        Dim dbe As DAO.DBEngine = New DAO.DBEngine()
        SPBSDataTable = New DataTable("ServerMessage")
        successColumn = New DataColumn("Success", GetType(Boolean))
        noteColumn = New DataColumn("Note", GetType(String))
        sqlColumn = New DataColumn("SQL", GetType(String))
        recordsColumn = New DataColumn("Records", GetType(Integer))

        dbPwd = "<DB_PASSWORD>"

        Try
            ' A "./" prefix is resolved against the application base folder, so "./data/shop"
            ' becomes BaseDirectory + "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory() + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is treated as dotted notation, where each "." becomes
            ' "\": "srv.pbs" becomes "srv\pbs", and a bare "pbs" first gains a leading backslash
            ' and becomes "\pbs".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For idx As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, idx, 1) = "." Then
                        Mid(DBLocation, idx, 1) = "\"
                    End If
                Next
            End If

            ' An empty location falls back to the fixed folder c:\pbsvb; both .Mdb files are
            ' expected directly inside the resolved folder.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' Both files are opened read-only (third argument True). The query runs on the handle
            ' opened on PBS.Mdb, while the PBO.Mdb handle is opened and closed without being
            ' queried.
            myPBOdatabase = dbe.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            dbs = dbe.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            myRecords = myPBOdatabase.OpenRecordset(SrchSQL)

            ' A DAO RecordCount only reflects the rows visited so far, so moving to the last row
            ' makes the count complete before it sizes GetRows; MoveFirst then rewinds so GetRows
            ' starts at row one.
            If myRecords.RecordCount > 0 Then
                myRecords.MoveLast()
                myRecords.MoveFirst()

            End If
            ' This name, which carries the row count, is temporary; the DataSet is renamed
            ' "Success" or "!…" before it is returned.
            SDataSet = New DataSet("dsPBS" & myRecords.RecordCount.ToString)

            SPBSDataTable_DT = New DataTable(SrchTbl)

            ' Each DAO field becomes a column of the same name. Dates map to DateTime; Long,
            ' Currency, Single and Double map to Double; Boolean maps to Boolean; every other DAO
            ' type stays String.
            For Each fld In myRecords.Fields
                fldDataType = fld.Type
                fldName = fld.Name

                tmpCol = New DataColumn(fldName)
                tmpCol.DataType = Type.GetType("System.String")

                If myRecords.Fields(fldName).Type = DAO.DataTypeEnum.dbDate Then
                    tmpCol.DataType = Type.GetType("System.DateTime")
                ElseIf myRecords.Fields(fldName).Type = DAO.DataTypeEnum.dbLong Or myRecords.Fields(fldName).Type = DAO.DataTypeEnum.dbCurrency Or myRecords.Fields(fldName).Type = DAO.DataTypeEnum.dbSingle Or myRecords.Fields(fldName).Type = DAO.DataTypeEnum.dbDouble Then
                    tmpCol.DataType = Type.GetType("System.Double")
                ElseIf myRecords.Fields(fldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    tmpCol.DataType = Type.GetType("System.Boolean")
                End If

                tmpCol.ColumnName = fldName
                SPBSDataTable_DT.Columns.Add(tmpCol)
            Next

            SDataSet.Tables.Add(SPBSDataTable_DT) '* Add header to dt

            '* Populate DataTable
            '#######################################################################
            Dim myArray = New Object
            NoDetLines = myRecords.RecordCount
            NoRows = myRecords.Fields.Count

            DetLine = 0
            If NoDetLines > 0 Then
                ' GetRows returns a two-dimensional array indexed as (field, row), so the inner
                ' loop walks fields for one record; columns were added in field order, so index
                ' rowNo matches column rowNo.
                myArray = myRecords.GetRows(NoDetLines)
                For RowCnt = 0 To NoDetLines - 1
                    dsRow = SPBSDataTable_DT.NewRow
                    For rowNo = 0 To NoRows - 1
                        dsRow(rowNo) = myArray(rowNo, RowCnt)
                    Next
                    SPBSDataTable_DT.Rows.Add(dsRow)
                Next

            End If
            '#######################################################################
            myRecords.Close()
            myPBOdatabase.Close()
            dbs.Close()

            ' Callers detect success by this exact name; the table keeps the name SrchTbl.
            SDataSet.DataSetName = "Success"
            Return SDataSet
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, _
                            ex.Message)
            RennezaData.CloseQuietly(myRecords, myPBOdatabase, dbs)
            ErrMsg = ex.Message
            ' The error text is cut to its first 100 characters after the "!" marker. If the
            ' failure happens before the DataSet is rebuilt, the returned DataSet is the empty one
            ' created at the start.
            SDataSet.DataSetName = "!" + Mid(ErrMsg, 1, 100)
            Return SDataSet
        End Try
    End Function

    ''' <summary>
    ''' Decodes dx into part-list lines and inserts or updates each one in the PartList table of
    ''' PBS.Mdb, all in one transaction. Returns the PartListNo used as text, or "!" plus the error
    ''' message after rolling back.
    ''' </summary>
    Friend Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String

        Dim dbe As DAO.DBEngine = New DAO.DBEngine()

        Dim isTransactStarted As Boolean
        Dim idx As Integer
        Dim ref As String
        Dim lne As Integer
        Dim brand As String
        Dim part As String
        Dim desc As String
        Dim DstrCtrList As String()
        Dim inputStr As String()
        Dim idx2 As Integer
        Dim supp As String
        Dim Qty As Single
        Dim price As Double
        Dim barcode As String
        Dim nett As Double
        Dim cost As Double
        Dim computerName As String

        Dim rsInfo As DAO.Recordset
        Dim rsBusInfo As DAO.Recordset
        Dim rsPartList As DAO.Recordset

        Dim dbs As DAO.Database
        Dim myPBOdatabase As DAO.Database
        Dim Dt As Object
        isTransactStarted = False

        Try

            ' Uses the same dotted-path conversion as GetPBSData, but a "./" prefix gets no
            ' special handling here.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For idx = 1 To Len(DBLocation)
                    If Mid(DBLocation, idx, 1) = "." Then
                        Mid(DBLocation, idx, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            ' Both files are opened writable (third argument False) because records are edited and
            ' added.
            dbs = dbe.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            myPBOdatabase = dbe.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            rsInfo = dbs.OpenRecordset("Info")
            rsBusInfo = dbs.OpenRecordset("BusInfo")
            rsPartList = dbs.OpenRecordset("PartList")
            ' Selecting the PRefLine index is required before Seek; the Seek below supplies
            ' PartListNo, Reference and Lne as its key values in that order.
            rsPartList.Index = "PRefLine"
            ' The transaction is started before any edit so that the BusInfo counter and all
            ' PartList writes commit or roll back together; the flag tells the Catch block whether
            ' a rollback is needed.
            dbe.BeginTrans()
            isTransactStarted = True
            rsInfo.MoveFirst()
            ' Every written line is stamped with the date part of Pbsdate from the first Info
            ' record, not the machine clock.
            Dt = CDate(rsInfo.Fields("Pbsdate").Value).Date
            Dim sDivider, sLide, sPipe As String

            sDivider = CStr(Chr(149))
            sLide = CStr(Chr(151))
            sPipe = CStr(Chr(155))


            ' The two-character escapes are swapped for single delimiter characters so that
            ' String.Split can use one character; this is the same substitution
            ' CreateDataTableFromDX uses.
            dx = dx.Replace("~~", sDivider)
            dx = dx.Replace("~_", sLide)
            dx = dx.Replace("~|", sPipe)

            ' Element 0 is treated as a header and skipped, because the loop below starts at index
            ' 1.
            inputStr = dx.Split(CStr(sPipe))

            Dim newTransId As Single = 0
            'Generate PartListNo
            For idx = 1 To inputStr.GetUpperBound(0)
                DstrCtrList = inputStr(idx).Split(CStr(sLide))

                'Check new transaction
                If Val(DstrCtrList(0)) = 0 And newTransId = 0 Then

                    ' A new PartListNo is allocated only once per call, when a row carries 0 and
                    ' no number is held yet. The BusInfo counter is incremented and saved inside
                    ' the open transaction.
                    If EditRec(rsBusInfo) = False Then
                        Throw New Exception("Error-Edit " + rsBusInfo.Name + "-" + errorMessage)
                    End If
                    ' Example: a stored PartListNo of 41 gives 42; an empty stored value gives
                    ' Val("") = 0, so the first number allocated is 1.
                    newTransId = Val(rsBusInfo.Fields("PartListNo").Value & "") + 1
                    rsBusInfo.Fields("PartListNo").Value = newTransId
                    If UpdateRec(rsBusInfo) = False Then
                        Throw New Exception("Error-Update " + rsBusInfo.Name + "-" + errorMessage)
                    End If

                End If

                ' A row that carries its own positive number replaces the number in use, so rows
                ' later in the input that carry 0 reuse that number rather than allocating
                ' another.
                If Val(DstrCtrList(0)) > 0 Then
                    newTransId = Val(DstrCtrList(0))
                End If
                ' The row layout is fixed by position: 0 number, 1 reference, 2 line, 3 part, 4
                ' description, 5 brand, 6 supplier, 7 qty, 8 price, 9 nett, 10 barcode, 11 cost,
                ' 12 computer name. A row with fewer than 13 fields throws, which triggers the
                ' rollback.
                ref = DstrCtrList(1)
                lne = CInt(Val(DstrCtrList(2)))
                part = DstrCtrList(3)
                desc = DstrCtrList(4)
                brand = DstrCtrList(5)
                supp = DstrCtrList(6)
                Qty = CSng(Val(DstrCtrList(7)))
                price = Val(DstrCtrList(8))
                nett = Val(DstrCtrList(9))
                barcode = Trim(DstrCtrList(10))
                cost = Val(DstrCtrList(11))
                computerName = DstrCtrList(12)

                idx2 = inputStr.GetUpperBound(0)

                ' Seek looks for an exact match on (PartListNo, Reference, Lne). A match is edited
                ' in place and a miss adds a new record, so sending the same line twice updates it
                ' rather than duplicating it.
                rsPartList.Seek("=", newTransId, ref, lne)
                If Not rsPartList.NoMatch Then
                    If EditRec(rsPartList) = False Then
                        Throw New Exception("Error-EditRec " + rsPartList.Name + "-" + errorMessage)
                    End If
                Else
                    If AddNewRec(rsPartList) = False Then
                        Throw New Exception("Error-EditRec" + rsPartList.Name + "-" + errorMessage)
                    End If
                End If

                ' All fields, including the key fields, are written in both the edit case and the
                ' add case.
                rsPartList.Fields("PartListNo").Value = newTransId
                rsPartList.Fields("Reference").Value = ref
                rsPartList.Fields("Lne").Value = lne
                rsPartList.Fields("Part").Value = part
                rsPartList.Fields("Description").Value = desc
                rsPartList.Fields("Brand").Value = brand
                rsPartList.Fields("Supplier").Value = supp
                rsPartList.Fields("Qty").Value = Qty
                rsPartList.Fields("Price").Value = price
                rsPartList.Fields("Nett").Value = nett
                rsPartList.Fields("BarCode").Value = barcode
                rsPartList.Fields("Cost").Value = cost
                rsPartList.Fields("Date").Value = Dt
                rsPartList.Fields("ComputerName").Value = computerName

                If UpdateRec(rsPartList) = False Then
                    Throw New Exception("Error-Update " + rsPartList.Name + "-" + errorMessage)

                End If

            Next

            ' The commit happens only after every row has been written; any exception before this
            ' point rolls back all rows together with the counter change.
            dbe.CommitTrans()


            rsBusInfo.Close()
            rsInfo.Close()
            rsPartList.Close()
            dbs.Close()
            myPBOdatabase.Close()

            ' Str puts a leading space before a positive number, which Trim removes; if the input
            ' has only a header row, the result is "0".
            UpdatePartList = Trim(Trim(Str(newTransId)))

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, _
                            ex.Message)
            ' A rollback is needed only once BeginTrans has run; a failure while opening the files
            ' leaves nothing to undo.
            If isTransactStarted = True Then
                dbe.Rollback()
            End If
            RennezaData.CloseQuietly(rsBusInfo, rsInfo, rsPartList, dbs, myPBOdatabase)
            UpdatePartList = "!" + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Retries Update after a failure: tries 0 to 3 each pause through Delay, and the fifth failure
    ''' stores the exception text in errorMessage and returns False. That gives five attempts in
    ''' all.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset) As Object
        Dim tryCounter As Integer = 0
        errorMessage = ""

        While True
            Try
                ' A regular update with force set to False.
                tbl.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                Return True
            Catch ex As Exception

                If tryCounter > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If

            End Try
            tryCounter = tryCounter + 1
        End While
    End Function

    ''' <summary>
    ''' Starts a new record in the recordset's copy buffer, retrying up to five times with Delay
    ''' between failures; on final failure the message is left in errorMessage. The caller must
    ''' still call UpdateRec to save the record.
    ''' </summary>
    Private Function AddNewRec(ByVal tbl As DAO.Recordset) As Object
        Dim tryCounter As Integer = 0
        errorMessage = ""

        While True
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception

                If tryCounter > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If

            End Try
            tryCounter = tryCounter + 1
        End While
    End Function

    ''' <summary>
    ''' Puts the current record into edit mode with the same five-attempt retry; the caller must be
    ''' positioned on a record and must call UpdateRec afterward.
    ''' </summary>
    Private Function EditRec(ByVal tbl As DAO.Recordset) As Object
        Dim tryCounter As Integer = 0
        errorMessage = ""

        While True
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception

                If tryCounter > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If

            End Try
            tryCounter = tryCounter + 1
        End While
    End Function

    ''' <summary>
    ''' Deletes the current record with the same five-attempt retry and errorMessage reporting as
    ''' the other helpers.
    ''' </summary>
    Private Function DeleteRec(ByVal tbl As DAO.Recordset) As Object
        Dim tryCounter As Integer = 0
        errorMessage = ""

        While True
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception

                If tryCounter > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If

            End Try
            tryCounter = tryCounter + 1
        End While
    End Function

    ''' <summary>
    ''' Pauses between retries: it first calls wait(1), then loops on a comparison of the current
    ''' time of day.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim Seconds As Int32
        Seconds = Now.TimeOfDay.TotalSeconds
        While Seconds = Now.TimeOfDay.TotalSeconds
        End While
    End Sub
    ''' <summary>
    ''' The loop runs from 0 to seconds*10 inclusive, so wait(1) sleeps 11 times for 100 ms each,
    ''' about 1.1 seconds.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Dim i As Integer
        For i = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Builds a Pbstrans table schema in which money totals and UID are Double and every other
    ''' column is String. The table has exactly one row, which is filled with defaults.
    ''' </summary>
    Private Function CreatePbstransDT_CO() As DataTable
        Dim PbstransDT As DataTable = New DataTable("Pbstrans")
        Dim PbstransDR As DataRow
        Dim column As DataColumn
        Dim sValueType, dValueType As Type
        sValueType = System.Type.GetType("System.String")
        dValueType = System.Type.GetType("System.Double")
        ' Create new DataColumn, set DataType, ColumnName and add to DataTable.
        'Type numeric = System.Double
        'Type alpha = System.String
        PbstransDT.Columns.Add("UID", dValueType)
        PbstransDT.Columns.Add("TransactionType", sValueType)
        PbstransDT.Columns.Add("ID", sValueType)
        PbstransDT.Columns.Add("CustCode", sValueType)
        PbstransDT.Columns.Add("Billto", sValueType)
        PbstransDT.Columns.Add("Name", sValueType)
        PbstransDT.Columns.Add("Address1", sValueType)
        PbstransDT.Columns.Add("Address2", sValueType)
        PbstransDT.Columns.Add("Address3", sValueType)
        PbstransDT.Columns.Add("DelNme", sValueType)
        PbstransDT.Columns.Add("DelAd1", sValueType)
        PbstransDT.Columns.Add("DelAd2", sValueType)
        PbstransDT.Columns.Add("DelAd3", sValueType)
        PbstransDT.Columns.Add("Orderno", sValueType)
        PbstransDT.Columns.Add("RefNote", sValueType)
        PbstransDT.Columns.Add("OrderStatus", sValueType)
        PbstransDT.Columns.Add("Salesman", sValueType)
        PbstransDT.Columns.Add("DueDate", sValueType)
        PbstransDT.Columns.Add("Courier", sValueType)
        PbstransDT.Columns.Add("ConNote", sValueType)
        PbstransDT.Columns.Add("Cartons", sValueType)
        PbstransDT.Columns.Add("PackedBy", sValueType)
        PbstransDT.Columns.Add("Weight", sValueType)
        PbstransDT.Columns.Add("Labels", sValueType)
        PbstransDT.Columns.Add("SubTotal", dValueType)
        PbstransDT.Columns.Add("Freight", dValueType)
        PbstransDT.Columns.Add("Labour", dValueType)
        PbstransDT.Columns.Add("SalesTax", dValueType)
        PbstransDT.Columns.Add("Total", dValueType)
        PbstransDT.Columns.Add("Note", sValueType)
        PbstransDT.Columns.Add("Recall", sValueType)
        PbstransDT.Columns.Add("PackSlipNo", sValueType)
        PbstransDT.Columns.Add("Account", sValueType)
        PbstransDT.Columns.Add("Backorders", sValueType)
        PbstransDT.Columns.Add("UserID", sValueType)
        PbstransDT.Columns.Add("CsgnFrom", sValueType)
        PbstransDT.Columns.Add("CsgnList", sValueType)
        PbstransDT.Columns.Add("RetrievedFromQuote", sValueType)
        PbstransDT.Columns.Add("StockOrder", sValueType)
        PbstransDT.Columns.Add("DeletedRows", sValueType)
        PbstransDT.Columns.Add("QOType", sValueType)
        PbstransDT.Columns.Add("BatchID", sValueType)
        PbstransDT.Columns.Add("PbsDate", sValueType) 'CX
        PbstransDT.Columns.Add("Reference", sValueType) 'CX
        PbstransDT.Columns.Add("Note2", sValueType) 'CX
        PbstransDT.Columns.Add("Note3", sValueType) 'CX

        'add default values
        PbstransDR = PbstransDT.NewRow
        PbstransDT.Rows.Add(PbstransDR)

        ' The single row's String columns are set to "" and its Double columns to 0, so readers
        ' never find DBNull in that row.
        For Each column In PbstransDT.Columns
            If column.DataType Is System.Type.GetType("System.String") Then
                PbstransDT.Rows.Item(0).Item(column.ColumnName) = ""
            End If
            If column.DataType Is System.Type.GetType("System.Double") Then
                PbstransDT.Rows.Item(0).Item(column.ColumnName) = 0
            End If
        Next
        Return PbstransDT
    End Function

    ''' <summary>
    ''' Builds only the Stktrans column schema. Unlike the Pbstrans builder, it adds no rows.
    ''' </summary>
    Private Function CreateStktransDT() As DataTable
        Dim StktransDT As DataTable = New DataTable("Stktrans")
        Dim sValueType, dValueType As Type
        sValueType = System.Type.GetType("System.String")
        dValueType = System.Type.GetType("System.Double")

        'Type numeric = System.Double
        'Type alpha = System.String
        StktransDT.Columns.Add("UID", dValueType)
        StktransDT.Columns.Add("ApplyUID", dValueType)
        StktransDT.Columns.Add("Lne", dValueType) 'New column
        StktransDT.Columns.Add("Part", sValueType)
        StktransDT.Columns.Add("Desc", sValueType)
        StktransDT.Columns.Add("Taxcode", sValueType)
        StktransDT.Columns.Add("Ord", dValueType)
        StktransDT.Columns.Add("Supp", dValueType)
        StktransDT.Columns.Add("BOrd", dValueType)
        StktransDT.Columns.Add("RefPrice", dValueType)
        StktransDT.Columns.Add("Disc", sValueType)
        StktransDT.Columns.Add("Price", dValueType)
        StktransDT.Columns.Add("Nett", dValueType)
        StktransDT.Columns.Add("UnitCost", sValueType)
        StktransDT.Columns.Add("SerialNo", sValueType)
        StktransDT.Columns.Add("CustomerPart", sValueType) 'Max47
        StktransDT.Columns.Add("IDLine", sValueType)

        Return StktransDT
    End Function

    ''' <summary>
    ''' Encodes a DataTable as text. Row 0 holds a count followed by the column names; each
    ''' following row holds a 1-based row number followed by the values in column order. Fields are
    ''' joined with "~_" and rows with "~|".
    ''' </summary>
    Public Function CreateDXFromDataTable(ByVal dt As DataTable, Optional ByVal rowDataCount As Double = 0) As String
        'Returns DX format of the data in the data table.
        'DX = sets of rows of fieldData delimited by "~_"
        '"00000001~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB|00000002~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB
        ' 00000001~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB"

        Dim rtnDX As String
        Dim JoinedStrings As String
        Dim rowCount As Integer
        Dim colCount As Integer
        Dim rowData As String()
        Dim fieldData As String()
        Dim rowNo As Integer
        Dim colNo As Integer

        Try
            ' ReDim takes an upper bound, so these arrays have one slot more than the rows and
            ' columns: fieldData needs a slot for the header row and rowData needs a slot for the
            ' leading number.
            ReDim fieldData(dt.Rows.Count) 'rows
            ReDim rowData(dt.Columns.Count)

            rowNo = 0
            colNo = 0
            rowCount = dt.Rows.Count
            colCount = dt.Columns.Count

            'First ROW (column names)
            If rowDataCount = 0 Then
                ' The header count defaults to the table's own row count; a nonzero rowDataCount,
                ' for example a total beyond this page of rows, is written instead.
                rowData(0) = Trim(Str(dt.Rows.Count))
            Else
                rowData(0) = rowDataCount
            End If
            For colNo = 0 To colCount - 1
                rowData(colNo + 1) = dt.Columns(colNo).ColumnName()
            Next

            fieldData(rowNo) = String.Join("~_", rowData)

            For rowNo = 0 To rowCount - 1
                rowData(0) = Trim(Str(rowNo + 1))
                For colNo = 0 To colCount - 1
                    ' A DBNull value becomes "" through the & operator, and each "~" becomes "-"
                    ' so that a value can never form one of the delimiter escapes.
                    rowData(colNo + 1) = (dt.Rows.Item(rowNo).Item(colNo) & "").Replace("~", "-")
                Next
                fieldData(rowNo + 1) = String.Join("~_", rowData)
            Next

            ' Example: columns A and B with one row (x, "y~z") produce "1~_A~_B~|1~_x~_y-z".
            JoinedStrings = String.Join("~|", fieldData)
            rtnDX = JoinedStrings

            Return rtnDX

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, _
                            ex.Message)
            errorMessage = ex.Message
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Decodes the text format into a table named "dt" whose columns are all String. Header entries
    ''' after position 0 become column names, and position 0 of each data row is ignored.
    ''' </summary>
    Public Function CreateDataTableFromDX(ByVal dx As String) As DataTable
        '"00000001~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB|00000002~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB
        ' 00000001~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB~_01MCA-12BLB"
        Dim DstrRowList As String()
        Dim idx As Integer
        Dim idx2 As Integer
        Dim DstrCtrList As String()
        Dim DstrFldList As String()
        Dim dt As DataTable = New DataTable("dt")
        Dim dr As DataRow
        Dim incrColCount As Integer = 0
        Dim sDivider, sLide, sPipe As String

        sDivider = CStr(Chr(149)) '= ~~ Divider (middle dot)
        sLide = CStr(Chr(151)) '= ~_ Column delimiter
        sPipe = CStr(Chr(155)) '= ~|  Row delimiter

        ' Each "~~" becomes a divider character that is not split on, so it stays inside field
        ' values; the other two escapes become the column and row separators.
        dx = dx.Replace("~~", sDivider)
        dx = dx.Replace("~_", sLide)
        dx = dx.Replace("~|", sPipe)

        DstrRowList = dx.Split(CStr(sPipe))

        DstrCtrList = DstrRowList(0).Split(CStr(sLide))

        'create DataTable Columns
        incrColCount = 0
        ' Empty header names are skipped. Because column creation runs before the Try, a duplicate
        ' header name throws to the caller instead of being reported through the table name.
        For idx = 1 To DstrCtrList.Length - 1
            If DstrCtrList(idx) > "" Then
                dt.Columns.Add(DstrCtrList(idx), Type.GetType("System.String"))
                incrColCount = incrColCount + 1
            End If
        Next

        Try
            'create DataTable Rows
            For idx2 = 1 To DstrRowList.Length - 1
                DstrFldList = DstrRowList(idx2).Split(CStr(sLide))
                dr = dt.NewRow
                For idx = 1 To DstrFldList.Length - 1
                    If DstrCtrList(idx) > "" Then
                        ' Values are matched to columns by header name at the same position and
                        ' trimmed; missing trailing fields leave DBNull in those columns.
                        dr(DstrCtrList(idx)) = Trim(DstrFldList(idx) & "")
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            Return dt

        Catch ex As Exception
            errorMessage = ex.Message
            ' Rows added before the failure remain in the table; callers detect the failure by the
            ' leading "!" in TableName, which holds at most 100 characters of the message.
            dt.TableName = "!" + Mid(errorMessage, 1, 100)
            Return dt
        End Try
    End Function

    ''' <summary>
    ''' Appends one timestamped line, holding the caller and the message, to POLError.log in the
    ''' application base folder. A failed open or write is retried up to 20 times with 50 ms sleeps,
    ''' and then the line is dropped.
    ''' </summary>
    Friend Function LogError(ByVal callerFunction As String, ByVal errMsg As String) As Object
        Dim tryCounter As Integer
        tryCounter = 0
        While True
            tryCounter = tryCounter + 1
            If tryCounter > 20 Then
                Exit While
            End If
            Try
                ' Append mode creates the file when it is absent, and FileShare.Read lets readers
                ' open the log while it is being written.
                Using fs As System.IO.FileStream = New System.IO.FileStream(AppDomain.CurrentDomain.BaseDirectory + "POLError.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                    Dim sw As System.IO.StreamWriter
                    sw = New System.IO.StreamWriter(CType(fs, System.IO.Stream))
                    sw.WriteLine(Now.ToString("dd/MMM/yyyy:HH:mm:ss") + " : " + callerFunction + " : " + errMsg)
                    sw.Flush()
                    sw.Close()
                    Exit While
                End Using
            Catch ex As Exception
                System.Threading.Thread.Sleep(50)
            End Try

        End While
        ' The result is True whether or not the line was written.
        Return True
    End Function
    ''' <summary>
    ''' Appends dxData as one line to PBSPost.LOG inside DBLocation, using the same 20-attempt, 50
    ''' ms retry as LogError, and returns True in every case.
    ''' </summary>
    Private Function updatePBSPostLog(ByVal DBLocation As String, ByVal dxData As String) As Boolean
        Dim tryCounter As Integer
        tryCounter = 0
        While True
            tryCounter = tryCounter + 1
            If tryCounter > 20 Then
                Exit While
            End If
            Try
                ' The folder and file name are joined with "/", and DBLocation is used as given,
                ' without the dotted-path conversion or the c:\pbsvb fallback used elsewhere.
                Using fs As System.IO.FileStream = New System.IO.FileStream(DBLocation + "/PBSPost.LOG", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                    Dim sw As System.IO.StreamWriter
                    sw = New System.IO.StreamWriter(CType(fs, System.IO.Stream))
                    sw.WriteLine(dxData)
                    sw.Flush()
                    sw.Close()
                    Exit While
                End Using
            Catch ex As Exception
                System.Threading.Thread.Sleep(50)
            End Try

        End While
        Return True
    End Function
End Class
