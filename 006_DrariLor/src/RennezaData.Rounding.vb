' Shared helpers for the Access databases in the PBS folder: rounding to cents or five cents, a
' generic query-to-DataSet reader, and UpdatePartList, which writes delimited rows into PartList
' inside one DAO transaction. Record writes go through EditRec, AddNewRec, UpdateRec and
' DeleteRec, which retry a failing DAO call after a pause and leave the last error text in the
' class field errorMessage. CreateDXFromDataTable and CreateDataTableFromDX convert between a
' DataTable and a text format whose rows are joined by "~|" and fields by "~_", and UpdatePartList
' parses the same format. Failures are signalled by a leading "!" on the returned string,
' DataSetName or TableName, and error text is appended to log files by retrying writers.
Imports System.Web
Imports System.Data
Imports System.Math
Imports System.Security.Cryptography
Imports System.IO


Partial Friend Class RennezaData


#Region "Acessible Functions"



#End Region


#Region "UTILITY FUNCTIONS"
    ''' <summary>
    ''' Rounds half up by adding half a step and taking Int: 12.344 to cents gives Int(1234.9) / 100
    ''' = 12.34, 12.346 gives 12.35, and 3.03 to 0.05 gives Int(61.1) / 20 = 3.05. RoundTo is
    ''' compared exactly, so any step other than 0.01 or 0.05 returns Temp unchanged.
    ''' </summary>
    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double

        Rounding = Temp

        If RoundTo = 0.01 Then
            Rounding = Int((Temp + 0.005) * 100) / 100
        End If

        If RoundTo = 0.05 Then
            Rounding = Int((Temp + 0.025) * 20) / 20
        End If
    End Function
#End Region

#Region "PBS.MDB FUNCTIONS"

    ''' <summary>
    ''' Runs any SQL against PBS.Mdb and returns all its rows as one DataTable named SrchTbl, with
    ''' column types picked from the DAO field type code as in GetProductPriceDS. DataSetName is
    ''' "Success", or "!" plus up to 100 characters of the error.
    ''' </summary>
    Friend Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String) As System.Data.DataSet

        Dim dao As New DAO.DBEngine
        Dim dbWS, dbPBS As DAO.Database
        Dim dsPBS As String
        Dim ds As New System.Data.DataSet
        Dim dt As System.Data.DataTable
        Dim m_coPBSNoData, m_coPBSData As System.Data.DataColumn
        Dim dc As System.Data.DataColumn
        Dim rs As DAO.Recordset
        Dim fldCount, I As Int32
        Dim fldName As String
        Dim fldType As Int32
        Dim found As Int32

        Dim dtServerMessage As New System.Data.DataTable("ServerMessage")
        Dim dcSuccess As New System.Data.DataColumn("Success", GetType(Boolean))
        Dim dcNote As New System.Data.DataColumn("Note", GetType(String))
        Dim dcSQL As New System.Data.DataColumn("SQL", GetType(String))
        Dim dcRecords As New System.Data.DataColumn("Records", GetType(Integer))

        Dim strMDB As String = "<db-password>"

        'let's get the highest row of data
        Dim maxData As Integer
        Dim maxDataCount, maxFldCount As Integer
        Dim dr As System.Data.DataRow

        Try

            'OK, for some reason, programmers are using internal folder names to access the database
            'If pbsvb is internal and not c:\pbsvb
            'convert e.g ./pbsvb or c:\pbsvb to c:\pbsvb
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If

                For I = 1 To Len(DBLocation)
                    If Mid(DBLocation, I, 1) = "." Then Mid(DBLocation, I, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' PBS.Mdb is opened shared and read-only and is the database that answers the query.
            dbWS = dao.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & strMDB)
            dbPBS = dao.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & strMDB)

            rs = dbWS.OpenRecordset(SrchSQL)

            ' MoveLast makes RecordCount the full count, and that count sizes the GetRows call
            ' below; without it only the rows reached so far would be fetched.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If

            dsPBS = "dsPBS" & rs.RecordCount.ToString

            ds = New System.Data.DataSet(dsPBS)
            dt = New System.Data.DataTable(SrchTbl)
            For Each rsFld As DAO.Field In rs.Fields
                fldType = rsFld.Type
                fldName = rsFld.Name

                dc = New System.Data.DataColumn(fldName)
                'determine the best datatype for the column
                'if type is date
                dc.DataType = System.Type.GetType("System.String")
                If rs.Fields(fldName).Type = 8 Then
                    dc.DataType = System.Type.GetType("System.DateTime")
                ElseIf rs.Fields(fldName).Type = 4 Or rs.Fields(fldName).Type = 5 Or rs.Fields(fldName).Type = 6 Or rs.Fields(fldName).Type = 7 Then
                    dc.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(fldName).Type = 1 Then
                    dc.DataType = System.Type.GetType("System.Boolean")
                End If
                dc.ColumnName = fldName
                dt.Columns.Add(dc)
            Next

            ds.Tables.Add(dt)
            Dim o As New Object

            Dim maxRows As Integer = rs.RecordCount
            maxFldCount = rs.Fields.Count


            I = 0
            If maxRows > 0 Then
                ' GetRows returns a two-dimensional array indexed (field, row), so cells are
                ' copied by ordinal. This lines up because the columns were added in the
                ' recordset's field order.
                o = rs.GetRows(maxRows)
                For maxDataCount = 0 To maxRows - 1
                    dr = dt.NewRow()
                    For fldCount = 0 To maxFldCount - 1
                        dr(fldCount) = o(fldCount, maxDataCount)
                    Next fldCount
                    dt.Rows.Add(dr)
                Next
            End If
            rs.Close()


            dbWS.Close()
            dbPBS.Close()
            ds.DataSetName = "Success"

            GetPBSData = ds
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            CloseQuietly(rs, dbWS, dbPBS)
            Dim exErrMsg As String
            exErrMsg = ex.Message
            ' Only the first 100 characters of the message go into the name.
            ds.DataSetName = "!" & Mid(exErrMsg, 1, 100)
            GetPBSData = ds
        End Try


    End Function

    ''' <summary>
    ''' Saves a part list sent as delimited text. Each row after the header carries 13 fields
    ''' (number, reference, line, part, description, brand, supplier, qty, price, nett, barcode,
    ''' cost, computer name) and is inserted or overwritten in PartList, keyed by number, reference
    ''' and line. Returns the part list number as text, or "!" plus the error after rolling back.
    ''' </summary>
    Friend Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String


        Dim dao As New DAO.DBEngine
        Dim rsInfo, rsBusinessInfo, rsPartList, rsPBSInfo As DAO.Recordset
        Dim dbInfo, dbBusinessInfo, dbPartList, dbPBSTrans As DAO.Database
        Dim intInfoID As Int32
        Dim intBusinessInfoID As Int32
        Dim intPartListControlLine As Int32
        Dim strPartListReference As String
        Dim intPartListLine As Single
        Dim strPartListPart As String
        Dim strPartListbrand As String
        Dim strPartListDescription As String
        Dim strPartListSupplier As String
        Dim sngPartListQTY As Single
        Dim dblPartListPrice As Double
        Dim dblPartListNett As Double
        Dim strPartBarcode As String
        Dim dblPartListCost As Double
        Dim strWhoAmI As String
        Dim dblPBSdate As Object

        Dim narr() As String
        Dim rec() As String
        Dim c, r, totRows, resp As Int32

        Dim dotime As Object

        c = 0
        Try
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If

                For c = 1 To Len(DBLocation)
                    If Mid(DBLocation, c, 1) = "." Then Mid(DBLocation, c, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Both databases are opened writable, since this method edits BusInfo and PartList.
            dbPartList = dao.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            dbPBSTrans = dao.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            rsPBSInfo = dbPartList.OpenRecordset("Info")
            rsBusinessInfo = dbPartList.OpenRecordset("BusInfo")
            rsPartList = dbPartList.OpenRecordset("PartList")
            rsPartList.Index = "PRefLine"

            ' c doubles as a "transaction started" flag: it is set to -1 only after BeginTrans, so
            ' the catch block rolls back only when there is a transaction to undo.
            dao.BeginTrans()
            c = -1

            rsPBSInfo.MoveFirst()
            ' Every row written gets the date part of Pbsdate from the first Info record; a null
            ' or non-date value throws and rolls everything back.
            dblPBSdate = CDate(rsPBSInfo.Fields("Pbsdate").Value).Date

            'total column delimiter check and convert from old displaced characters
            Dim vt As String = Chr(149)
            Dim fs As String = Chr(151)
            Dim Nl As String = Chr(155)
            ' The two-character separators become single placeholder characters so Split can work
            ' on one character. The order matters: a run such as "~~_" loses its first pair to the
            ' "~~" rule and is not read as a field separator.
            dx = dx.Replace("~~", vt)
            dx = dx.Replace("~_", fs)
            dx = dx.Replace("~|", Nl)


            narr = dx.Split(Nl)
            intPartListLine = 0
            'get each record
            For r = 1 To narr.GetUpperBound(0)
                rec = narr(r).Split(fs)

                ' A row numbered 0, while no number is held yet, starts a new list: the next
                ' number is BusInfo.PartListNo plus one and is stored back. Later rows numbered 0
                ' reuse it, so PartListNo 41 gives list 42 for all of them.
                If Val(rec(0)) = 0 And intPartListLine = 0 Then
                    If editRec(rsBusinessInfo) = False Then
                        Throw New System.Exception("Error-Edit " & rsBusinessInfo.Name & "-" & errorMessage)
                    End If
                    intPartListLine = Val(rsBusinessInfo.Fields("PartListNo").Value & "") + 1
                    rsBusinessInfo.Fields("PartListNo").Value = intPartListLine

                    If updateRec(rsBusinessInfo) = False Then
                        Throw New System.Exception("Error-Update " & rsBusinessInfo.Name & "-" & errorMessage)
                    End If
                End If

                ' A positive number in the row replaces the current list number, so one call can
                ' touch several lists; the last number used is what gets returned.
                If Val(rec(0)) > 0 Then
                    intPartListLine = Val(rec(0))
                End If

                ' A row with fewer than 13 fields throws here, which rolls back every row already
                ' written in this call.
                strPartListReference = rec(1)
                intPartListControlLine = Val(rec(2))
                strPartListPart = rec(3)
                strPartListDescription = rec(4)
                strPartListbrand = rec(5)
                strPartListSupplier = rec(6)
                sngPartListQTY = Val(rec(7))
                dblPartListPrice = Val(rec(8))
                dblPartListNett = Val(rec(9))
                strPartBarcode = Trim(rec(10))
                dblPartListCost = Val(rec(11))
                strWhoAmI = rec(12)


                totRows = narr.GetUpperBound(0)

                ' Seek on the PRefLine index by list number, reference and line chooses between
                ' editing the existing row and adding one, so resending a line overwrites it
                ' instead of duplicating it.
                rsPartList.Seek("=", intPartListLine, strPartListReference, intPartListControlLine)
                If Not rsPartList.NoMatch Then
                    'We have entry, edit
                    If editRec(rsPartList) = False Then
                        Throw New System.Exception("Error-EditRec " & rsPartList.Name & "-" & errorMessage)
                    End If
                Else
                    If addNewRec(rsPartList) = False Then
                        Throw New System.Exception("Error-EditRec" & rsPartList.Name & "-" & errorMessage)
                    End If
                End If
                rsPartList.Fields("PartListNo").Value = intPartListLine
                rsPartList.Fields("Reference").Value = strPartListReference
                rsPartList.Fields("Lne").Value = intPartListControlLine
                rsPartList.Fields("Part").Value = strPartListPart
                rsPartList.Fields("Description").Value = strPartListDescription
                rsPartList.Fields("Brand").Value = strPartListbrand
                rsPartList.Fields("Supplier").Value = strPartListSupplier
                rsPartList.Fields("Qty").Value = sngPartListQTY
                rsPartList.Fields("Price").Value = dblPartListPrice
                rsPartList.Fields("Nett").Value = dblPartListNett
                rsPartList.Fields("BarCode").Value = strPartBarcode
                rsPartList.Fields("Cost").Value = dblPartListCost
                rsPartList.Fields("Date").Value = dblPBSdate
                rsPartList.Fields("ComputerName").Value = strWhoAmI

                If updateRec(rsPartList) = False Then
                    Throw New System.Exception("Error-Update " & rsPartList.Name & "-" & errorMessage)
                End If

            Next
            'on commit trans

            dao.CommitTrans()
            rsBusinessInfo.Close()
            rsPBSInfo.Close()
            rsPartList.Close()
            dbPartList.Close()
            dbPBSTrans.Close()

            ' Str puts a leading space before a positive number, which Trim removes, so 42 becomes
            ' "42".
            UpdatePartList = Trim(Trim(Str(intPartListLine)))
        Catch ex As Exception

            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            If c = -1 Then dao.Rollback()
            CloseQuietly(rsBusinessInfo, rsPBSInfo, rsPartList, dbPartList, dbPBSTrans)

            UpdatePartList = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Closes each argument through a late-bound Close call, skipping Nothing entries and
    ''' swallowing any exception so one failure does not stop the rest. Callers list recordsets
    ''' before their databases.
    ''' </summary>
    Friend Shared Sub CloseQuietly(ByVal ParamArray objs() As Object)
        For Each o As Object In objs
            Try
                If o IsNot Nothing Then o.Close()
            Catch
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Retries Update until it succeeds. i starts at 0, and each failure with i up to 3 waits
    ''' through Delay and retries, so the call is tried five times with four pauses. After the fifth
    ''' failure it returns False with the message in errorMessage, which is cleared on entry;
    ''' AddNewRec, EditRec and DeleteRec follow the same pattern.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset)
        Dim i As Integer = 0

        errorMessage = ""
