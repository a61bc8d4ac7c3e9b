' Builds an HTML order confirmation from sales order data, and copies the results of a query
' against an Access database into an ADO.NET DataSet through DAO. createHTMLBody reads the first
' row of the company-info table and the first row of the order-header table, plus every row of the
' lines table, and concatenates nested HTML tables: company heading, invoice and delivery address
' panels, a header strip, the line grid and a totals block. GetDS opens the database read-only
' with the password in dbPwd, creates one column per recordset field with a type chosen from the
' DAO field type code, then copies every record into the table. Both methods catch their own
' exceptions and log them through PBS.LogError. createHTMLBody then returns "!" plus the message,
' and GetDS returns whatever dataset it had built so far. The tables a caller passes to
' createHTMLBody must carry the column names it reads.
Imports System.Data.Odbc
Imports System.Reflection
Imports Microsoft.Office.Interop

''' <summary>
''' Sql Edition
''' </summary>
Partial Public Class WelriNia

    ''' <summary>
    ''' Format HTML body for Lanriria. Object Designer Format.
    ''' </summary>
    ''' <param name="dsPbstrans">Input sales dataset</param>
    ''' <param name="dsStktrans">Lines dataset</param>
    ''' <param name="dsInfo">Company info dataset</param>
    ''' <returns>HTML formated string</returns>
    ''' <remarks></remarks>
    Friend Function createHTMLBody(ByVal dsPbstrans As DataSet, dsStktrans As DataSet, dsInfo As DataSet) As String


        ' Any exception while building, such as a missing column or an empty company or header
        ' table, is caught below rather than thrown. Success output always starts with "<table",
        ' so a leading "!" is how a caller tells a failure from HTML.
        Try
            ' i indexes the line rows, and its parity picks the alternating row background in the
            ' grid.
            Dim i As Integer

            Dim dblTotal As Double = 0.0
            Dim strMsg As String = ""

            ' Only the lines dataset is checked, and only for having a table. With no tables the
            ' method returns an empty string. A lines table with zero rows still yields a full
            ' document with an empty grid. dsInfo and dsPbstrans are not checked, so each must
            ' have a first table with at least one row, or the indexing throws into the Catch.
            If dsStktrans.Tables.Count > 0 Then
                Dim tblLine As DataTable = dsStktrans.Tables(0)
                Dim strHTMLBody As String = ""
                '''''''''''''''
                strHTMLBody = ""
                ' The whole document sits in one outer whitesmoke table with a single cell, which
                ' is closed only after the totals. Every section added in between must therefore
                ' close its own tables or the layout breaks.
                strHTMLBody = strHTMLBody & "<table bgcolor='whitesmoke'  style='border:1px solid silver;' >"
                strHTMLBody = strHTMLBody & " <tr>"
                strHTMLBody = strHTMLBody & " <td>"

                strHTMLBody = strHTMLBody & "<table style='border:0px solid silver;' >"
                strHTMLBody = strHTMLBody & "<tr >"
                strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:15pt; color:black' align='center'>"
                ' Appending "" before Trim converts the field with the VB & operator, so a null
                ' field prints blank instead of failing. The same idiom guards each trimmed text
                ' field below.
                strHTMLBody = strHTMLBody & Trim(dsInfo.Tables(0).Rows(0)("Name") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                strHTMLBody = strHTMLBody & Trim(dsInfo.Tables(0).Rows(0)("Address1") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr >"
                strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                ' Address2 and Address3 share one centred line joined by a space. If both are
                ' blank, the row holds just that space.
                strHTMLBody = strHTMLBody & Trim(dsInfo.Tables(0).Rows(0)("Address2") & "") & " " & Trim(dsInfo.Tables(0).Rows(0)("Address3") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"

                strHTMLBody = strHTMLBody & "<tr >"
                ' This row is right-aligned inside the 590px heading table, so the fixed caption
                ' sits under the centred company lines at the right edge.
                strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:14pt; color:black' align='right'>"
                strHTMLBody = strHTMLBody & "Order Confirmation"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "</table>"

                ' Used as a spacer between sections. The same tag also fills otherwise empty cells
                ' further down so they keep their height.
                strHTMLBody = strHTMLBody & "</br>"

                '''
                ''''''Company info
                strHTMLBody = strHTMLBody & "<table  >"
                strHTMLBody = strHTMLBody & "<tr>"
                ' The empty 5px and 10px bordered cells act as a left margin and a gutter around
                ' the two 270px address panels.
                strHTMLBody = strHTMLBody & "<td style = 'width:5px;border:1px solid silver;'>"
                strHTMLBody = strHTMLBody & ""
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td bgcolor='white' style = 'width:270px;border:1px solid silver; font-family:Arial; padding:5px 5px 5px 25px;'>"
                strHTMLBody = strHTMLBody & "<table  >"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & "Invoice To:"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                ' The invoice panel reads Name and Address1 to Address3 from the header row. The
                ' delivery panel reads DelNme and DelAd1 to DelAd3 from that same row, so both
                ' addresses come from one record.
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("Name") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("Address1") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("Address2") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("Address3") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "</table>"

                strHTMLBody = strHTMLBody & "</td>"

                ' Gutter cell separating the invoice panel from the delivery panel.
                strHTMLBody = strHTMLBody & "<td style = 'width:10px;border:1px solid silver;'>"
                strHTMLBody = strHTMLBody & ""
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "<td bgcolor='white' style = 'width:270px;border:1px solid silver; font-family:Arial; padding:5px 5px 5px 25px;'>"
                strHTMLBody = strHTMLBody & "<table  >"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & "Deliver To:"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                ' Delivery fields use the same trim-and-blank-on-null handling as the invoice
                ' panel, so an empty delivery address leaves blank rows rather than dropping them.
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("DelNme") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("DelAd1") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("DelAd2") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "<tr>"
                strHTMLBody = strHTMLBody & "<td>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("DelAd3") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"
                strHTMLBody = strHTMLBody & "</table>"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"

                strHTMLBody = strHTMLBody & "</table>"
                strHTMLBody = strHTMLBody & "</br>"
                ''''''''''''

                strHTMLBody = strHTMLBody & "<table style='border:1px solid silver;' >"
                ' The header strip is a two-row table: a silver row of seven fixed captions, then
                ' a white row of seven header fields in the same order. A new column needs a cell
                ' in both rows with matching width.
                strHTMLBody = strHTMLBody & "<tr bgcolor='Silver'>"


                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                strHTMLBody = strHTMLBody & "CustCode"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black;' align='center'>"
                strHTMLBody = strHTMLBody & "Bill To"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & "Date"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & "Order No."
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & "Reference"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & "PackSlip"
                strHTMLBody = strHTMLBody & "</td>"


                ' The last cell in each row has a 0px right border so no line is drawn on the
                ' table's outer edge. Every table below follows the same pattern.
                strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & "S/P"
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "</tr>"

                strHTMLBody = strHTMLBody & "<tr bgcolor='White'>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                ' Each value cell copies the style of the caption cell above it, which keeps the
                ' two rows aligned at 90px per column and 60px for the last.
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("CustCode") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black;' align='center'>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("BillTo") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                ' The column captioned Date is filled from DueDate. Its value is turned into text
                ' by the & conversion, so a DateTime field shows in the current culture's default
                ' date format.
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("DueDate") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                ' OrderNo is concatenated without Trim, so any padding stored in the field is kept
                ' in the output.
                strHTMLBody = strHTMLBody & "" & dsPbstrans.Tables(0).Rows(0)("OrderNo")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("Reference") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("PackSlip") & "")
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & Trim(dsPbstrans.Tables(0).Rows(0)("SalesMan") & "")
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"

                strHTMLBody = strHTMLBody & "</table>"
                strHTMLBody = strHTMLBody & "</br>"
                '
                strHTMLBody = strHTMLBody & "<table style='border:1px solid silver;' >"
                ' In the line grid, the header widths are 100, 200, 60, 70, 30, 70 and 70 px,
                ' about 600 px in all. Each cell in the loop repeats its header's width so the
                ' columns line up.
                strHTMLBody = strHTMLBody & "<tr bgcolor='navy'>"

                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:100px; font-family:Arial; font-size:11pt; color:white' >"
                strHTMLBody = strHTMLBody & "Part"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:200px; font-family:Arial; font-size:11pt; color:white'>"
                strHTMLBody = strHTMLBody & "Description"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTMLBody = strHTMLBody & "Qty"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTMLBody = strHTMLBody & "RefPrice"
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:30px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTMLBody = strHTMLBody & "Disc"
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTMLBody = strHTMLBody & "Price"
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                strHTMLBody = strHTMLBody & "Total"
                strHTMLBody = strHTMLBody & "</td>"
                strHTMLBody = strHTMLBody & "</tr>"

                ' Rows are emitted in table order. i Mod 2 gives white for indexes 0, 2, 4 and
                ' whitesmoke for 1, 3, 5, so the first line is always white.
                For i = 0 To tblLine.Rows.Count - 1
                    If i Mod 2 = 0 Then
                        strHTMLBody = strHTMLBody & "<tr bgcolor='white'>"
                    Else
                        strHTMLBody = strHTMLBody & "<tr bgcolor='whitesmoke'>"
                    End If

                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:100px; font-family:Arial; font-size:11pt;' >"
                    ' Part and Desc are concatenated without Trim, unlike the header fields, so
                    ' padding in them is kept.
                    strHTMLBody = strHTMLBody & "" & tblLine.Rows(i)("Part")
                    strHTMLBody = strHTMLBody & "</td>"
                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:200px; font-family:Arial; font-size:11pt;'>"
                    strHTMLBody = strHTMLBody & "" & tblLine.Rows(i)("Desc")
                    strHTMLBody = strHTMLBody & "</td>"
                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;' align='center'>"
                    ' The Qty column shows the Supp field. Val turns the value into a Double,
                    ' giving 0 for text with no leading number. The format "###,##0" rounds to
                    ' whole units with group separators, so 1234.6 prints as "1,235".
                    strHTMLBody = strHTMLBody & Val(tblLine.Rows(i)("Supp")).ToString("###,##0")
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' "###,##0.#0" prints at least one integer digit and two decimals. For
                    ' example, 1234.5 becomes "1,234.50" and 0.456 becomes "0.46". Separators
                    ' follow the current culture.
                    strHTMLBody = strHTMLBody & Val(tblLine.Rows(i)("RefPrice")).ToString("###,##0.#0")
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:30px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' Disc is printed as stored text, without number formatting. Any non-blank
                    ' trimmed value passes the > "" test. A blank discount gets a line break so
                    ' the cell keeps its height.
                    If Trim(tblLine.Rows(i)("Disc") & "") > "" Then
                        strHTMLBody = strHTMLBody & Trim(tblLine.Rows(i)("Disc") & "")
                    Else
                        strHTMLBody = strHTMLBody & "</br>"
                    End If
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' No arithmetic is done here. The Total column shows the stored Nett field and
                    ' the footer shows stored header amounts, so the figures agree only if the
                    ' source data does.
                    strHTMLBody = strHTMLBody & Val(tblLine.Rows(i)("Price")).ToString("###,##0.#0")
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    strHTMLBody = strHTMLBody & Val(tblLine.Rows(i)("Nett")).ToString("###,##0.#0")
                    strHTMLBody = strHTMLBody & "</td>"
                    strHTMLBody = strHTMLBody & "</tr>"
                Next
                strHTMLBody = strHTMLBody & "</table>"

                ' The footer table uses a 497px left cell and two 70px cells, so the label and
                ' amount columns roughly sit under the Price and Total columns of the grid.
                strHTMLBody = strHTMLBody & "<table style='border:0px solid silver;' >"
                strHTMLBody = strHTMLBody & "<tr >"
                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                ' Message is appended untrimmed in the wide left cell of the SubTotal row. In the
                ' following rows that cell holds only a spacer.
                strHTMLBody = strHTMLBody & dsPbstrans.Tables(0).Rows(0)("Message") & "</br>"
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                strHTMLBody = strHTMLBody & "SubTotal"
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                ' SubTotal uses the same two-decimal format as the line amounts, so 0 prints as
                ' "0.00".
                strHTMLBody = strHTMLBody & Val(dsPbstrans.Tables(0).Rows(0)("SubTotal")).ToString("###,##0.#0")
                strHTMLBody = strHTMLBody & "</td>"

                strHTMLBody = strHTMLBody & "</tr>"

                ' The condition is the constant True, so the Freight, GST and TOTAL rows are
                ' always emitted, each showing "0.00" when its value is zero.
                If True Then
                    strHTMLBody = strHTMLBody & "<tr >"
                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    strHTMLBody = strHTMLBody & "</br>"
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    strHTMLBody = strHTMLBody & "Freight"
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    ' Freight, GST and Total each come from a field of the header row, and Val
                    ' turns them into numbers first.
                    strHTMLBody = strHTMLBody & Val(dsPbstrans.Tables(0).Rows(0)("Freight")).ToString("###,##0.#0")
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "</tr>"
                    strHTMLBody = strHTMLBody & "<tr >"
                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    strHTMLBody = strHTMLBody & "</br>"
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    strHTMLBody = strHTMLBody & "GST"
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    strHTMLBody = strHTMLBody & Val(dsPbstrans.Tables(0).Rows(0)("GST")).ToString("###,##0.#0")
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "</tr>"
                    strHTMLBody = strHTMLBody & "<tr >"
                    strHTMLBody = strHTMLBody & "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    strHTMLBody = strHTMLBody & "</br>"
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td  style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    strHTMLBody = strHTMLBody & "TOTAL"
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    ' TOTAL is printed from the stored Total field, not from SubTotal plus Freight
                    ' plus GST.
                    strHTMLBody = strHTMLBody & Val(dsPbstrans.Tables(0).Rows(0)("Total")).ToString("###,##0.#0")
                    strHTMLBody = strHTMLBody & "</td>"

                    strHTMLBody = strHTMLBody & "</tr>"
                End If

                ' Closes the totals table. The three lines that follow close the single cell, row
                ' and table opened at the start of the body.
                strHTMLBody = strHTMLBody & "</table>"
                '''''''''''''''
                strHTMLBody = strHTMLBody & " </td>"
                strHTMLBody = strHTMLBody & " </tr>"
                strHTMLBody = strHTMLBody & "</table>"
                '''''''''''''
                Return strHTMLBody
            Else
                Return ""
            End If
        Catch ex As Exception
            ' The log entry names the runtime class and this method. The caller gets "!" plus the
            ' exception message in place of HTML.
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Execute sql query according to the database and search target/table, store output to dataset. 
    ''' </summary>
    ''' <param name="strSQL">Sql query string</param>
    ''' <param name="db">Database e.g. IBCbyCust</param>
    ''' <param name="SrchTbl">Search table/target</param>
    ''' <returns>Result dataset</returns>
    ''' <remarks></remarks>
    Friend Function GetDS(ByVal strSQL As String, ByVal db As String, ByVal SrchTbl As String) As DataSet
        ' rtnDS is replaced once the record count is known. If a failure happens before that, the
        ' Catch returns this empty DataSet with no tables. If it happens later, the Catch returns
        ' the named dataset holding the rows copied so far.
        Dim rtnDS As New DataSet
        Dim myTB As DataTable
        Dim myDR As DataRow
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim wsp As Microsoft.Office.Interop.Access.Dao.Workspace
        Dim fld As Microsoft.Office.Interop.Access.Dao.Field
        Dim o As Microsoft.Office.Interop.Access.Dao.Field
        Dim myDC As DataColumn
        Dim strFld As String
        Dim intCol As Integer
        Dim iRow As Integer

        'Message Header
        Dim dtMessageHdr As New DataTable("ServerMessage")
        Dim dcMHSucess As New DataColumn("Success", System.Type.GetType("System.Boolean"))
        Dim dcMHNote As New DataColumn("Note", System.Type.GetType("System.String"))
        Dim dcMHSql As New DataColumn("SQL", System.Type.GetType("System.String"))
        Dim dcMHCount As New DataColumn("Records", System.Type.GetType("System.Int32"))
        ' db2 is set to Nothing before the Try so the Catch can hand it to closeDB even when
        ' OpenDatabase failed before assigning it.
        Dim db2 As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try
            Dim dblType As Integer
            Dim strName As String
            Dim strDS As String
            ' The call opens the database non-exclusively (False) and read-only (True). The
            ' password goes in the connect string built from dbPwd.
            db2 = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            rs = db2.OpenRecordset(strSQL)
            ' A DAO RecordCount read before moving to the last record may count only the records
            ' visited so far. MoveLast then MoveFirst makes it the full count. The moves are
            ' skipped when the count is zero, because an empty recordset has no current record.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If
            ' The dataset name carries the row count, so a query returning 25 records yields a
            ' dataset named "dsPBS25".
            strDS = "dsPBS" & rs.RecordCount.ToString
            rtnDS = New DataSet(strDS)

            ' The only table takes the search-target name, so callers can reach it either by
            ' SrchTbl or as Tables(0).
            myTB = New DataTable(SrchTbl)
            For Each o In rs.Fields
                'It will set the Datatypes to match Access
                dblType = o.Type
                strName = o.Name
                myDC = New DataColumn(strName)
                ' Columns default to String, and only the type codes tested below change that.
                ' Codes 4 to 7 all become Double, 8 becomes DateTime and 1 becomes Boolean. Any
                ' other code, such as 2, 3 or 10, gives a String column holding the value as text.
                myDC.DataType = System.Type.GetType("System.String")
                If rs.Fields(strName).Type = 8 Then   'DB_Date
                    myDC.DataType = System.Type.GetType("System.DateTime")
                ElseIf rs.Fields(strName).Type = 4 Or
                        rs.Fields(strName).Type = 5 Or
                        rs.Fields(strName).Type = 6 Or
                        rs.Fields(strName).Type = 7 Then  'DB_Double
                    myDC.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(strName).Type = 1 Then
                    myDC.DataType = System.Type.GetType("System.Boolean")
                End If
                myDC.ColumnName = strName
                myTB.Columns.Add(myDC)
            Next

            ' The table is attached before any rows are copied, so a failure mid-copy still leaves
            ' it in the returned dataset with the rows added so far.
            rtnDS.Tables.Add(myTB)

            iRow = 0
            ' The cursor is moved back to the first record before copying. The loop then reads
            ' until EOF, so it adds exactly one DataRow per DAO record.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()

                While rs.EOF = False
                    iRow = iRow + 1
                    myDR = myTB.NewRow

                    For Each fld In rs.Fields
                        strName = fld.Name
                        ' Each field is copied by name into the matching column, and the DataRow
                        ' converts the value to that column's type. A value the column cannot
                        ' accept throws, which jumps to the Catch.
                        myDR(strName) = rs.Fields(strName).Value
                    Next
                    myTB.Rows.Add(myDR)
                    rs.MoveNext()
                End While
            Else
            End If

            ' On success the recordset is closed before its database. On failure the Catch closes
            ' both through closeRS and closeDB.
            rs.Close()
            db2.Close()
            Return rtnDS

        Catch ex As Exception
            ' The error is logged twice: once with the class and method name, and once with the
            ' SQL text, so the failing query appears in the log.
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            Dim strError As String = ex.Message
            PBS.LogError("Function:getDS sql=" & strSQL, ex.Message)
            closeRS(rs)
            closeDB(db2)
            ' The caller gets no exception, so an empty or partly filled dataset is the only
            ' failure signal from this method.
            Return rtnDS
        End Try
    End Function
End Class
