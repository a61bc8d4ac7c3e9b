' Holds shared helpers of JalneRio that read a DAO Access database and turn its data into results.
' Stock lookup, date parsing, rounding and recordset-to-DataTable copying serve the other members
' of the class. NextNumberSeriesDAO opens PBS.Mdb in a folder derived from a location string and
' builds the next document number from a prefix and a counter, taken from a warehouse area or from
' global settings. The two Generate methods check the lock status, turn the caller's "~~", "~_"
' and "~|" markers into internal separators, and pass the split records to a generator chosen by
' GenerateType.
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports Microsoft.Office.Interop.Access
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Utilities
Imports System.Globalization


Partial Public Class JalneRio


    ''' <summary>
    ''' No return type is declared, so the Single result comes back as Object. CsgnSet must already
    ''' have an index whose key is part plus warehouse, because Seek is given both values. ProdSet
    ''' must be positioned on the part's product record, since only its current row is read.
    ''' </summary>
    Friend Function calcLocalQty(ByVal Part As String, ByVal ProdSet As DAO.Recordset, _
                          ByVal Infoset As DAO.Recordset, _
                          ByVal CsgnSet As DAO.Recordset)
        Dim sglLocalStock As Single = 0
        Dim strLocalWH As String
        strLocalWH = Trim(Infoset.Fields("CsgnWH").Value & "")
        ' When consignment is switched off, any configured warehouse is ignored and the product's
        ' own stock is used.
        If Infoset.Fields("CsgnYN").Value = False Then strLocalWH = ""

        ' A non-empty warehouse means stock is taken from that warehouse's consignment row. An
        ' empty one means the product-level InStkQty is used.
        If strLocalWH > "" Then
            CsgnSet.Seek("=", Part, strLocalWH)

            If CsgnSet.NoMatch = False Then
                ' Val reads the leading number and gives 0 for a null or empty field, so "12.5"
                ' gives 12.5 and "" gives 0.
                sglLocalStock = Val(CsgnSet.Fields("InstkQty").Value & "")
            Else
                sglLocalStock = 0
            End If

        Else
            sglLocalStock = Val(ProdSet.Fields("InStkQty").Value & "")
        End If
        Return sglLocalStock

    End Function
    ''' <summary>
    ''' Trims the value and turns an empty result into a single space, so a blank field is never
    ''' written as zero length. For example, "  AB " becomes "AB" and "" becomes " ".
    ''' </summary>
    Private Function fnPad(ByVal fld As String) As String
        If IsDBNull(fld) Then fld = ""
        fnPad = Trim(fld)
        If fnPad = "" Then fnPad = " "
    End Function
    ''' <summary>
    ''' Only RoundTo values of 0.01, 0.05 and 0.9 change the value; any other RoundTo returns Temp
    ''' unchanged.
    ''' </summary>
    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        Dim TInt As Double
        Rounding = Temp
        ' Adds half a cent and truncates with Int. For example, 2.346 becomes 2.351, times 100 is
        ' 235.1, Int gives 235, and the result is 2.35.
        If RoundTo = 0.01 Then Rounding = Int((Temp + 0.005) * 100) / 100
        ' Rounds to the nearest 0.05 by scaling by 20. For example, 2.33 gives 2.355 × 20 = 47.1,
        ' Int gives 47, and 47 / 20 = 2.35. 2.32 gives 46.9, so 46 / 20 = 2.3.
        If RoundTo = 0.05 Then Rounding = Int((Temp + 0.025) * 20) / 20
        ' Raises the cents part to at least .90 and keeps the whole part. For example, 12.45 has
        ' cents 45, which is lifted to 90, giving 12.9. 12.95 keeps 95 and stays 12.95.
        If RoundTo = 0.9 Then
            TInt = Int(Temp)
            Dim TSng As Integer
            ' Assigning the Double to an Integer rounds it. This absorbs float error such as
            ' 44.99999 becoming 45.
            TSng = (Temp - Int(Temp)) * 100
            If TSng < 90 Then TSng = 90
            Rounding = TInt + (TSng / 100)
        End If
    End Function

    ''' <summary>
    ''' The input must be exactly two-digit day, two-digit month and four-digit year, separated by
    ''' slashes. An empty or unparseable value, including a day or month without a leading zero,
    ''' gives today's date at midnight instead of an error.
    ''' </summary>
    Friend Shared Function ConvertFromDMY(ByVal [date] As String) As Date
        'Avoiding Dateformat issue during conversion date was carshing here.
        'Caller - getFileData , saveQuotationData
        If ([date] & "") = "" Then Return Date.Now.Date
        Dim dateinDMY As Date
        Try
            Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
            dateinDMY = Date.ParseExact([date], "dd/MM/yyyy", ci)
        Catch ex As Exception
            dateinDMY = Date.Now.Date
        End Try
        Return dateinDMY
    End Function

    ''' <summary>
    ''' Builds one column per recordset field, in field order, then copies every record into a row
    ''' by position. Field types not mapped below stay String columns.
    ''' </summary>
    Friend Function CreateDataTableFromRecordset(ByVal rs As DAO.Recordset, ByVal tblName As String) As DataTable
        Dim DT As New DataTable(tblName)
        Dim DR As DataRow
        Dim fldName As String
        Dim fldtype As Integer

        Dim stpr As New Stopwatch()
        stpr.Start()

        '################################ Creating Datatable Columns -  With dynamically Build Column and Column Type ##############################################

        For Each fld In rs.Fields
            With fld
                fldtype = .Type
                fldName = .Name
                Dim dc As System.Data.DataColumn
                dc = New System.Data.DataColumn(fldName)
                dc.DataType = System.Type.GetType("System.String")
                If fldtype = 10 Then                        'dbText
                    dc.DataType = System.Type.GetType("System.String")
                ElseIf fldtype = 8 Then                   'dbDate
                    dc.DataType = System.Type.GetType("System.DateTime")
                ElseIf fldtype = 4 Or fldtype = 5 Or fldtype = 6 Or fldtype = 7 Then     'dbLong, dbCurrency, dbSingle, dbDouble
                    ' Long, currency, single and double fields all become Double columns, so
                    ' whole-number fields are also held as Double.
                    dc.DataType = System.Type.GetType("System.Double")
                ElseIf fldtype = 1 Then                     'dbBoolean
                    dc.DataType = System.Type.GetType("System.Boolean")
                End If

                dc.ColumnName = fldName
                DT.Columns.Add(dc)

            End With
        Next


        '################################ Creating rows in Datatable   ##############################################

        With rs
            If .RecordCount > 0 Then
                ' With DAO, RecordCount may only count the records visited so far. Moving to the
                ' last record makes it the full count before GetRows asks for that many rows.
                .MoveLast()
                .MoveFirst()
                Dim temp = New [Object]()
                Dim fldacc As Integer
                Dim rowacc As Integer
                Dim totalfld As Integer
                Dim totalrow As Integer
                totalrow = .RecordCount
                totalfld = .Fields.Count
                If totalrow > 0 Then
                    .MoveFirst()
                    ' GetRows returns a two-dimensional array indexed as (field, row). This is why
                    ' the inner loop reads temp(fldacc, rowacc).
                    temp = .GetRows(totalrow)
                    For rowacc = 0 To totalrow - 1 Step 1
                        DR = DT.NewRow()
                        For fldacc = 0 To totalfld - 1 Step 1
                            ' Columns were added in the same order as rs.Fields, so field index
                            ' fldacc lines up with column index fldacc.
                            DR(fldacc) = temp(fldacc, rowacc)
                        Next
                        DT.Rows.Add(DR)
                    Next
                End If
            End If
        End With


        stpr.Stop()

        Return DT

    End Function


    ''' <summary>
    ''' QOI selects which counter is read. The result is the BusInfo Prefix followed by the next
    ''' number. Only a "CO" call with updateCounter True writes to the database; every other call
    ''' just reads stored counter plus one without saving it.
    ''' </summary>
    Friend Function NextNumberSeriesDAO(ByVal QOI As String, ByVal WHArea As String, ByVal DBLocation As String, Optional ByVal updateCounter As Boolean = False) As String
        ' Location rules: "." is the application folder, and "./sub/dir" is resolved under the
        ' application folder with backslashes. A name without a backslash becomes a path: "pbsvb"
        ' becomes "\pbsvb", and dots become backslashes, so "c:.pbsvb" becomes "c:\pbsvb". An
        ' empty value falls back to c:\pbsvb.
        If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            DBLocation = DBLocation.Replace(".", "\")
        End If


        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        ' A trailing backslash is ensured before PBS.Mdb is appended.
        If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
        Dim db As DAO.Database = DBEngine.OpenDatabase((DBLocation & "\PBS.Mdb"), False, False, ";pwd=" & dbPwd)
        Dim Infoset As DAO.Recordset = db.OpenRecordset("Info")
        Dim pbsInfoSet As DAO.Recordset = db.OpenRecordset("PBSInfo")
        Dim Buset As DAO.Recordset = db.OpenRecordset("BusInfo")
        Dim CsgnSet As DAO.Recordset = db.OpenRecordset("CsgnArea")

        ' The Area index lets Seek below find the consignment row by warehouse area alone.
        CsgnSet.Index = ("Area")

        ' Info, PBSInfo and BusInfo are read at the record they open on, with no search, so their
        ' first record holds the settings and counters.
        Dim pref As String = Trim(Buset.Fields("Prefix").Value & "")
        Dim opRecNo As Double
        Dim tempRecNo As Double
        Try
        Dim filterCsgn As Boolean
        ' Per-area numbering applies only when an area is given and BusInfo's CsgnInvoiceNumbers
        ' flag is set. Otherwise the global counters in Info and PBSInfo are used.
        filterCsgn = WHArea > "" And Buset.Fields("CsgnInvoiceNumbers").Value = True
        If filterCsgn = True Then
            CsgnSet.Seek("=", WHArea)
            If CsgnSet.NoMatch = False Then
                If QOI = "IE" Then
                    ' In each block below, an area counter above zero takes priority; zero or
                    ' blank falls back to the global counter. For example, an area InvoiceNo of 41
                    ' with prefix "INV" yields "INV42".
                    If Val(CsgnSet.Fields("InvoiceNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("InvoiceNo").Value & "") + 1
                    Else
                        opRecNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    End If
                End If

                If QOI = "CN" Then
                    If Val(CsgnSet.Fields("CreditNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("CreditNo").Value & "") + 1
                    Else
                        opRecNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    End If
                End If

                If QOI = "TI" Then
                    If Val(CsgnSet.Fields("TransferNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("TransferNo").Value & "") + 1
                    Else
                        opRecNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    End If
                End If

                If QOI = "CO" Then
                    If Val(CsgnSet.Fields("PackSlipNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("PackSlipNo").Value & "") + 1
                    Else
                        opRecNo = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    End If
                    ' The number is reserved by saving the incremented counter. The area's Batchno
                    ' or Info's Recbatchno is also incremented and kept in recBatchNumber for the
                    ' caller. A failed edit or update throws, and the Finally block still closes
                    ' the database.
                    If updateCounter = True Then
                        tempRecNo = 0
                        If Val(CsgnSet.Fields("PackSlipNo").Value & "") > 0 Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & errorMessage)
                            CsgnSet.Fields("PackSlipNo").Value = Val(CsgnSet.Fields("PackSlipNo").Value & "") + 1
                            opRecNo = Val(CsgnSet.Fields("PackSlipNo").Value & "")
                            tempRecNo = Val(CsgnSet.Fields("Batchno").Value & "") + 1
                            CsgnSet.Fields("Batchno").Value = tempRecNo
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                            opRecNo = Val(Infoset.Fields("PackSlipNo").Value & "")
                            tempRecNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = tempRecNo
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)

                        End If
                        recBatchNumber = tempRecNo
                    End If
                End If

                If QOI = "QT" Then
                    If Val(CsgnSet.Fields("QuoteNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("QuoteNo").Value & "") + 1
                    Else
                        opRecNo = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    End If
                End If

                If QOI = "SO" Then
                    If Val(CsgnSet.Fields("SuppOrdNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("SuppOrdNo").Value & "") + 1
                    Else
                        opRecNo = Val(Infoset.Fields("SuppOrdNo").Value & "") + 1
                    End If
                End If

                If QOI = "RC" Then
                    If Val(CsgnSet.Fields("RFCNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("RFCNo").Value & "") + 1
                    Else
                        opRecNo = Val(pbsInfoSet.Fields("RFCNo").Value & "") + 1
                    End If

                End If

                If QOI = "JC" Then
                    If Val(CsgnSet.Fields("JobNo").Value & "") > 0 Then
                        opRecNo = Val(CsgnSet.Fields("JobNo").Value & "") + 1
                    Else
                        opRecNo = Val(Infoset.Fields("JobNo").Value & "") + 1

                    End If
                End If

                ' Journal numbers always come from Info, even in per-area mode.
                If QOI = "JN" Then
                    opRecNo = Val(Infoset.Fields("JrnlNo").Value & "") + 1
                End If
            Else
                ' An area with no CsgnArea row leaves the number at 0, so the result is just the
                ' prefix followed by "0". The same happens for an unrecognised QOI.
                opRecNo = 0
            End If
        Else
            If QOI = "IE" Then
                opRecNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
            End If

            If QOI = "CN" Then
                opRecNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
            End If

            If QOI = "TI" Then
                opRecNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If

            ' This is the global form of the packing-slip reservation above, using Info's
            ' PackSlipNo and Recbatchno.
            If QOI = "CO" Then
                If updateCounter = True Then
                    tempRecNo = 0
                    If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                    Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    opRecNo = Val(Infoset.Fields("PackSlipNo").Value & "")
                    tempRecNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                    Infoset.Fields("Recbatchno").Value = tempRecNo
                    If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                    recBatchNumber = tempRecNo
                Else
                    opRecNo = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                End If
            End If

            If QOI = "QT" Then
                opRecNo = Val(Infoset.Fields("QuoteNo").Value & "") + 1
            End If

            If QOI = "SO" Then
                opRecNo = Val(Infoset.Fields("SuppOrdNo").Value & "") + 1
            End If

            If QOI = "RC" Then
                opRecNo = Val(pbsInfoSet.Fields("RFCNo").Value & "") + 1
            End If

            If QOI = "JC" Then
                opRecNo = Val(Infoset.Fields("JobNo").Value & "") + 1
            End If

            If QOI = "JN" Then
                opRecNo = Val(Infoset.Fields("JrnlNo").Value & "") + 1
            End If
        End If

        Finally
            ' All recordsets and the database are closed whether the counter was read, updated or
            ' an exception was thrown.
            Infoset.Close()
            pbsInfoSet.Close()
            Buset.Close()
            CsgnSet.Close()
            db.Close()
        End Try


        ' Str puts a leading space before positive numbers, and Trim removes it before the prefix
        ' is joined.
        Return pref & Trim(Str(opRecNo))
    End Function


    '######################################GENERATE SUPPLIER ORDER - Start ############################################################

    Friend Function GenerateSupplierOrder(ByVal dxGenerate As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim Result As String
        Dim st1, st2, st3 As String
        Dim dataLine() As String

        ' When no parameters are passed, a built-in sample request is used. Its first record holds
        ' the field names and the record after "~|" holds the values.
        If dxGenerate = "" Then
            'This is for testing purposes only...
            dxGenerate = "GenerateType~_SuppCode~_SecondarySupplier~_UpToMin~_UpToMax~_GrpCode~_ExcludeGrpCode~_SubGroup~_ExcludeSubGroup~_Category~_ExcludeCategory~_Location~_ToLocation"
            dxGenerate = dxGenerate & "~_ActiveOnly~_ExcludeZZ~_ConsolidateOrders~_AllCsgnAreas~_AdjustStock~_AdjustCO~_AdjustSO"
            dxGenerate = dxGenerate & "~_FromDate~_ToDate~_FromInvoice~_ToInvoice~_OnlyMinLvl"
            dxGenerate = dxGenerate & "~_IncludeTI~_DailyOrder~_StockOrder"
            dxGenerate = dxGenerate & "~|"
            'below field is optional....

            dxGenerate = dxGenerate & "1. MinMax~_WHOSUP~_False~_True~_False"

            dxGenerate = "GenerateType~_SuppCode~_SecondarySupplier~_UpToMin~_UpToMax~_GrpCode~_ExcludeGrpCode~_SubGroup~_ExcludeSubGroup~_Category~_ExcludeCategory~_Location~_ToLocation"
            dxGenerate = dxGenerate & "~_ActiveOnly~_ExcludeZZ~_ConsolidateOrders~_AllCsgnAreas~_AdjustStock~_AdjustCO~_AdjustSO"
            dxGenerate = dxGenerate & "~_FromDate~_ToDate~_FromInvoice~_ToInvoice~_OnlyMinLvl"
            dxGenerate = dxGenerate & "~_IncludeTI~_DailyOrderType~_AdjustBO~_BelowEqualMinLvl~_AdjustNegStk"
            dxGenerate = dxGenerate & "~_Air~_Sea"
            dxGenerate = dxGenerate & "~|"
            'below field is optional....

            dxGenerate = dxGenerate & "3. Replace/Forecast Sales~_13050~_false~_false~_false~_~_false~_~_false~_~_false~_~_~_false"
            dxGenerate = dxGenerate & "~_false~_false~_false~_false~_false~_false~_01/09/2013~_~_~_~_false~_false~_~_false~_false~_false~_false~_false"


        End If

        Dim lckstat = getLockStatus(DBLocation, "READ", "")
        ' A lock status starting with "!" is returned to the caller as the result, and nothing is
        ' generated.
        If Mid(lckstat, 1, 1) = "!" Then Return lckstat


        st1 = Chr(149)
        st2 = Chr(151)
        st3 = Chr(155)

        ' "~~" is replaced before "~_", so a sequence like "~~_" becomes the first separator
        ' followed by "_" rather than a field break.
        dxGenerate = dxGenerate.Replace("~~", st1)
        dxGenerate = dxGenerate.Replace("~_", st2)
        dxGenerate = dxGenerate.Replace("~|", st3)
        ' Splitting on the record separator gives the header record at index 0 and the value
        ' records after it. GenerateType is read from the record at index 1.
        dataLine = dxGenerate.Split(st3)
        Result = ""

        ' Types 1 and 2 both use the min/max generator, and types 3, 4 and 5 each have their own.
        ' Any other type returns an empty string.
        If PBS.fnVal(PBS.getO(dataLine, 1, "GenerateType")) = 1 Or PBS.fnVal(PBS.getO(dataLine, 1, "GenerateType")) = 2 Then Result = GenerateMinMaxOrder(dataLine, WHArea, DBLocation)
        If PBS.fnVal(PBS.getO(dataLine, 1, "GenerateType")) = 3 Then Result = GenerateReplaceSales(dataLine, WHArea, DBLocation)
        If PBS.fnVal(PBS.getO(dataLine, 1, "GenerateType")) = 4 Then Result = GenerateFillOrders(dataLine, WHArea, DBLocation)
        If PBS.fnVal(PBS.getO(dataLine, 1, "GenerateType")) = 5 Then Result = GenerateAllProductsOrder(dataLine, WHArea, DBLocation)
        Return Result
    End Function

    Friend Function GenerateBranchTransfer(ByVal dxGenerate As String, ByVal fromArea As String, ByVal toArea As String, ByVal DBLocation As String) As String
        Dim st1, st2, st3 As String
        Dim dataLine() As String

        ' With no parameters, a sample "Below Min Level" request is used, in the same
        ' header-then-values layout.
        If dxGenerate = "" Then
            dxGenerate = "GenerateType~_PrefSupp~_PrefSupp2~_GrpCode~_SubGroup~_Category~_UpToMin~_UpToMax~_BelowEqualMinLvl~_StockedOnly~_ActiveOnly"
            dxGenerate = dxGenerate & "~|"
            dxGenerate = dxGenerate & "1. Below Min Level~_WHOSUP~_~_16~_~_~_false~_true~_false~_false~_false"
        End If

        Dim lckstat = getLockStatus(DBLocation, "READ", "")
        If Mid(lckstat, 1, 1) = "!" Then Return lckstat


        st1 = Chr(149)
        st2 = Chr(151)
        st3 = Chr(155)

        dxGenerate = dxGenerate.Replace("~~", st1)
        dxGenerate = dxGenerate.Replace("~_", st2)
        dxGenerate = dxGenerate.Replace("~|", st3)
        dataLine = dxGenerate.Split(st3)

        ' Only type 3 uses the replace-sales transfer. Every other value, including a missing or
        ' unknown type, falls through to the min/max levels transfer.
        If PBS.fnVal(PBS.getO(dataLine, 1, "GenerateType")) = 3 Then
            Return GenerateBTReplaceSales(dataLine, fromArea, toArea, DBLocation)
        Else
            Return GenerateBTMinMaxLevels(dataLine, fromArea, toArea, DBLocation)
        End If

    End Function



End Class