STARTUPDATE:
        Try
            tbl.Update(1, False)
            UpdateRec = True
            Exit Function
        Catch ex As Exception
            If i <= 3 Then
                Delay()
            Else
                errorMessage = ex.Message
                UpdateRec = False
                Exit Function
            End If
            i = i + 1
            GoTo STARTUPDATE
        End Try
    End Function
    Private Function AddNewRec(ByVal tbl As DAO.Recordset)
        Dim i As Integer = 0

        errorMessage = ""
STARTADDNEW:
        Try
            tbl.AddNew()
            AddNewRec = True
            Exit Function
        Catch ex As Exception
            If i <= 3 Then
                Delay()
            Else
                errorMessage = ex.Message
                AddNewRec = False
                Exit Function
            End If
            i = i + 1
            GoTo STARTADDNEW
        End Try
    End Function
    Private Function EditRec(ByVal tbl As DAO.Recordset)
        Dim i As Integer = 0

        errorMessage = ""
STARTEDIT:
        Try
            tbl.Edit()
            EditRec = True
            Exit Function
        Catch ex As Exception
            If i <= 3 Then
                Delay()
            Else
                errorMessage = ex.Message
                EditRec = False
                Exit Function
            End If
            i = i + 1
            GoTo STARTEDIT
        End Try
    End Function
    Private Function DeleteRec(ByVal tbl As DAO.Recordset)
        Dim i As Integer = 0

        errorMessage = ""
