' Builds an HTML order confirmation and loads query results from a password-protected Access
' database into ADO.NET DataSets. GetDS runs a SQL string through DAO, turns each recordset field
' into a typed DataColumn and copies every record into one DataTable. createHTMLBody reads the
' company header from the first row of dsInfo. It reads the order header, addresses and totals
' from the first row of dsPbstrans, and one line item from each row of the first table in
' dsStktrans, concatenating nested tables into a single string. Both methods log failures through
' PBS.LogError and return a fallback value instead of throwing.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Net.Mail
Imports GemBox.Spreadsheet
Partial Public Class JalneRio
    ''' <summary>
    ''' Returns the HTML, or "" when dsStktrans has no tables, or "!" followed by the exception
    ''' message on any failure, so a leading "!" marks an error. dsInfo and dsPbstrans must each
    ''' have a first table with at least one row, because only Rows(0) is read; a missing row or
    ''' column throws and ends up in the Catch. The whole layout sits inside one outer whitesmoke
    ''' table of a single cell, which is closed at the end.
    ''' </summary>
    Friend Function createHTMLBody(ByVal dsPbstrans As DataSet, ByVal dsStktrans As DataSet, dsInfo As DataSet) As String
        Try
            Dim totQty As Double = 0
            Dim strHTML As String = ""
            ' Only the line-item DataSet decides whether anything is built. dsInfo and dsPbstrans
            ' are not checked, so an empty table there raises an exception that the Catch turns
            ' into the "!" result.
            If dsStktrans.Tables.Count > 0 Then

                Dim dtStktrans As DataTable = dsStktrans.Tables(0)
                strHTML = ""
                strHTML += "<table bgcolor='whitesmoke'  style='border:1px solid silver;' >"
                strHTML += " <tr>"
                strHTML += " <td>"

                strHTML += "<table style='border:0px solid silver;' >"
                strHTML += "<tr >"
                strHTML += "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:15pt; color:black' align='center'>"
                ' Appending "" converts the field value to a string before Trim. The same pattern
                ' is used for most text fields below.
                strHTML += Trim(dsInfo.Tables(0).Rows(0).Item("Name") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                strHTML += Trim(dsInfo.Tables(0).Rows(0).Item("Address1") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr >"
                strHTML += "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                ' Unlike the invoice and delivery addresses below, the company's second and third
                ' address lines share one centred row, joined by a single space.
                strHTML += Trim(dsInfo.Tables(0).Rows(0).Item("Address2") & "") & " " & Trim(dsInfo.Tables(0).Rows(0).Item("Address3") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr >"
                strHTML += "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:14pt; color:black' align='right'>"
                strHTML += "Order Confirmation"
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "</table>"
                strHTML += "</br>"
                ' Two white boxes sit side by side, the invoice address and then the delivery
                ' address. Each is preceded by a narrow bordered spacer cell, 5px and 10px wide.
                strHTML += "<table  >"
                strHTML += "<tr>"
                strHTML += "<td style = 'width:5px;border:1px solid silver;'>"
                strHTML += ""
                strHTML += "</td>"
                strHTML += "<td bgcolor='white' style = 'width:270px;border:1px solid silver; font-family:Arial; padding:5px 5px 5px 25px;'>"
                strHTML += "<table  >"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += "Invoice To:"
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                ' The billing name and address come from the order row's Name and Address1-3
                ' columns. The delivery block reads the separate DelNme and DelAd1-3 columns, so
                ' the two addresses can differ.
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("Name") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("Address1") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("Address2") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("Address3") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "</table>"
                strHTML += "</td>"
                strHTML += "<td style = 'width:10px;border:1px solid silver;'>"
                strHTML += ""
                strHTML += "</td>"
                strHTML += "<td bgcolor='white' style = 'width:270px;border:1px solid silver; font-family:Arial; padding:5px 5px 5px 25px;'>"
                strHTML += "<table  >"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += "Deliver To:"
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("DelNme") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("DelAd1") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("DelAd2") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "<tr>"
                strHTML += "<td>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("DelAd3") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "</table>"
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "</table>"
                strHTML += "</br>"

                ' The order header has one silver heading row and one white value row. Their cells
                ' use the same order and widths so each value sits under its heading. Note that
                ' the Date heading is filled from the DueDate column.
                strHTML += "<table style='border:1px solid silver;' >"
                strHTML += "<tr bgcolor='Silver'>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                strHTML += "CustCode"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black;' align='center'>"
                strHTML += "Bill To"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += "Date"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += "Order No."
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += "Reference"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += "PackSlip"
                strHTML += "</td>"
                strHTML += "<td style='border-right:0px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += "S/P"
                strHTML += "</td>"
                strHTML += "</tr>"


                strHTML += "<tr bgcolor='White'>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("CustCode") & "")
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black;' align='center'>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("BillTo") & "")
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("DueDate") & "")
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                ' OrderNo is appended as it is, without the Trim and "" pattern used for the
                ' neighbouring fields.
                strHTML &= dsPbstrans.Tables(0).Rows(0).Item("OrderNo")
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("Reference") & "")
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("PackSlip") & "")
                strHTML += "</td>"
                strHTML += "<td style='border-right:0px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += Trim(dsPbstrans.Tables(0).Rows(0).Item("SalesMan") & "")
                strHTML += "</td>"
                strHTML += "</tr>"
                strHTML += "</table>"
                strHTML += "</br>"


                ' The line-item grid is a navy header row followed by one row per record of the
                ' first dsStktrans table. The widths set here must match those used inside the
                ' loop so the columns line up.
                strHTML += "<table style='border:1px solid silver;' >"
                strHTML += "<tr bgcolor='navy'>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:100px; font-family:Arial; font-size:11pt; color:white' >"
                strHTML += "Part"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:200px; font-family:Arial; font-size:11pt; color:white'>"
                strHTML += "Description"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTML += "Qty"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTML += "RefPrice"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:30px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTML += "Disc"
                strHTML += "</td>"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTML += "Price"
                strHTML += "</td>"
                strHTML += "<td style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTML += "Total"
                strHTML += "</td>"
                strHTML += "</tr>"

                ' Rows alternate background by index parity: x = 0, 2, 4 get white and x = 1, 3
                ' get whitesmoke. An empty table yields the header row with no item rows.
                For x As Integer = 0 To dtStktrans.Rows.Count - 1
                    If x Mod 2 = 0 Then
                        strHTML += "<tr bgcolor='white'>"
                    Else
                        strHTML += "<tr bgcolor='whitesmoke'>"
                    End If

                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:100px; font-family:Arial; font-size:11pt;' >"
                    strHTML &= dtStktrans.Rows(x).Item("Part")
                    strHTML += "</td>"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:200px; font-family:Arial; font-size:11pt;'>"
                    strHTML &= dtStktrans.Rows(x).Item("Desc")
                    strHTML += "</td>"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;' align='center'>"
                    ' The Qty column is filled from the Supp field. Val parses the value as a
                    ' number, and "###,##0" rounds it to a whole number with thousands separators:
                    ' 1500 becomes "1,500" and 2.6 becomes "3".
                    strHTML += Val(dtStktrans.Rows(x).Item("Supp")).ToString("###,##0")
                    strHTML += "</td>"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' "###,##0.#0" always shows two decimals because the last fraction placeholder
                    ' is 0: 1234.5 gives "1,234.50" and 0 gives "0.00". Price, Nett and every
                    ' total below use the same format.
                    strHTML += Val(dtStktrans.Rows(x).Item("RefPrice")).ToString("###,##0.#0")
                    strHTML += "</td>"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:30px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' The comparison with "" is true only for a non-blank discount, which is
                    ' printed as text. A blank discount gets a line break instead, so the cell is
                    ' never left empty.
                    If Trim(dtStktrans.Rows(x).Item("Disc") & "") > "" Then
                        strHTML += Trim(dtStktrans.Rows(x).Item("Disc") & "")
                    Else
                        strHTML += "</br>"
                    End If
                    strHTML += "</td>"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    strHTML += Val(dtStktrans.Rows(x).Item("Price")).ToString("###,##0.#0")
                    strHTML += "</td>"
                    strHTML += "<td style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' The Total column shows the row's Nett field as stored. It is not computed
                    ' here from Qty, Price or Disc.
                    strHTML += Val(dtStktrans.Rows(x).Item("Nett")).ToString("###,##0.#0")
                    strHTML += "</td>"
                    strHTML += "</tr>"

                Next
                strHTML += "</table>"

                ' Each totals row has a wide left cell, a label cell and a right-aligned white
                ' value cell. Only the first row's left cell carries content, the order's Message;
                ' the later rows put a line break there.
                strHTML += "<table style='border:0px solid silver;' >"
                strHTML += "<tr >"
                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                ' Message is appended without Trim and is followed by a line break.
                strHTML = strHTML & dsPbstrans.Tables(0).Rows(0).Item("Message") & "</br>"
                strHTML += "</td>"

                strHTML += "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTML += "SubTotal"
                strHTML += "</td>"

                strHTML += "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                ' SubTotal, Freight, GST and Total are all read from the order row as stored; none
                ' of them is summed from the line items.
                strHTML += Val(dsPbstrans.Tables(0).Rows(0).Item("SubTotal")).ToString("###,##0.#0")
                strHTML += "</td>"
                strHTML += "</tr>"


                ' The flag is set to True just before the test, so the Freight, GST and TOTAL rows
                ' are always emitted. The totals table is closed after the If in either case.
                Dim oldMethod As Boolean = True

                If oldMethod = True Then

                    strHTML += "<tr >"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    strHTML += "</br>"
                    strHTML += "</td>"

                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    strHTML += "Freight"
                    strHTML += "</td>"

                    strHTML += "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    strHTML += Val(dsPbstrans.Tables(0).Rows(0).Item("Freight")).ToString("###,##0.#0")
                    strHTML += "</td>"
                    strHTML += "</tr>"

                    strHTML += "<tr >"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    strHTML += "</br>"
                    strHTML += "</td>"

                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    strHTML += "GST"
                    strHTML += "</td>"

                    strHTML += "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    strHTML += Val(dsPbstrans.Tables(0).Rows(0).Item("GST")).ToString("###,##0.#0")
                    strHTML += "</td>"
                    strHTML += "</tr>"

                    strHTML += "<tr >"
                    strHTML += "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    strHTML += "</br>"
                    strHTML += "</td>"

                    strHTML += "<td  style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    strHTML += "TOTAL"
                    strHTML += "</td>"

                    strHTML += "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    strHTML += Val(dsPbstrans.Tables(0).Rows(0).Item("Total")).ToString("###,##0.#0")
                    strHTML += "</td>"
                    strHTML += "</tr>"

                End If
                ' Tags close in reverse order of opening: first the totals table, then the cell,
                ' row and table of the outer whitesmoke wrapper opened at the start.
                strHTML += "</table>"
                strHTML += " </td>"
                strHTML += " </tr>"
                strHTML += "</table>"

            End If
            Return strHTML
        Catch ex As Exception
            ' The log entry names the class and this method. The return value carries the same
            ' message behind a "!" prefix, which callers can test to tell an error from HTML.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs strSQL against the Access database at path db and returns a DataSet holding one table
    ''' named SrchTbl, with a column per recordset field and a row per record. On failure it logs
    ''' the error and returns whatever DataSet exists at that moment. That DataSet has no tables if
    ''' the error came before the table was added, and may have a partly filled table if it came
    ''' during row copying.
    ''' </summary>
    Friend Function GetDS(ByVal strSQL As String, db As String, SrchTbl As String) As DataSet


        Dim dsPBS As New DataSet
        Dim tab1 As New DataTable("ServerMessage")
        Dim ColSuccess As DataColumn = New DataColumn("Success", GetType(System.Boolean))
        Dim colNote As DataColumn = New DataColumn("Note", GetType(System.String))
        Dim colSQL As DataColumn = New DataColumn("SQL", GetType(System.String))
        Dim colRecords As DataColumn = New DataColumn("Records", GetType(System.Int32))
        Dim DbPw As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim tabp As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try


            ' The second and third arguments open the file non-exclusively (False) and read-only
            ' (True), and the password goes in the connect string. Both DAO objects are kept in
            ' variables declared outside the Try so the Catch can close them.
            DbPw = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            tabp = DbPw.OpenRecordset(strSQL)

            ' Moving to the last record and back makes RecordCount report the full number of
            ' records, since DAO otherwise counts only the records it has read so far. That count
            ' names the DataSet below: 3 records give "dsPBS3" and none gives "dsPBS0".
            If tabp.RecordCount > 0 Then
                tabp.MoveLast()

                tabp.MoveFirst()

            End If
            Dim dsName As String = "dsPBS" & tabp.RecordCount.ToString
            dsPBS = New DataSet(dsName)

            Dim dtSearch As New DataTable(SrchTbl)
            ' Column types follow each field's DAO type code. Code 8 gives DateTime, codes 4 to 7
            ' give Double, code 1 gives Boolean, and any other code keeps the String default.
            ' Columns appear in the field order of the query.
            For Each fld As Microsoft.Office.Interop.Access.Dao.Field In tabp.Fields
                Dim dType As Integer = fld.Type
                Dim sName As String = fld.Name
                Dim NewColumn As New DataColumn(sName)
                NewColumn.DataType = System.Type.GetType("System.String")

                If tabp.Fields(sName).Type = 8 Then
                    NewColumn.DataType = System.Type.GetType("System.DateTime")
                Else
                    If tabp.Fields(sName).Type = 4 Or
                        tabp.Fields(sName).Type = 5 Or
                        tabp.Fields(sName).Type = 6 Or
                        tabp.Fields(sName).Type = 7 Then
                        NewColumn.DataType = System.Type.GetType("System.Double")
                    Else
                        If tabp.Fields(sName).Type = 1 Then
                            NewColumn.DataType = System.Type.GetType("System.Boolean")
                        End If
                    End If
                End If

                NewColumn.ColumnName = sName

                dtSearch.Columns.Add(NewColumn)


            Next

            dsPBS.Tables.Add(dtSearch)


            Dim tCount As Integer = 0
            ' Rows are copied only when the query returned records. With no records the table
            ' still has all its columns but no rows.
            If tabp.RecordCount > 0 Then
                tabp.MoveFirst()


                Do While Not tabp.EOF
                    tCount += 1

                    Dim NewRow As DataRow = dtSearch.NewRow()

                    For Each fld As Microsoft.Office.Interop.Access.Dao.Field In tabp.Fields
                        Dim sName As String = fld.Name
                        ' Each field value is copied by name into the matching column, and the
                        ' DataColumn converts it to the column's type. A value that cannot be
                        ' converted raises an exception that stops the load and goes to the Catch.
                        NewRow(sName) = tabp.Fields(sName).Value
                    Next

                    dtSearch.Rows.Add(NewRow)


                    ' MoveNext advances the recordset until EOF; without it the loop would never
                    ' leave the first record.
                    tabp.MoveNext()

                Loop

            Else

            End If

            ' The recordset is closed before the database that owns it.
            tabp.Close()
            DbPw.Close()
            Return dsPBS


        Catch ex As Exception
            ' The error is logged twice: once under the class and method name, and once with the
            ' SQL text. Then each DAO object that was opened before the failure is closed, in the
            ' same recordset-then-database order as the normal path.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Dim sM As String = ex.Message
            PBS.LogError("Function:getDS sql=" & strSQL, ex.Message)
            If tabp IsNot Nothing Then tabp.Close()
            If DbPw IsNot Nothing Then DbPw.Close()


            Return dsPBS

        End Try

    End Function


End Class
