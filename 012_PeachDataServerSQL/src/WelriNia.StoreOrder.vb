' Helpers on the WelriNia class for a DAO/Access order system. StoreOrder writes order text to a
' file, and calcLocalQty reads a part's stock from either the product or the consignment
' recordset. fnPad, Rounding and ConvertFromDMY normalise text, money and dates.
' CreateDataTableFromRecordset copies a DAO recordset into a typed DataTable. NextNumberSeriesDAO
' opens PBS.Mdb and returns the next document number; only the "CO" path with updateCounter set
' writes counters back, and that path also sets recBatchNumber.
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Math
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Data
Imports System.Reflection
Imports System.IO.Compression

Imports System

Partial Public Class WelriNia

    ''' <summary>
    ''' This overwrites FleName. Any exception is caught and written to the error log, not returned,
    ''' so callers cannot tell whether the file was written.
    ''' </summary>
    Private Sub StoreOrder(ByVal ds As String, ByVal FleName As String)

        Try
            Dim sw As StreamWriter = New StreamWriter(FleName)
            ' WriteLine adds a line terminator after ds, so the written file always ends with a
            ' line break.
            sw.WriteLine(ds)
            sw.Close()
            sw = Nothing
        Catch ex As Exception
            ' The log source reads as class name, " : " and method name, for example "WelriNia :
            ' StoreOrder".
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ProdSet must already sit on the part's product record, and CsgnSet must have an index whose
    ''' first two keys are part and warehouse. No return type is declared, so the Single comes back
    ''' as Object.
    ''' </summary>
    Friend Function calcLocalQty(ByVal [Part] As String, ByVal ProdSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal Infoset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim WH As String = ""
        Dim i As Single = 0.0
        WH = Trim(Infoset.Fields("CsgnWH").Value & "")
        ' A false consignment flag clears any stored warehouse, so product stock is used even when
        ' CsgnWH holds a value.
        If Infoset.Fields("CsgnYN").Value = False Then WH = ""
        If WH > "" Then
            ' Seek keys on part and warehouse only; the remaining Missing.Value arguments fill the
            ' interop signature's unused key slots.
            CsgnSet.Seek("=", [Part], WH, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value)
            If Not CsgnSet.NoMatch Then
                ' Appending "" turns a Null field into "", so Val yields 0 instead of raising an
                ' error.
                i = Val(CsgnSet.Fields("InstkQty").Value & "")
            Else
                i = 0
            End If
        Else
            i = Val(ProdSet.Fields("InStkQty").Value & "")
        End If
        Return i
    End Function

    ''' <summary>
    ''' A Nothing argument also ends as a single space, because Trim of Nothing returns an empty
    ''' string.
    ''' </summary>
    Private Function fnPad(ByVal fld As String) As String
        If IsDBNull(fld) Then fld = ""
        ' Returns the trimmed text. Blank or all-space input gives a single space.
        fnPad = Trim(fld)
        If fnPad = "" Then fnPad = " "
    End Function

    ''' <summary>
    ''' Only RoundTo values of 0.01, 0.05 and 0.9 change the value; any other step returns Temp
    ''' unchanged.
    ''' </summary>
    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        Rounding = Temp
        If RoundTo = 0.01 Then
            ' The code adds half a cent and then truncates with Int. For example 1.234 becomes
            ' 1.239, times 100 is 123.9, Int gives 123, and the result is 1.23.
            Rounding = Int((Temp + 0.005) * 100) / 100
        End If
        If RoundTo = 0.05 Then
            ' Rounds to the nearest 0.05. For example 3.13 becomes 3.155, times 20 is 63.1, Int
            ' gives 63, and the result is 3.15; 3.12 gives 62 and so 3.10.
            Rounding = Int((Temp + 0.025) * 20) / 20
        End If
        ' The cents are raised to at least .90 and higher cents are kept. 4.25 gives 4.90 and 4.95
        ' stays 4.95.
        If RoundTo = 0.9 Then
            Dim i1 As Double, i2 As Integer
            i1 = Int(Temp)
            ' Assigning to an Integer rounds the cents, so 4.956 gives 95.6, which becomes 96, and
            ' the result is 4.96.
            i2 = (Temp - Int(Temp)) * 100
            If i2 < 90 Then i2 = 90
            Rounding = i1 + (i2 / 100)
        End If
    End Function
    ''' <summary>
    ''' Blank, Nothing or unparsable input all return today at midnight, so a caller cannot tell bad
    ''' input from today. ParseExact needs two-digit day and month, so a form like "5/3/..." fails
    ''' and also falls back.
    ''' </summary>
    Friend Shared Function ConvertFromDMY(ByVal [date] As String) As DateTime
        If [date] & "" = "" Then
            Return Date.Now.Date
        End If

        Try
            Dim fmt As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
            Return DateTime.ParseExact([date], "dd/MM/yyyy", fmt)

        Catch ex As Exception
            Return Date.Now.Date
        End Try
    End Function

    Friend Function CreateDataTableFromRecordset(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal tblName As String) As DataTable
        'We keep a record of the number and name of fields, so that they can be bound to DataGridView
        Dim dt As DataTable = New DataTable(tblName)

        Dim dr As DataRow

        Dim sw As Stopwatch

        sw = New Stopwatch
        sw.Start()

        With rs
            ' Each field is handled late-bound through vFld, so Type and Name are resolved at run
            ' time.
            For Each fld In .Fields
                'Check the column type and create a column of the same type here:
                Dim vFld As Object = fld
                Dim ftype As Integer = vFld.Type
                Dim fldname As String = vFld.Name
                Dim dc As New DataColumn(fldname)
                ' String is the default, so any type code other than 10, 8, 4–7 or 1 still gets a
                ' text column.
                dc.DataType = Type.GetType("System.String")
                If ftype = 10 Then
                    dc.DataType = Type.GetType("System.String")
                ElseIf ftype = 8 Then

                    dc.DataType = Type.GetType("System.DateTime")
                ElseIf ftype = 4 Or ftype = 5 Or ftype = 6 Or ftype = 7 Then
                    dc.DataType = Type.GetType("System.Double")
                ElseIf ftype = 1 Then
                    dc.DataType = Type.GetType("System.Boolean")
                End If

                dc.ColumnName = fldname
                dt.Columns.Add(dc)
                vFld = Nothing
            Next
        End With

        With rs
            'Get the data into an array .GetRows
            'Deal with the data into a dataTable
            If .RecordCount > 0 Then
                ' MoveLast is needed so RecordCount covers every record before GetRows sizes its
                ' read. The RecordCount > 0 guard keeps MoveLast off an empty recordset.
                .MoveLast()
                .MoveFirst()
                Dim rsArray As Object = New Object
                Dim numRecords As Integer = .RecordCount
                Dim numFields As Integer = .Fields.Count
                If numRecords > 0 Then
                    .MoveFirst()
                    ' GetRows returns a two-dimensional array indexed by field first and row
                    ' second, which is why the copy below reads rsArray(fIndex, rIndex).
                    rsArray = .GetRows(numRecords)
                    For rIndex = 0 To numRecords - 1
                        dr = dt.NewRow
                        For fIndex = 0 To numFields - 1
                            'D.T.Date deliver is string but SQL give a date field from table
                            dr(fIndex) = rsArray(fIndex, rIndex)
                        Next
                        dt.Rows.Add(dr)
                    Next
                Else

                End If
            End If
        End With
        ' *****END OF Speed code

        'STOP TIME
        sw.Stop()

        Return dt
    End Function

    ''' <summary>
    ''' The counter type is chosen by QOI. For every type except "CO" with updateCounter set, the
    ''' stored counter plus one is only previewed and nothing is written.
    ''' </summary>
    Friend Function NextNumberSeriesDAO(ByVal QOI As String, ByVal WHArea As String, ByVal DBLocation As String, Optional ByVal updateCounter As Boolean = False) As String
        Dim OrderNumber As Double
        If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory()
        ' A path starting with "./" is made relative to the application base directory, with
        ' slashes turned into backslashes. For example "./data/sub" becomes the base directory
        ' followed by "data\sub".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        ' A bare name with no backslash is treated as a path. "abc.def" becomes "abc\def", and
        ' "abc" becomes "\abc".
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            DBLocation = DBLocation.Replace(".", "\")
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

        Dim dbO As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, False, ";pwd=" & dbPwd)

        Dim Infoset As Microsoft.Office.Interop.Access.Dao.Recordset = dbO.OpenRecordset("Info")
        Dim PBSInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset = dbO.OpenRecordset("PBSInfo")
        Dim BusInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset = dbO.OpenRecordset("BusInfo")

        Dim CSGNAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset = dbO.OpenRecordset("CsgnArea")
        ' Seek needs an active index, so "Area" is set before the lookup below.
        CSGNAreaSet.Index = "Area"

        Dim PfxSeries As String = Trim(BusInfoSet.Fields("Prefix").Value & "")
        Try

        ' Area numbering applies only when WHArea is non-blank and CsgnInvoiceNumbers is true. A
        ' positive area counter is used; otherwise the global Info counter is used. For example,
        ' area InvoiceNo 0 and Info InvoiceNo 120 give 121.
        If WHArea > "" And BusInfoSet.Fields("CsgnInvoiceNumbers").Value = True Then
            CSGNAreaSet.Seek("=", WHArea, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value)
            If Not CSGNAreaSet.NoMatch Then
                ' In this one-line If the Else belongs to the inner If, so the Info fallback runs
                ' only when QOI matches.
                If QOI = "IE" Then If Val(CSGNAreaSet.Fields("InvoiceNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("InvoiceNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "CN" Then If Val(CSGNAreaSet.Fields("CreditNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("CreditNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "TI" Then If Val(CSGNAreaSet.Fields("TransferNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("TransferNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("TransferNo").Value & "") + 1
                If QOI = "CO" Then
                    If Val(CSGNAreaSet.Fields("PackSlipNo").Value & "") > 0 Then
                        OrderNumber = Val(CSGNAreaSet.Fields("PackSlipNo").Value & "") + 1
                    Else
                        OrderNumber = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    End If
                    ' PackSlipNo and the batch counter are incremented in one edit. OrderNumber
                    ' takes the stored value, which equals the previewed number. The area record
                    ' uses Batchno and Info uses Recbatchno.
                    If updateCounter = True Then
                        Dim BatchOrder As Double = 0
                        If Val(CSGNAreaSet.Fields("PackSlipNo").Value & "") > 0 Then

                            ' A False result from EditRec or UpdateRec becomes an exception, and
                            ' the Finally block still closes the recordsets and the database.
                            If EditRec(CSGNAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                            CSGNAreaSet.Fields("PackSlipNo").Value = Val(CSGNAreaSet.Fields("PackSlipNo").Value & "") + 1
                            OrderNumber = Val(CSGNAreaSet.Fields("PackSlipNo").Value & "")

                            BatchOrder = Val(CSGNAreaSet.Fields("Batchno").Value & "") + 1
                            CSGNAreaSet.Fields("Batchno").Value = BatchOrder

                            If UpdateRec(CSGNAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                            Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                            OrderNumber = Val(Infoset.Fields("PackSlipNo").Value & "")

                            BatchOrder = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = BatchOrder

                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If

                        ' recBatchNumber changes only when a counter was actually written.
                        recBatchNumber = BatchOrder
                    End If
                End If
                If QOI = "QT" Then If Val(CSGNAreaSet.Fields("QuoteNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("QuoteNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                If QOI = "SO" Then If Val(CSGNAreaSet.Fields("SuppOrdNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("SuppOrdNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("SuppOrdNo").Value & "") + 1
                If QOI = "RC" Then If Val(CSGNAreaSet.Fields("RFCNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("RFCNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("RFCNo").Value & "") + 1
                If QOI = "JC" Then If Val(CSGNAreaSet.Fields("JobNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("JobNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("JobNo").Value & "") + 1
                If QOI = "JN" Then If Val(CSGNAreaSet.Fields("JrnlNo").Value & "") > 0 Then OrderNumber = Val(CSGNAreaSet.Fields("JrnlNo").Value & "") + 1 Else OrderNumber = Val(Infoset.Fields("JrnlNo").Value & "") + 1

            Else
                ' An area with no CsgnArea row yields 0, so the result is just the prefix followed
                ' by "0".
                OrderNumber = 0
            End If
        Else
            If QOI = "IE" Then OrderNumber = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
            If QOI = "CN" Then OrderNumber = Val(Infoset.Fields("CreditNo").Value & "") + 1
            If QOI = "TI" Then OrderNumber = Val(Infoset.Fields("TransferNo").Value & "") + 1
            If QOI = "CO" Then
                If updateCounter = True Then
                    Dim BatchOrder As Double = 0
                    If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                    Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    OrderNumber = Val(Infoset.Fields("PackSlipNo").Value & "")
                    BatchOrder = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                    Infoset.Fields("Recbatchno").Value = BatchOrder
                    If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)

                    recBatchNumber = BatchOrder
                Else
                    OrderNumber = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                End If

            End If
            If QOI = "QT" Then OrderNumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
            If QOI = "SO" Then OrderNumber = Val(Infoset.Fields("SuppOrdNo").Value & "") + 1
            ' In this branch "RC" reads PBSInfo, whereas every other type reads Info.
            If QOI = "RC" Then OrderNumber = Val(PBSInfoSet.Fields("RFCNo").Value & "") + 1 'changed as more reliable when switching db used
            If QOI = "JC" Then OrderNumber = Val(Infoset.Fields("JobNo").Value & "") + 1
            If QOI = "JN" Then OrderNumber = Val(Infoset.Fields("JrnlNo").Value & "") + 1
        End If

        Finally
            ' The close calls run on success and on failure, so the database is released even
            ' after a thrown counter error.
            Infoset.Close()
            PBSInfoSet.Close()
            BusInfoSet.Close()
            CSGNAreaSet.Close()
            dbO.Close()
        End Try

        ' Str puts a leading space before positive numbers, and Trim removes it. Prefix "A" with
        ' 121 gives "A121"; an unrecognised QOI leaves 0 and gives "A0".
        Return PfxSeries & Trim(Str(OrderNumber))
    End Function

End Class
