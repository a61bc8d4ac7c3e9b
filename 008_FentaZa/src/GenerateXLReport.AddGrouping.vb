' Supplies helpers for spreadsheet reports. It translates a chosen grouping field into an Access
' SQL expression and derives ratio columns from subtotal arrays using each column's formula. It
' also coerces loose values to text, numbers and booleans, and rolls product stock balances
' forward. RebalanceProducts reads stock transactions dated after a given day through NetObj, from
' a local database location or from a server, and accumulates them onto the caller's product
' table, which it keys by part for lookup. It then derives a closing quantity and value per
' product, reports progress through Report_Progress using the shared Args object, and signals
' failure with a table name starting with "!".
Option Compare Text

Imports System.Data.SqlClient
Imports System
Imports System.IO.Compression
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Web
Imports PeachOnlineServer
Imports System.Drawing.Imaging
Imports System.Web.UI.WebControls
Imports System.text.encoding
Imports System.Web.UI
Imports System.Text.RegularExpressions
Imports System.Data.Odbc
Imports System.Net.Mail
Imports Microsoft.Win32


Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Returns an Access SQL expression to group by, or an empty string when the name is not
    ''' listed. Code fields are often joined to a description with Access's &amp; operator, giving
    ''' labels like "code - name". The surrounding query must therefore join the table each
    ''' expression names, such as [group], subgroup, supplier, salesman, areas or gledger.
    ''' </summary>
    Public Function AddGrouping(ByVal grp1 As String) As String
        ' Parentheses are stripped so "Month(pbstrans.duedate)" arrives as
        ' "monthpbstrans.duedate", the last case below.
        grp1 = LCase(grp1).Replace("(", "").Replace(")", "")
        Dim grp As String = ""
        If grp1 = "product.part" Then
            grp = " Product.part & ' - ' & product.descr "
        ElseIf grp1 = "product.grpcode" Then
            grp = " Product.grpcode & ' - ' & [group].name "
        ElseIf grp1 = "product.subgroup" Then
            grp = " Product.subgroup & ' - ' & subgroup.name "
        ElseIf grp1 = "product.prefsupp" Then
            grp = " Product.prefsupp & ' - ' & supplier.name "
        ElseIf grp1 = "product.prefsupp2" Then
            grp = " Product.prefsupp2 & ' - ' & supplier.name "
        ElseIf grp1 = "product.location" Then
            grp = " Product.location "
        ElseIf grp1 = "product.codefield" Then
            grp = " Product.codefield "
        ElseIf grp1 = "product.category" Then
            grp = " Product.category "
        ElseIf grp1 = "customer.custcode" Then
            grp = " customer.custcode & ' - ' & customer.name "
        ElseIf grp1 = "customer.salesman" Then
            grp = " customer.salesman & ' - ' & salesman.name "
        ElseIf grp1 = "customer.area" Then
            grp = " customer.area & ' - ' & areas.name "
        ElseIf grp1 = "customer.courier" Then
            grp = " customer.courier "
        ElseIf grp1 = "customer.rptcode" Then
            grp = " customer.rptcode "
        ElseIf grp1 = "customer.mktcode" Then
            grp = " customer.mktcode "
        ElseIf grp1 = "customer.cycle" Then
            grp = " customer.cycle "
        ElseIf grp1 = "customer.pcode" Then
            grp = " customer.pcode "
        ElseIf grp1 = "customer.delpcode" Then
            grp = " customer.delpcode "
        ElseIf grp1 = "customer.priceas" Then
            grp = " customer.priceas "
        ElseIf grp1 = "customer.pricelvl" Then
            grp = " customer.pricelvl "
        ElseIf grp1 = "supplier.rptcode" Then
            grp = " supplier.rptcode "
        ElseIf grp1 = "supplier.cycle" Then
            grp = " supplier.cycle "
        ElseIf grp1 = "supplier.method" Then
            grp = " supplier.method "
        ElseIf grp1 = "supplier.pcode" Then
            grp = " supplier.pcode "
        ElseIf grp1 = "supplier.delpcode" Then
            grp = " supplier.delpcode "
        ElseIf grp1 = "supplier.glcode" Then
            grp = " supplier.glcode & ' - ' & gledger.name "
        ElseIf grp1 = "supplier.suppcode" Then
            grp = " supplier.suppcode & ' - ' & supplier.name"
        ElseIf grp1 = "pbstrans.custcode" Then
            grp = " pbstrans.custcode & ' - ' & customer.name "
        ElseIf grp1 = "pbstrans.billto" Then
            grp = " pbstrans.billto "
        ElseIf grp1 = "pbstrans.salesman" Then
            grp = " pbstrans.salesman & ' - ' & salesman.name "
        ElseIf grp1 = "pbstrans.courier" Then
            grp = " pbstrans.courier "
        ElseIf grp1 = "pbstrans.duedate" Or grp1 = "daily" Then
            grp = " pbstrans.duedate "
        ElseIf grp1 = "monthpbstrans.duedate" Then
            grp = " month(pbstrans.duedate) "
        End If
        Return grp
    End Function

    Public Function getSubTotalPercentage(ByVal fValue As String, ByVal subTotalVal() As Double, ByVal rowNo As Integer) As Double
        Try
            Dim Formula As String = colOrgFormula(rowNo)

            Dim returnPercentage As Double = 0
            Dim subvalue1 As Double = 0
            Dim fieldValue As Double = 0
            Dim fieldCount As Integer = 0
            ' Holds up to three matched values, which pass through String and back to Double for
            ' the division. A fourth match would index past the array and end in the Catch,
            ' returning 0.
            Dim fieldPointer(2) As String
            Dim x As Integer = 0

            For i As Integer = 0 To colField.Count - 1
                If Mid(colField(i), 1, 1) = "@" Then
                    Formula = Formula.Replace(colField(i), "{" & colField(i) & "}")
                End If
            Next

            ' Element 0 of the split is the text before the first brace, so matching starts at
            ' element 1.
            Dim strTemp() As String = xTrim(Formula).Replace(",", " ").Split("{")
            Dim fieldName As String = ""
            If strTemp.Length > 1 Then
                For f = 1 To strTemp.Length - 1
                    fieldName = strTemp(f).Split("}")(0)
                    For x = 0 To colField.Count - 1
                        If fieldName = colField(x) Then
                            fieldPointer(fieldCount) = subTotalVal(x)
                            fieldCount += 1
                            Exit For
                        End If
                    Next
                Next
                If fieldCount = 2 Then
                    If fieldPointer(0) <> 0 And fieldPointer(1) <> 0 Then
                        fieldValue = fieldPointer(0) / fieldPointer(1)
                    End If
                End If
                If fieldCount = 3 Then
                    If fieldPointer(1) <> 0 And fieldPointer(2) <> 0 Then
                        fieldValue = fieldPointer(1) / fieldPointer(2)
                    End If
                End If

            End If

            Return fieldValue

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Applies the same calculation to a grand-total array instead of a subtotal array.
    ''' </summary>
    Public Function getTotalPercentage(ByVal fvalue As String, ByVal totalVal() As Double, ByVal rowNo As Integer) As Double
        Dim percent As Double = 0
        percent = getSubTotalPercentage(fvalue, totalVal, rowNo)
        Return percent
    End Function

    ''' <summary>
    ''' Reads s two characters at a time, prefixes each pair with "1" and subtracts 70 from its
    ''' numeric value to get a character code. Digit pairs "00" to "99" therefore map to codes 30 to
    ''' 129. Any exception ends the loop and returns the characters built so far.
    ''' </summary>
    Public Function alphaX(ByVal s As String) As String
        Dim ss As Integer
        Dim res As String = ""
        Dim a As String
        Try
            For i As Integer = 1 To Len(s) Step 2
                ss = Val("1" & Mid(s, i, 2)) - 70
                res = res & Chr(ss)
            Next
        Catch ex As Exception
            a = ex.Message
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Blank, "0", "no" and "false", in any case and trimmed, give False; every other value,
    ''' including "n" or "off", gives True.
    ''' </summary>
    Public Function xTrue(ByVal s) As Boolean
        s = Trim(LCase(s & ""))
        If s = "" Then Return False
        If s = "0" Then Return False
        If s = "no" Then Return False
        If s = "false" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns "" for DBNull or on any failure, otherwise the value as text with outer spaces
    ''' removed.
    ''' </summary>
    Public Function xTrim(ByVal s) As String
        Try
            If IsDBNull(s) Then Return ""
            s = Trim(s & "")
            Return s
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Val reads only the leading numeric part, so "12abc" gives 12 and text without a leading
    ''' number gives 0.
    ''' </summary>
    Public Function xVal(ByVal s) As Double
        Try
            s = Val(s & "")
            Return s
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Swaps "&lt;" and "&amp;" for other characters so a SQL statement can sit in the sql= value
    ''' of the &amp;-separated request string without splitting into extra parameters.
    ''' </summary>
    Public Function fnWeb(ByVal s As String) As String
        s = s.Replace("<", "`").Replace("&", "^")
        Return s
    End Function

    Public Function RebalanceProducts(ByVal dxDate As String, ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal wheresql As String, ByVal formName As String, ByVal serverIP As String) As DataTable
        Dim ds As DataSet
        Dim dt As New DataTable
        Dim i As Integer
        Dim trnDate As New DateTime
        ' This conversion happens before the Try, so an unreadable date throws to the caller
        ' instead of producing a "!" table name.
        trnDate = dxDate

        ' The key on ProductPart makes Rows.Find work below; it is set outside the Try, so
        ' duplicate or null parts also throw to the caller.
        Dim pk(1) As DataColumn
        pk(0) = dtProduct.Columns("ProductPart")
        dtProduct.PrimaryKey = pk

        Args.Data = ""
        Args.DataFunction = "Generating Prior Balances..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName

        RaiseEvent Report_Progress("FentaZa", Args)

        Try
            Dim area As String = ""

            Dim sql As String = "Select id, trntype, part,fromarea, toarea, reference,supp,cost,price,nett, status" & _
            " from stktrans" & _
            " where duedate >#" & Format(trnDate, "dd/MMM/yyyy") & "#"

            ' When the filter names prodcsgn.area, the text between the first two single quotes
            ' after it becomes the area. For example, "prodcsgn.area = 'MAIN'" gives MAIN, and
            ' only transactions moving stock from or to that area are read.
            If wheresql > "" Then
                If InStr(wheresql, "prodcsgn.area", CompareMethod.Text) > 0 Then
                    Dim pos As Integer = InStr(wheresql, "prodcsgn.area", CompareMethod.Text)
                    Dim p1 As Integer = 0
                    Dim p2 As Integer = 0
                    For i = pos To Len(wheresql)
                        If Mid(wheresql, i, 1) = "'" Then
                            If p1 = 0 Then
                                p1 = i
                            Else
                                p2 = i
                                Exit For
                            End If
                        End If
                    Next
                    If p1 > 0 And p2 > 0 Then
                        area = Mid(wheresql, p1 + 1, p2 - p1 - 1)
                        sql = sql & " and (stktrans.fromarea = '" & area & "' or stktrans.toarea = '" & area & "')"
                    End If
                End If
            End If

            sql = sql & " order by Part"

            ' An empty serverIP reads from the local database location; otherwise the SQL goes to
            ' the server inside a request string. In both paths, a DataSetName starting with "!"
            ' carries an error and is rethrown so the Catch reports it.
            If serverIP = "" Then
                ds = NetObj.GetPBSData(sql, "stktrans", dbLocation, "", 0, False, "", "", False, "")
                If Mid(ds.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(ds.DataSetName)
                End If
                dt = ds.Tables(0)
            Else
                Dim sql1 As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(serverIP, sql1)
                If Mid(ds.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(ds.DataSetName)
                End If
                dt = ds.Tables(0)
            End If

            ' The forward totals are cleared first so accumulation starts from zero for every
            ' product.
            For i = 0 To dtProduct.Rows.Count - 1
                dtProduct.Rows(i).Item("productfwdieqty") = 0
                dtProduct.Rows(i).Item("productfwdieval") = 0
                dtProduct.Rows(i).Item("productfwdgiqty") = 0
                dtProduct.Rows(i).Item("productfwdgival") = 0
                dtProduct.Rows(i).Item("productclosingqty") = 0
                dtProduct.Rows(i).Item("productclosingqty") = 0
            Next

            For i = 0 To dt.Rows.Count - 1
                If i Mod 100 = 0 Then
                    Args.Data = i

                    If i = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName

                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                Dim part As String = Trim(dt.Rows(i).Item("part") & "")

                ' Blank parts and parts absent from the product table are skipped; type tests are
                ' case-insensitive under Option Compare Text.
                If part > "" Then
                    Dim row As DataRow = dtProduct.Rows.Find(part)
                    If Not IsNothing(row) Then
                        ' IE, TI and CC add Supp and Supp times cost; GI adds Supp and Supp times
                        ' price; ST adds Supp and its nett amount.
                        If dt.Rows(i).Item("Trntype") = "IE" Or _
                        dt.Rows(i).Item("Trntype") = "TI" Or _
                        dt.Rows(i).Item("Trntype") = "CC" Then
                            row.Item("productfwdieqty") = Val(row.Item("productfwdieqty") & "") + Val(dt.Rows(i).Item("supp") & "")
                            row.Item("productfwdieval") = Val(row.Item("productfwdieval") & "") + Val(dt.Rows(i).Item("supp") & "") * Val(dt.Rows(i).Item("cost") & "")
                        End If
                        If dt.Rows(i).Item("Trntype") = "GI" Then
                            row.Item("productfwdgiqty") = Val(row.Item("productfwdgiqty") & "") + Val(dt.Rows(i).Item("supp") & "")
                            row.Item("productfwdgival") = Val(row.Item("productfwdgival") & "") + Val(dt.Rows(i).Item("supp") & "") * Val(dt.Rows(i).Item("price") & "")
                        End If
                        If dt.Rows(i).Item("Trntype") = "ST" Then
                            row.Item("productfwdgiqty") = Val(row.Item("productfwdgiqty") & "") + Val(dt.Rows(i).Item("supp") & "")
                            row.Item("productfwdgival") = Val(row.Item("productfwdgival") & "") + Val(dt.Rows(i).Item("nett") & "")
                        End If

                        ' With an area set, BT transfers with status F leaving the area reduce the
                        ' GI totals, and those arriving raise them, valued at Supp times price.
                        If area <> "" Then
                            If dt.Rows(i).Item("Trntype") = "BT" And xTrim(dt.Rows(i).Item("Status")) = "F" Then
                                If UCase(dt.Rows(i).Item("FromArea") & "") = UCase(area) Then
                                    row.Item("productfwdgiqty") = Val(row.Item("productfwdgiqty") & "") - Val(dt.Rows(i).Item("supp") & "")
                                    row.Item("productfwdgival") = Val(row.Item("productfwdgival") & "") - Val(dt.Rows(i).Item("supp") & "") * Val(dt.Rows(i).Item("price") & "")
                                End If
                                If UCase(dt.Rows(i).Item("ToArea") & "") = UCase(area) Then
                                    row.Item("productfwdgiqty") = Val(row.Item("productfwdgiqty") & "") + Val(dt.Rows(i).Item("supp") & "")
                                    row.Item("productfwdgival") = Val(row.Item("productfwdgival") & "") + Val(dt.Rows(i).Item("supp") & "") * Val(dt.Rows(i).Item("price") & "")
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Closing quantity is stock on hand plus the IE total minus the GI total, so 10 on
            ' hand, 3 IE and 5 GI give 8. Value starts from the on-hand quantity times average
            ' cost. With an area, the prodcsgn quantity replaces the product one.
            For i = 0 To dtProduct.Rows.Count - 1
                If area = "" Then
                    dtProduct.Rows(i).Item("productclosingqty") = Val(dtProduct.Rows(i).Item("productinstkqty") & "") + Val(dtProduct.Rows(i).Item("productfwdieqty") & "") - Val(dtProduct.Rows(i).Item("productfwdgiqty") & "")
                    dtProduct.Rows(i).Item("productclosingval") = Val(dtProduct.Rows(i).Item("productinstkqty") & "") * Val(dtProduct.Rows(i).Item("productavecost") & "") + Val(dtProduct.Rows(i).Item("productfwdieval") & "") - Val(dtProduct.Rows(i).Item("productfwdgival") & "")
                Else
                    dtProduct.Rows(i).Item("productclosingqty") = Val(dtProduct.Rows(i).Item("prodcsgninstkqty") & "") + Val(dtProduct.Rows(i).Item("productfwdieqty") & "") - Val(dtProduct.Rows(i).Item("productfwdgiqty") & "")
                    dtProduct.Rows(i).Item("productclosingval") = Val(dtProduct.Rows(i).Item("prodcsgninstkqty") & "") * Val(dtProduct.Rows(i).Item("productavecost") & "") + Val(dtProduct.Rows(i).Item("productfwdieval") & "") - Val(dtProduct.Rows(i).Item("productfwdgival") & "")
                End If
            Next

            ' The key is dropped and nulls allowed again so the caller can add rows, such as
            ' totals, without a unique part.
            dtProduct.PrimaryKey = Nothing
            dtProduct.Columns("productpart").AllowDBNull = True

            Return dtProduct

        Catch ex As Exception
            ' On failure the same table comes back, possibly partly updated and still keyed, named
            ' "!" plus the message.
            dtProduct.TableName = "!" & ex.Message
            Return dtProduct
        End Try

    End Function


End Class
