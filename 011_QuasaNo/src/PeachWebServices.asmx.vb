' Batch routines that walk the Product table of an Access pbs.mdb through DAO in part order, a
' chunk per call. Each call takes a starting part and a batch size. It processes up to
' maxRecords-1 products and returns the part where the next call should resume. It returns an
' empty string once no rows remain, or "!" plus the message on failure. initialiseProdCsgn copies
' stock quantities into ProdCsgn for the primary consignment area, then stamps BusInfo, bumps the
' posting UID and writes a log line. GenerateProductShipDates loads open sales-order lines from
' pbo.mdb and writes the earliest due date per product and per product/area.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Web
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports GemBox.Spreadsheet
Imports System.Security.Permissions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource.ISupportsCustomFields
Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel
Imports CrystalDecisions.Enterprise
Imports System.Reflection

Partial Public Class JalneRio

    ''' <summary>
    ''' Callers repeat the call, passing the returned part back as FromPart, until it returns an
    ''' empty string or an error starting with "!".
    ''' </summary>
    Friend Function initialiseProdCsgn(ByVal dbLocation As String, ByVal maxRecords As Integer, ByVal FromPart As String)
        Dim NxtPart As String = ""
        Dim ToCtr As Integer = 0
        Dim PBS As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            PBS = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim PBSInfo As Microsoft.Office.Interop.Access.Dao.Recordset = PBS.OpenRecordset("Info")
            Dim PBSBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset = PBS.OpenRecordset("BusInfo")

            Dim CsgnActive As Boolean
            Dim PrimaryArea As String
            ' Fetches maxRecords rows starting at FromPart. The last row is only read as the
            ' resume marker, and single quotes are doubled so the part code stays inside the
            ' literal.
            Dim SQLstring As String = "Select top " & maxRecords & " * from Product"
            If FromPart > "" Then SQLstring = SQLstring & " where part >='" & FromPart.Replace("'", "''") & "'"
            SQLstring = SQLstring & " order by Part"
            Dim PBSProduct As Microsoft.Office.Interop.Access.Dao.Recordset = PBS.OpenRecordset(SQLstring)
            Dim PBSProdCsgn As Microsoft.Office.Interop.Access.Dao.Recordset = PBS.OpenRecordset("ProdCsgn")
            ' Seek needs a table index; the Seek below passes part and area, so this index is
            ' searched on both keys.
            PBSProdCsgn.Index = "Part"

            CsgnActive = PBSInfo.Fields("CsgnYN").Value
            PrimaryArea = Trim(PBSInfo.Fields("CsgnWH").Value & "")
            ' Both configuration checks run before any record is touched, so a missing area or an
            ' inactive consignment system aborts with no writes.
            If PrimaryArea = "" Then Throw New Exception("!Primary Area Not Yet Setup...")
            If CsgnActive = False Then Throw New Exception("!Csgn System not yet activated...")

            If PBSProduct.RecordCount > 0 Then
                PBSProduct.MoveFirst()
                Do While Not PBSProduct.EOF
                    ToCtr += 1
                    ' With maxRecords = 50, rows 1–49 are updated and row 50's part is returned.
                    ' Because the next query uses >=, that part is processed first in the next
                    ' batch rather than skipped.
                    If ToCtr >= maxRecords Then
                        NxtPart = Trim(PBSProduct.Fields("Part").Value & "")
                        Exit Do
                    End If

                    ' An existing ProdCsgn row for this part in the primary area is edited;
                    ' otherwise a new row is added with its key fields filled.
                    PBSProdCsgn.Seek("=", Trim(PBSProduct.Fields("Part").Value & ""), PrimaryArea)
                    If PBSProdCsgn.NoMatch = False Then
                        If EditRec(PBSProdCsgn) = False Then Throw New Exception(errorMessage)
                    Else
                        If AddNewRec(PBSProdCsgn) = False Then Throw New Exception(errorMessage)
                        PBSProdCsgn.Fields("Part").Value = Trim(PBSProduct.Fields("Part").Value & "")
                        PBSProdCsgn.Fields("Area").Value = PrimaryArea
                    End If
                    ' Appending "" before Val turns a null quantity into 0 instead of raising an
                    ' error.
                    PBSProdCsgn.Fields("InStkQty").Value = Val(PBSProduct.Fields("InStkQty").Value & "")
                    If UpdateRec(PBSProdCsgn) = False Then Throw New Exception(errorMessage)

                    PBSProduct.MoveNext()
                Loop
            End If

            ' Every batch overwrites CsgnLastInitialised with the current PbsDate from Info, so
            ' the stamp reflects the latest chunk run.
            If EditRec(PBSBusInfo) = False Then Throw New Exception(errorMessage)
            PBSBusInfo.Fields("CsgnLastInitialised").Value = PBSInfo.Fields("PbsDate").Value
            If UpdateRec(PBSBusInfo) = False Then Throw New Exception(errorMessage)

            PBSInfo.Close()
            PBSBusInfo.Close()
            PBSProduct.Close()
            PBSProdCsgn.Close()

            Dim PBSPostingUID As Double = 0
            ' BusInfo is reopened after the close above, and LastPostingUID is incremented inside
            ' an edit. The new value identifies this posting in the log line.
            PBSBusInfo = PBS.OpenRecordset("Select LastPostingUID from BusInfo")
            If EditRec(PBSBusInfo) = False Then Throw New Exception(errorMessage)
            PBSBusInfo.Fields("LastPostingUID").Value = Val(PBSBusInfo.Fields("LastPostingUID").Value & "") + 1
            PBSPostingUID = PBSBusInfo.Fields("LastPostingUID").Value
            If UpdateRec(PBSBusInfo) = False Then Throw New Exception(errorMessage)
            PBSBusInfo.Close()

            PBS.Close()

            ' The log line is written only when processingPBSPostLog is False.
            If processingPBSPostLog = False Then
                ' Str puts a leading space before a positive number, and RSet right-aligns the
                ' result in 10 characters, so the UID column keeps a fixed width.
                Dim postType As String = RSet(Str(PBSPostingUID), 10)
                Dim tranType As String = LSet("FX", 10)
                Dim Data As String = "f=initialiseProdCsgn&dblocation=" & dbLocation & "&maxrecords=" & maxRecords & "&frompart=" & FromPart
                ' CR and LF are stripped so each log record stays on a single line.
                Dim LogRec As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & postType & " " & tranType & " " & Data.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, LogRec)
            End If

            Return NxtPart

        Catch ex As Exception
            ' Any failure closes the database through closeDB, because the normal Close calls
            ' above were skipped, and reports the message with a "!" prefix.
            LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(PBS)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Uses the same batch contract as initialiseProdCsgn. It returns the resume part, an empty
    ''' string when finished, or "!" plus the error.
    ''' </summary>
    Friend Function GenerateProductShipDates(ByVal dbLocation As String, ByVal maxRecords As Integer, ByVal FromPart As String)
        Dim NxtPart As String = ""
        Dim ToCtr As Integer = 0
        Dim PBS As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim PBO As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim SQLstring As String
            PBS = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            PBO = DBEngine.OpenDatabase(dbLocation & "\pbo.mdb", False, False, ";pwd=" & dbPwd)

            Dim ProductSet As Microsoft.Office.Interop.Access.Dao.Recordset
            SQLstring = "Select top " & maxRecords & " * from Product"
            If FromPart > "" Then SQLstring = SQLstring & " where Part >='" & FromPart.Replace("'", "''") & "'"
            SQLstring = SQLstring & " order by Part"
            ProductSet = PBS.OpenRecordset(SQLstring)

            Dim PBOStkTransSet As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Only stock transactions whose ID starts with SO and whose Ord is positive count.
            ' These rows are copied into a DataTable so they can be searched in memory once per
            ' product.
            PBOStkTransSet = PBO.OpenRecordset("Select Part,FromArea,DueDate,ShipDate,Ord,ID from Stktrans where ID like 'SO*'  and Ord > 0 order by Part,DueDate")
            Dim PBOStkTranTable As System.Data.DataTable = CreateDataTableFromRecordset(PBOStkTransSet, "stktrans")
            PBOStkTransSet.Close()
            Dim PBOStkTranView As System.Data.DataView = PBOStkTranTable.DefaultView
            Dim nextDueDate As Date = Nothing
            Dim rCtr As Integer = 0
            ' FindRows matches against the sort key, so a sort on Part alone makes the
            ' single-value lookup below return every open line for a part across all areas.
            PBOStkTranView.Sort = "Part"

            If ProductSet.RecordCount > 0 Then
                ProductSet.MoveFirst()
                Do While Not ProductSet.EOF
                    ToCtr += 1
                    If ToCtr >= maxRecords Then
                        NxtPart = Trim(ProductSet.Fields("Part").Value & "")
                        Exit Do
                    End If
                    ' nextDueDate is a Date, so Nothing means its default value. It is reset for
                    ' each product, and the comparison with Nothing marks "no due date found yet".
                    nextDueDate = Nothing
                    Dim tRow() As System.Data.DataRowView = PBOStkTranView.FindRows(Trim(ProductSet.Fields("Part").Value & ""))
                    If tRow.Length > 0 Then
                        For rCtr = 0 To tRow.Length - 1
                            ' The first matching row seeds the minimum, and later rows replace it
                            ' only when earlier. For due dates of 10th, 3rd and 7th, the result is
                            ' the 3rd.
                            If nextDueDate = Nothing Then
                                nextDueDate = tRow(rCtr).Row("DueDate")
                            Else
                                If tRow(rCtr).Row("DueDate") < nextDueDate Then nextDueDate = tRow(rCtr).Row("DueDate")
                            End If
                        Next
                    End If
                    If EditRec(ProductSet) = False Then Throw New Exception("Refresh Ship Dates " & errorMessage)
                    ' A product with no open sales lines has SuppOrdDate cleared to null rather
                    ' than keeping a stale date.
                    If nextDueDate = Nothing Then
                        ProductSet.Fields("SuppOrdDate").Value = DBNull.Value
                    Else
                        ProductSet.Fields("SuppOrdDate").Value = nextDueDate
                    End If
                    If UpdateRec(ProductSet) = False Then Throw New Exception("Refresh Ship Dates " & errorMessage)
                    ProductSet.MoveNext()
                Loop
            End If

            ' loop through Prod Csgn to set the earliest due date for each area
            Dim PBSProdCsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
            ' The ProdCsgn pass covers the same part range as this batch, from FromPart up to and
            ' including NxtPart. The resume part's area rows are therefore refreshed again when
            ' the next batch starts there.
            SQLstring = "Select * from ProdCsgn where part >'.' "
            If FromPart > "" Then SQLstring = SQLstring & " and Part >='" & FromPart.Replace("'", "''") & "'"
            If NxtPart > "" Then SQLstring = SQLstring & " and  Part <='" & NxtPart.Replace("'", "''") & "'"
            SQLstring = SQLstring & " order by Part, Area"
            PBSProdCsgnSet = PBS.OpenRecordset(SQLstring)
            ' Re-sorting on two keys lets FindRows take a {part, area} pair. Each ProdCsgn Area is
            ' matched against the transaction's FromArea.
            PBOStkTranView.Sort = "Part,FromArea"
            rCtr = 0
            If PBSProdCsgnSet.RecordCount > 0 Then
                PBSProdCsgnSet.MoveFirst()
                Do While Not PBSProdCsgnSet.EOF
                    rCtr += 1
                    nextDueDate = Nothing
                    ' Finds the open lines for this part shipped from this area; the same
                    ' earliest-date rule as the product pass then applies.
                    Dim tRow() As System.Data.DataRowView = PBOStkTranView.FindRows({Trim(PBSProdCsgnSet.Fields("Part").Value & ""), Trim(PBSProdCsgnSet.Fields("Area").Value & "")})
                    If tRow.Length > 0 Then
                        For trCtr As Integer = 0 To tRow.Length - 1
                            If nextDueDate = Nothing Then
                                nextDueDate = tRow(trCtr).Row("DueDate")
                            Else
                                If tRow(trCtr).Row("DueDate") < nextDueDate Then nextDueDate = tRow(trCtr).Row("DueDate")
                            End If
                        Next
                    End If
                    If EditRec(PBSProdCsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & errorMessage)
                    If nextDueDate = Nothing Then
                        PBSProdCsgnSet.Fields("SuppOrdDate").Value = DBNull.Value
                    Else
                        PBSProdCsgnSet.Fields("SuppOrdDate").Value = nextDueDate
                    End If
                    If UpdateRec(PBSProdCsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & errorMessage)
                    PBSProdCsgnSet.MoveNext()
                Loop
            End If

            ' Closes the product recordset and both databases before returning the resume part to
            ' the caller.
            ProductSet.Close()
            PBS.Close()
            PBO.Close()
            Return NxtPart

        Catch ex As Exception
            ' On failure both databases are closed through closeDB, since either may still be open
            ' at that point.
            LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(PBS)
            closeDB(PBO)
            Return "!" & ex.Message
        End Try
    End Function


End Class
