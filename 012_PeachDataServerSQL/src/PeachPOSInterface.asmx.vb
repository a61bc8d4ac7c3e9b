' Builds session-scoped temporary part, product and reference-part tables on SQL Server or MySQL,
' and recalculates forward stock totals in an Access database. The three Create methods share one
' pattern. Each drops any earlier copy of its table and creates it in the dialect chosen by
' isSQLServer or isMYSQL. It then assembles multi-row INSERTs in the shared strUpdate field and
' sends them through sqldb.UpdateData. On any failure they store the message in errorMessage, log
' it and return False. RebalanceProducts works through DAO on pbs.mdb instead: it zeroes four
' forward totals on every product, then adds up stock transactions dated after a given day,
' reporting 'Success' or '!' plus the error text.
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.Security
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Text
Imports System.IO.Compression
Imports Microsoft.Office.Interop

Partial Public Class WelriNia


#Region "Product FUnctions"

    ''' <summary>
    ''' All product/s parts and reference parts being added to a temporary part list
    ''' </summary>
    ''' <param name="dx"> Given invoice</param>    
    ''' <returns>True/False</returns>
    Public Function CreatePartTempList(ByVal dx As String) As Boolean
        ' Parses dx into rows of #tmpdb_PartList. The two-character markers '~~', '~_' and '~|'
        ' are first turned into single characters so one Split per level is enough; '~|' separates
        ' part entries and '~_' separates fields inside an entry. For example '~|P1~_R1~|P2~_R2'
        ' splits into an empty element, 'P1 R1' and 'P2 R2', giving rows Lne 1 (P1, R1) and Lne 2
        ' (P2, R2).
        Try
            Dim strTemp(), strLine() As String
            Dim strCust As String = ""
            Dim lnedelimchr As String = Chr(149)
            Dim fielddelimchr As String = Chr(151)
            Dim invoicedelimchr As String = Chr(155)
            dx = dx.Replace("~~", lnedelimchr)
            dx = dx.Replace("~_", fielddelimchr)
            dx = dx.Replace("~|", invoicedelimchr)


            ' Element 0, any text before the first '~|', is never inserted because the loop below
            ' starts at 1.
            strTemp = dx.Split(invoicedelimchr)
            Dim sqlstr As New StringBuilder("")
            ' Dropping before creating lets repeated calls in the same session start from an empty
            ' table; the '#' prefix on SQL Server and TEMPORARY on MySQL make the table visible
            ' only to the session that created it.
            If isSQLServer Then
                sqlstr.Append("IF OBJECT_ID('dbo.#tmpdb_PartList', 'U') IS NOT NULL DROP TABLE dbo.#tmpdb_PartList; ")
                sqlstr.Append("CREATE  Table #tmpdb_PartList (")
                sqlstr.Append("uid INT IDENTITY(1,1) ,")
                sqlstr.Append("Lne int null ,")
                sqlstr.Append("Part varchar(20) null ,")
                sqlstr.Append("RefPart varchar(20) null ,")
                sqlstr.Append("BarCode varchar(20) null ,")
                sqlstr.Append("AltPart varchar(20) null ,")
                sqlstr.Append("CompressedPart varchar(20) null ,")
                sqlstr.Append("ProductUID int ,")
                sqlstr.Append("PRIMARY KEY (uid)")
                sqlstr.Append(")" & cmdSep)
            ElseIf isMYSQL Then
                sqlstr.Append("DROP Table IF  EXISTS `#tmpdb_PartList`;")
                sqlstr.Append("CREATE TEMPORARY Table `#tmpdb_PartList` (")
                sqlstr.Append("uid INT AUTO_INCREMENT ,")
                sqlstr.Append("Lne int null ,")
                sqlstr.Append("Part varchar(20) null ,")
                sqlstr.Append("RefPart varchar(20) null ,")
                sqlstr.Append("BarCode varchar(20) null ,")
                sqlstr.Append("AltPart varchar(20) null ,")
                sqlstr.Append("CompressedPart varchar(20) null ,")
                sqlstr.Append("ProductUID int ,")
                sqlstr.Append("PRIMARY KEY (uid)")
                sqlstr.Append(")" & cmdSep)
            End If
            strUpdate = sqlstr.ToString
            sqlstr.Clear()
            ' The table must exist before the insert batch is built and sent, so a failure here
            ' goes to the Catch with no rows written.
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' All entries go into one INSERT with a VALUES list; the first row uses the '('
            ' written here and every later row opens with ',('.
            sqlstr.Append("Insert into " & If(isMYSQL, "`#tmpdb_PartList`", "#tmpdb_PartList") & " (")
            sqlstr.Append("Lne,")
            sqlstr.Append("Part,")
            sqlstr.Append("RefPart,")
            sqlstr.Append("BarCode,")
            sqlstr.Append("AltPart,")
            sqlstr.Append("CompressedPart ,")
            sqlstr.Append("ProductUID ")
            sqlstr.Append(") VALUES (")

            Dim strPart As String = ""
            Dim strRefPart As String = ""
            Dim strBarcode As String = ""
            Dim strAltPart As String = ""
            Dim strCompressedPart As String = ""
            ' Every entry needs at least two fields; fewer raises an index error that the Catch
            ' turns into a False result.
            For i = 1 To strTemp.GetUpperBound(0)
                strLine = strTemp(i).Split(fielddelimchr)
                strPart = strLine(0)
                strRefPart = strLine(1)
                ' BarCode repeats the part only when isBarcode accepts it, otherwise it is stored
                ' empty.
                If isBarcode(strPart) Then
                    strBarcode = strPart
                Else
                    strBarcode = ""
                End If
                ' CompressedPart is kept only when getCompressedPart changes the part, so an
                ' unchanged value is stored empty.
                strCompressedPart = getCompressedPart(strPart)
                If strCompressedPart = strPart Then strCompressedPart = ""
                If i > 1 Then sqlstr.Append(",(")
                ' Lne is the 1-based entry position; AltPart is never assigned in the loop, so
                ' fnDlm always receives an empty string for it, and ProductUID is inserted as 0.
                sqlstr.Append(Trim(Val(i)) & ",")
                sqlstr.Append(fnDlm(strPart, False) & ",")
                sqlstr.Append(fnDlm(strRefPart, False) & ",")
                sqlstr.Append(fnDlm(strBarcode, False) & ",")
                sqlstr.Append(fnDlm(strAltPart, False) & ",")
                sqlstr.Append(fnDlm(strCompressedPart, False) & ",")
                sqlstr.Append(0 & "")
                sqlstr.Append(")")
            Next
            sqlstr.Append(cmdSep)

            strUpdate = sqlstr.ToString
            sqlstr.Clear()
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the Part column of dtProduct into #tmpdb_ProductList with 0-based ProductLne numbers
    ''' and ProductUID set to 0, using the same drop, create and insert sequence as
    ''' CreatePartTempList.
    ''' </summary>
    Public Function CreateTempProductList(ByVal dtProduct As DataTable) As Boolean
        Try
            Dim sqlstr As New StringBuilder("")
            If isSQLServer Then
                sqlstr.Append("IF OBJECT_ID('dbo.#tmpdb_ProductList', 'U') IS NOT NULL DROP TABLE dbo.#tmpdb_ProductList; ")
                sqlstr.Append("CREATE Table #tmpdb_ProductList (")
                sqlstr.Append("uid INT IDENTITY(1,1) ,")
                sqlstr.Append("ProductLne int ,")
                sqlstr.Append("ProductPart varchar(20) null ,")
                sqlstr.Append("ProductUID int ,")
                sqlstr.Append("PRIMARY KEY (uid)")
                sqlstr.Append(")" & cmdSep)
            ElseIf isMYSQL Then
                sqlstr.Append("DROP Table IF  EXISTS `#tmpdb_ProductList`;")
                sqlstr.Append("CREATE TEMPORARY Table `#tmpdb_ProductList` (")
                sqlstr.Append("uid INT AUTO_INCREMENT ,")
                sqlstr.Append("ProductLne int ,")
                sqlstr.Append("ProductPart varchar(20) null ,")
                sqlstr.Append("ProductUID int ,")
                sqlstr.Append("PRIMARY KEY (uid)")
                sqlstr.Append(")" & cmdSep)
            End If
            strUpdate = sqlstr.ToString
            sqlstr.Clear()
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            sqlstr.Append("Insert into " & If(isMYSQL, "`#tmpdb_ProductList`", "#tmpdb_ProductList") & " (")
            sqlstr.Append("ProductLne,")
            sqlstr.Append("ProductPart,")
            sqlstr.Append("ProductUID")
            sqlstr.Append(") VALUES (")

            For i = 0 To dtProduct.Rows.Count - 1
                ' Every 1000 rows a new INSERT statement is started after '; ', so no statement
                ' carries more than 1000 value rows: 2500 rows give INSERTs of 1000, 1000 and 500.
                ' Other rows after the first continue the current list with ',('.
                If i > 0 And i Mod 1000 = 0 Then
                    sqlstr.Append("; Insert into " & If(isMYSQL, "`#tmpdb_ProductList`", "#tmpdb_ProductList") & " (ProductLne,ProductPart,ProductUID) VALUES (")
                ElseIf i > 0 Then
                    sqlstr.Append(",(")
                End If
                ' Str puts a leading space before non-negative numbers, which Trim removes.
                sqlstr.Append(Trim(Str(i)) & ",")
                ' Concatenating with an empty string turns a DBNull Part into an empty string; a
                ' DataTable without a Part column raises an error that the Catch reports as False.
                sqlstr.Append(fnDlm(dtProduct.Rows(i)("Part") & "", False) & ",")
                sqlstr.Append("0")
                sqlstr.Append(")")
            Next
            sqlstr.Append(cmdSep)

            strUpdate = sqlstr.ToString
            sqlstr.Clear()
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the Part, AAPI, Brand and Barcode columns of dtRefPart into #tmpdb_RefPartList,
    ''' numbering Lne from 0 and setting RefPartUID to 0; a missing column raises an error that the
    ''' Catch reports as False.
    ''' </summary>
    Public Function CreateTempRefPartList(ByVal dtRefPart As DataTable) As Boolean
        Try
            Dim sqlstr As New StringBuilder("")
            If isSQLServer Then
                sqlstr.Append("IF OBJECT_ID('dbo.#tmpdb_RefPartList', 'U') IS NOT NULL DROP TABLE dbo.#tmpdb_RefPartList; ")
                sqlstr.Append("CREATE Table #tmpdb_RefPartList (")
                sqlstr.Append("uid INT IDENTITY(1,1) ,")
                sqlstr.Append("Lne int ,")
                sqlstr.Append("Part varchar(20) null ,")
                sqlstr.Append("AAPI varchar(20) null ,")
                sqlstr.Append("Brand varchar(20) null ,")
                sqlstr.Append("Barcode varchar(20) null ,")
                sqlstr.Append("RefPartUID int ,")
                sqlstr.Append("PRIMARY KEY (uid)")
                sqlstr.Append(")" & cmdSep)
            ElseIf isMYSQL Then
                sqlstr.Append("DROP Table IF  EXISTS `#tmpdb_RefPartList`;")
                sqlstr.Append("CREATE TEMPORARY Table `#tmpdb_RefPartList` (")
                sqlstr.Append("uid INT AUTO_INCREMENT ,")
                sqlstr.Append("Lne int ,")
                sqlstr.Append("Part varchar(20) null ,")
                sqlstr.Append("AAPI varchar(20) null ,")
                sqlstr.Append("Brand varchar(20) null ,")
                sqlstr.Append("Barcode varchar(20) null ,")
                sqlstr.Append("RefPartUID int ,")
                sqlstr.Append("PRIMARY KEY (uid)")
                sqlstr.Append(")" & cmdSep)
            End If
            strUpdate = sqlstr.ToString
            sqlstr.Clear()
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            sqlstr.Append("Insert into " & If(isMYSQL, "`#tmpdb_RefPartList`", "#tmpdb_RefPartList") & " (")
            sqlstr.Append("Lne,")
            sqlstr.Append("Part,")
            sqlstr.Append("AAPI,")
            sqlstr.Append("Brand,")
            sqlstr.Append("Barcode,")
            sqlstr.Append("RefPartUID")
            sqlstr.Append(") VALUES (")

            ' Unlike CreateTempProductList, all rows go into a single INSERT with no 1000-row
            ' batching.
            For i = 0 To dtRefPart.Rows.Count - 1
                If i > 0 Then sqlstr.Append(",(")
                sqlstr.Append(Trim(Str(i)) & ",")
                sqlstr.Append(fnDlm(dtRefPart.Rows(i)("Part") & "", False) & ",")
                sqlstr.Append(fnDlm(dtRefPart.Rows(i)("AAPI") & "", False) & ",")
                sqlstr.Append(fnDlm(dtRefPart.Rows(i)("Brand") & "", False) & ",")
                sqlstr.Append(fnDlm(dtRefPart.Rows(i)("Barcode") & "", False) & ",")
                sqlstr.Append("0")
                sqlstr.Append(")")
            Next
            sqlstr.Append(cmdSep)

            strUpdate = sqlstr.ToString
            sqlstr.Clear()
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Recomputes FwdIEQty, FwdIEVal, FwdGIQty and FwdGIVal on the Product records of the Access
    ''' database at dbLocation from stock transactions due after dxDate, returning 'Success' or '!'
    ''' followed by the error text.
    ''' </summary>
    Friend Function RebalanceProducts(ByVal dxDate As String, ByVal dbLocation As String) As String
        Dim t As Integer = 0
        ' dbLocation is normalised to a folder ending in '\'. A '.' means the application folder,
        ' and './a/b' becomes that folder plus 'a\b'. A name without a backslash has its dots
        ' turned into backslashes, with a leading '\' added if it had no dot: 'data.sub' gives
        ' 'data\sub\' and 'data' gives '\data\'. An empty value falls back to c:\pbsvb.
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If

            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation &= "\"
        Dim dbBase As Access.Dao.Database
        Dim rsProduct, rsStktrans, rsBuffer As Access.Dao.Recordset
        ' The database is opened outside the Try, so a failure here reaches the caller as an
        ' exception rather than a '!' result.
        dbBase = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
        Try
            rsBuffer = dbBase.OpenRecordset("Select Activated999 from Businfo")
            ' Activated999 decides whether transactions come from PBO.Stktrans or PBS.Stktrans;
            ' the query text is then passed through setDBOpenString together with the folder.
            Dim is999 As Boolean = rsBuffer.Fields("Activated999").Value
            rsBuffer.Close()
            rsProduct = dbBase.OpenRecordset("Product")
            ' Seek below needs this table recordset with the Part index set, so each transaction
            ' can be matched on its part value.
            rsProduct.Index = "Part"

            Dim dx As Date
            Dim srchstr As String
            ' CDate runs inside the Try, so an unparseable dxDate yields a '!' result; the date is
            ' written as an Access #dd/MMM/yyyy# literal and only transactions strictly later than
            ' that day are read.
            dx = CDate(dxDate)
            If is999 Then
                srchstr = "Select * from PBO.Stktrans"
            Else
                srchstr = "Select * from PBS.Stktrans"
            End If
            srchstr &= " where DueDate >#" & Format(dx, "dd/MMM/yyyy") & "#"
            srchstr &= " order by DueDate"
            srchstr = setDBOpenString(srchstr, dbLocation)
            rsStktrans = dbBase.OpenRecordset(srchstr)
            ' Totals are reset whenever there are products, also when no transaction is later.
            If rsProduct.RecordCount > 0 Then
                rsProduct.MoveFirst()
                While rsProduct.EOF = False
                    EditRec(rsProduct)
                    rsProduct.Fields("FwdIEQTY").Value = 0
                    rsProduct.Fields("FwdIEVal").Value = 0
                    rsProduct.Fields("FwdGIQTY").Value = 0
                    rsProduct.Fields("FwdGIVal").Value = 0
                    UpdateRec(rsProduct)
                    rsProduct.MoveNext()
                End While
                ' Transactions are read only when at least one product exists, and a transaction
                ' whose part finds no product is skipped.
                If rsStktrans.RecordCount > 0 Then
                    rsStktrans.MoveFirst()
                    While rsStktrans.EOF = False
                        rsProduct.Seek("=", rsStktrans.Fields("Part").Value & "")
                        If rsProduct.NoMatch = False Then
                            EditRec(rsProduct)
                            ' Val on the field text makes a null total, quantity or cost count as
                            ' 0. For IE and TI, Supp is added to the IE quantity and Supp times
                            ' Cost to the IE value, so Supp 5 at Cost 2 adds 5 and 10.
                            If (rsStktrans.Fields("Trntype").Value & "" = "IE" Or rsStktrans.Fields("Trntype").Value & "" = "TI") Then
                                rsProduct.Fields("FwdIEQty").Value = Val(rsProduct.Fields("FwdIEQty").Value & "") + Val(rsStktrans.Fields("Supp").Value & "")
                                rsProduct.Fields("FwdIEVal").Value = Val(rsProduct.Fields("FwdIEVal").Value & "") + Val(rsStktrans.Fields("Supp").Value & "") * Val(rsStktrans.Fields("Cost").Value & "")
                            End If
                            ' GI and ST both add to the GI totals, valued at Price rather than
                            ' Cost: Supp 3 at Price 4 adds 3 to FwdGIQty and 12 to FwdGIVal.
                            If rsStktrans.Fields("Trntype").Value & "" = "GI" Then
                                rsProduct.Fields("FwdGIQty").Value = Val(rsProduct.Fields("FwdGIQty").Value & "") + Val(rsStktrans.Fields("Supp").Value & "")
                                rsProduct.Fields("FwdGIVal").Value = Val(rsProduct.Fields("FwdGIVal").Value & "") + Val(rsStktrans.Fields("Supp").Value & "") * Val(rsStktrans.Fields("Price").Value & "")
                            End If
                            If rsStktrans.Fields("Trntype").Value & "" = "ST" Then
                                rsProduct.Fields("FwdGIQty").Value = Val(rsProduct.Fields("FwdGIQty").Value & "") + Val(rsStktrans.Fields("Supp").Value & "")
                                rsProduct.Fields("FwdGIVal").Value = Val(rsProduct.Fields("FwdGIVal").Value & "") + Val(rsStktrans.Fields("Supp").Value & "") * Val(rsStktrans.Fields("Price").Value & "")
                            End If
                            ' Each matched transaction is saved at once, so a later transaction
                            ' for the same part builds on the updated totals after its Seek.
                            UpdateRec(rsProduct)
                        End If
                        rsStktrans.MoveNext()
                    End While
                End If
            End If
            ' Recordsets are closed only on the success path; the Catch closes just the database.
            rsProduct.Close()
            rsStktrans.Close()
            dbBase.Close()
            Return Trim("Success")
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If t = -1 Then
                DBEngine.Rollback()
            End If
            dbBase.Close()
            ' A leading '!' separates an error result from 'Success'.
            Return "!" & ex.Message
        End Try
    End Function

End Class