STARTDELETE:
        Try
            tbl.Delete()
            DeleteRec = True
            Exit Function
        Catch ex As Exception
            If i <= 3 Then
                Delay()
            Else
                errorMessage = ex.Message
                DeleteRec = False
                Exit Function
            End If
            i = i + 1
            GoTo STARTDELETE
        End Try
    End Function

    Private Sub Delay()
        Dim sec As Integer
        Call wait(1)
        sec = Now.TimeOfDay.TotalSeconds
        Do While sec = Now.TimeOfDay.TotalSeconds

        Loop

    End Sub
    ''' <summary>
    ''' Sleeps in 100 ms steps for every value from 0 to seconds * 10 inclusive, so wait(1) makes 11
    ''' sleeps, about 1.1 seconds, blocking the calling thread.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Dim i As Integer
        For i = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Builds the Pbstrans schema from String and Double columns only, plus one starting row in
    ''' which every String is "" and every Double is 0, so fields of row 0 can be set without
    ''' meeting DBNull.
    ''' </summary>
    Private Function CreatePbstransDT_CO() As System.Data.DataTable
        Dim dt As DataTable
        Dim dr As DataRow
        Dim c, cd As DataColumn
        Dim ctd, cts As System.Type

        dt = New System.Data.DataTable("Pbstrans")
        'Create table and colums


        cts = System.Type.GetType("System.String")
        ctd = System.Type.GetType("System.Double")

        dt.Columns.Add("UID", ctd)
        dt.Columns.Add("TransactionType", cts)
        dt.Columns.Add("ID", cts)
        dt.Columns.Add("CustCode", cts)
        dt.Columns.Add("Billto", cts)
        dt.Columns.Add("Name", cts)
        dt.Columns.Add("Address1", cts)
        dt.Columns.Add("Address2", cts)
        dt.Columns.Add("Address3", cts)
        dt.Columns.Add("DelNme", cts)
        dt.Columns.Add("DelAd1", cts)
        dt.Columns.Add("DelAd2", cts)
        dt.Columns.Add("DelAd3", cts)
        dt.Columns.Add("Orderno", cts)
        dt.Columns.Add("RefNote", cts)
        dt.Columns.Add("OrderStatus", cts)
        dt.Columns.Add("Salesman", cts)
        dt.Columns.Add("DueDate", cts)
        dt.Columns.Add("Courier", cts)
        dt.Columns.Add("ConNote", cts)
        dt.Columns.Add("Cartons", cts)
        dt.Columns.Add("PackedBy", cts)
        dt.Columns.Add("Weight", cts)
        dt.Columns.Add("Labels", cts)
        dt.Columns.Add("SubTotal", ctd)
        dt.Columns.Add("Freight", ctd)
        dt.Columns.Add("Labour", ctd)
        dt.Columns.Add("SalesTax", ctd)
        dt.Columns.Add("Total", ctd)
        dt.Columns.Add("Note", cts)
        dt.Columns.Add("Recall", cts)
        dt.Columns.Add("PackSlipNo", cts)
        dt.Columns.Add("Account", cts)
        dt.Columns.Add("Backorders", cts)
        dt.Columns.Add("UserID", cts)
        dt.Columns.Add("CsgnFrom", cts)
        dt.Columns.Add("CsgnList", cts)
        dt.Columns.Add("RetrievedFromQuote", cts)
        dt.Columns.Add("StockOrder", cts)
        dt.Columns.Add("DeletedRows", cts)
        dt.Columns.Add("QOType", cts)
        dt.Columns.Add("BatchID", cts)
        dt.Columns.Add("PbsDate", cts)
        dt.Columns.Add("Reference", cts)
        dt.Columns.Add("Note2", cts)
        dt.Columns.Add("Note3", cts)

        'add an empty row to table for initialisation
        dr = dt.NewRow

        'set initial values in row
        dt.Rows.Add(dr)
        For Each c In dt.Columns
            If c.DataType Is System.Type.GetType("System.String") Then
                dt.Rows(0).Item(c.ColumnName) = ""
            End If
            If c.DataType Is System.Type.GetType("System.Double") Then
                dt.Rows(0).Item(c.ColumnName) = 0
            End If
        Next

        'End of create table code
        CreatePbstransDT_CO = dt
    End Function
    ''' <summary>
    ''' Builds the Stktrans line schema from String and Double columns and, unlike the Pbstrans
    ''' builder, adds no rows.
    ''' </summary>
    Private Function CreateStktransDT() As System.Data.DataTable
        Dim ctd, cts As System.Type
        Dim dt As DataTable

        dt = New System.Data.DataTable("Stktrans")
        'Create table and colums

        cts = System.Type.GetType("System.String")
        ctd = System.Type.GetType("System.Double")

        dt.Columns.Add("UID", ctd)
        dt.Columns.Add("ApplyUID", ctd)
        dt.Columns.Add("Lne", ctd)
        dt.Columns.Add("Part", cts)
        dt.Columns.Add("Desc", cts)
        dt.Columns.Add("Taxcode", cts)
        dt.Columns.Add("Ord", ctd)
        dt.Columns.Add("Supp", ctd)
        dt.Columns.Add("BOrd", ctd)
        dt.Columns.Add("RefPrice", ctd)
        dt.Columns.Add("Disc", cts)
        dt.Columns.Add("Price", ctd)
        dt.Columns.Add("Nett", ctd)
        dt.Columns.Add("UnitCost", cts)
        dt.Columns.Add("SerialNo", cts)
        dt.Columns.Add("CustomerPart", cts)
        dt.Columns.Add("IDLine", cts)

        'End of create table code
        CreateStktransDT = dt
    End Function
    ''' <summary>
    ''' Row 0 holds a count and then the column names, and each data row holds its 1-based number
    ''' and then the cell values; fields are joined by "~_" and rows by "~|". A table with columns
    ''' Part and Qty and one row ("AB~1", 2) gives "1~_Part~_Qty~|1~_AB-1~_2".
    ''' </summary>
    Public Function CreateDXFromDataTable(ByVal dt As System.Data.DataTable, Optional ByVal rowDataCount As Double = 0) As String
        Dim c, r As Integer
        Dim rowColHolder As String
        Dim dxrow() As String
        Dim dxData() As String


        Try
            ReDim dxrow(dt.Rows.Count) 'add an  extra row for fieldnames
            ReDim dxData(dt.Columns.Count) 'add fields to array
            r = 0
            c = 0
            Dim dr, dc As Integer

            dr = dt.Rows.Count  'data rows count
            dc = dt.Columns.Count  'data column count
            ' A nonzero rowDataCount replaces the table's row count in the header field, so the
            ' header can report a total other than the rows actually sent.
            If rowDataCount = 0 Then
                dxData(0) = Trim(Str(dt.Rows.Count))
            Else
                dxData(0) = rowDataCount
            End If


            For c = 0 To dc - 1
                dxData(c + 1) = dt.Columns(c).ColumnName
            Next

            dxrow(r) = Join(dxData, "~_")

            For r = 0 To dr - 1
                dxData(0) = Trim(Str(r + 1))
                For c = 0 To dc - 1
                    ' Every "~" in a value becomes "-" so no cell can form one of the
                    ' two-character separators.
                    dxData(c + 1) = (dt.Rows(r)(c) & "").Replace("~", "-")
                Next
                dxrow(r + 1) = Join(dxData, "~_")
            Next

            rowColHolder = Join(dxrow, "~|")
            CreateDXFromDataTable = rowColHolder

        Catch ex As Exception

            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            CreateDXFromDataTable = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reverses CreateDXFromDataTable. Header field 0, the count, is ignored and every non-empty
    ''' header name becomes a String column. In each data row, field c goes to header name c,
    ''' trimmed, and field 0, the row number, is dropped.
    ''' </summary>
    Public Function CreateDataTableFromDX(ByVal dx As String) As System.Data.DataTable
        'dx can hold minimum at least one row (row 0) and one col ( col 0)
        Dim c, r, totRows, totCols As Integer
        Dim cols(), rows() As String
        Dim rowData() As String
        Dim dt As System.Data.DataTable
        Dim colName, rowName, colData As String
        Dim newRow As System.Data.DataRow
        Dim tn As String

        dt = New DataTable("dt")
        colName = Chr(149)
        rowName = Chr(151)
        colData = Chr(155)

        'replace escape chars
        dx = dx.Replace("~~", colName)
        dx = dx.Replace("~_", rowName)
        dx = dx.Replace("~|", colData)

        ' An empty dx yields one empty header and no data rows, so the result is an empty table
        ' named "dt".
        rows = dx.Split(colData)

        'build the header
        cols = rows(0).Split(rowName)


        'add the columns
        totCols = 0
        ' The header is parsed outside the Try, so a repeated column name throws to the caller
        ' instead of being reported through TableName.
        For c = 1 To cols.Length - 1
            If cols(c) > "" Then
                dt.Columns.Add(cols(c), System.Type.GetType("System.String"))
                totCols = totCols + 1
            End If
        Next

        Try
            For r = 1 To rows.Length - 1

                rowData = rows(r).Split(rowName)

                'fill the rows
                newRow = dt.NewRow

                'Read the data in the rowData and load it in dt
                For c = 1 To rowData.Length - 1
                    ' A data row with more fields than the header indexes past cols and lands in
                    ' the catch; a shorter row leaves its remaining columns DBNull.
                    If cols(c) > "" Then
                        newRow(cols(c)) = Trim(rowData(c) & "")
                    End If
                Next

                dt.Rows.Add(newRow)

            Next

            CreateDataTableFromDX = dt

        Catch ex As Exception
            errorMessage = ex.Message
            ' The error is reported through TableName as "!" plus up to 100 characters, and rows
            ' added before the failure stay in the table.
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            CreateDataTableFromDX = dt
        End Try

    End Function
    ''' <summary>
    ''' Appends one timestamped line to POLError.log in the application's base directory. If the
    ''' file cannot be opened it retries up to 20 times, 50 ms apart, then gives up silently and
    ''' still returns True. FileShare.Read lets others read the log while it is written.
    ''' </summary>
    Friend Function LogError(ByVal callerFunction As String, ByVal errMsg As String)

        Dim c As Int32 = 0
        Do
            c = c + 1
            If c > 20 Then
                Exit Do
            End If
            Try
                Using fs As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "POLError.log", FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As New StreamWriter(fs)
                    sw.WriteLine(Now.ToString("dd/MMM/yyyy:HH:mm:ss") & " : " & callerFunction & " : " & errMsg)
                    sw.Flush()
                    sw.Close()
                    Exit Do
                End Using
            Catch ex As Exception
                Threading.Thread.Sleep(50)
            End Try
        Loop
        LogError = True

    End Function
    ''' <summary>
    ''' Appends dxData as one line to PBSPost.LOG in the database folder, with the same 20-attempt
    ''' retry as LogError and a True result even when every attempt fails.
    ''' </summary>
    Private Function updatePBSPostLog(ByVal DBLocation As String, ByVal dxData As String) As Boolean

        Dim c As Int32 = 0
        Do
            c = c + 1
            If c > 20 Then
                Exit Do
            End If
            Try
                Using fs As New FileStream(DBLocation & "/PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As New StreamWriter(fs)
                    sw.WriteLine(dxData)
                    sw.Flush()
                    sw.Close()
                    Exit Do
                End Using
            Catch ex As Exception
                Threading.Thread.Sleep(50)
            End Try
        Loop
        updatePBSPostLog = True

    End Function
    ''' <summary>
    ''' Shared form of the same retrying append, writing to whatever log path the caller passes.
    ''' </summary>
    Friend Shared Function updatePBSPerfLog(ByVal logFile As String, ByVal dxData As String) As Boolean

        Dim c As Int32 = 0
        Do
            c = c + 1
            If c > 20 Then
                Exit Do
            End If
            Try
                Using fs As New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As New StreamWriter(fs)
                    sw.WriteLine(dxData)
                    sw.Flush()
                    sw.Close()
                    Exit Do
                End Using
            Catch ex As Exception
                Threading.Thread.Sleep(50)
            End Try
        Loop
        updatePBSPerfLog = True

    End Function

    ''' <summary>
    ''' Concatenating with an empty string before Trim turns Nothing into "", so the result is never
    ''' Nothing.
    ''' </summary>
    Public Shared Function xTrim(ByVal s As Object) As String
        xTrim = Trim(s & "")
    End Function

#End Region

End Class
