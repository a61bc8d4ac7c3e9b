' Fills the product_ columns of a parts table with values looked up by part number. A one-column
' Part table is built from the input and given a column for each product_ field. It is sent either
' to a local pbs.mdb through GetXDS or, when a server address is given, to GetServerData as an
' encoded query string. Returned rows are paired with input rows by index and copied into the
' input table, which is returned.
Option Compare Text

Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports System.Drawing.Bitmap
Imports System.Data.OleDb
Imports GemBox.Spreadsheet

Partial Public Class GenerateReport
    Public Function getProductFields(ByVal dt As DataTable, ByVal ServerIP As String, ByVal pbsDB As String) As DataTable
        Dim dtnew As New DataTable
        ' The working copy is cut down to the Part column only; the name test ignores case under
        ' Option Compare Text.
        dtnew = dt.Copy
        Dim collabels As String
        Dim b As String
        Dim partn As Integer
        Dim rowvalarr As String
        For Each column As DataColumn In dt.Columns
            collabels = LCase(dtnew.Columns(column.ColumnName).ToString)
            If collabels <> "part" Then
                dtnew.Columns.Remove(column.ColumnName)
            End If
        Next
        Dim DS As New DataSet
        dtnew.TableName = "Product"
        For Each column As DataColumn In dt.Columns
            b = LCase(dt.Columns(column.ColumnName).ToString)
            If (InStr(b, "product_") > 0) Then
                ' The field name is the text after the first underscore, so product_desc adds
                ' desc, while product_unit_cost would add only unit.
                dtnew.Columns.Add(b.Split("_")(1))
            End If
        Next
        ' The local quantity is worked out from these two looked-up fields.
        If dt.Columns.Contains("product_localqty") Then
            If Not dtnew.Columns.Contains("instkqty") Then
                dtnew.Columns.Add("instkqty")
            End If
            If Not dtnew.Columns.Contains("custordqty") Then
                dtnew.Columns.Add("custordqty")
            End If
        End If
        rowvalarr = ""
        rowvalarr = NetObj.CreateDXFromDataTable(dtnew, 0)

        ' Swaps & and < in the encoded rows before they go into the query string, where & would
        ' split the parameters.
        rowvalarr = rowvalarr.Replace("&", "^")
        rowvalarr = rowvalarr.Replace("<", "`")
        Dim list1 As String = "Part"
        Dim list2 As String = ""
        If ServerIP = "" Then
            DS.Tables.Add(dtnew)
            DS = NetObj.GetXDS(DS, pbsDB & "\pbs.mdb", "Product", list1, list2)
        Else
            Dim params As String
            params = "f=GetXDX&dxData=" & rowvalarr & "&lcn=" & pbsDB & "&tablename=" & dtnew.TableName & "&index1=" & list1 & "&index2=" & list2
            DS = NetObj.GetServerData(ServerIP, params)
        End If
        Try
            ' Any exception ends the loop, and the table is returned with the rows filled so far.
            For partn = 0 To DS.Tables(0).Rows.Count - 1
                ' Skips a row when the returned part differs from the input part at the same
                ' index, or when the part sorts at or below ".", as a blank does.
                If Trim(DS.Tables(0).Rows(partn)("Part") & "") = dt.Rows(partn)("Part") And dt.Rows(partn)("Part") > "." Then
                    For Each column As DataColumn In dt.Columns
                        b = LCase(dt.Columns(column.ColumnName).ToString)
                        If (InStr(b, "product_") > 0) Then
                            Dim newval = DS.Tables(0).Rows(partn)(b.Split("_")(1))
                            If InStr(column.DataType.ToString, "Double") > 0 Then
                                newval = Val(DS.Tables(0).Rows(partn)(b.Split("_")(1)) & "")
                            End If
                            If InStr(b, "product_note") > 0 Then
                                ' Line breaks become spaces, and doubled spaces are collapsed in a
                                ' single pass.
                                newval = Trim((newval & "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace("  ", " "))
                            End If
                            dt.Rows(partn)(b) = newval
                        End If
                        If b = "product_localqty" Then
                            ' For example, instkqty 10 and custordqty 3 give 7; blanks count as 0.
                            dt.Rows(partn)(b) = Val(DS.Tables(0).Rows(partn)("instkqty") & "") - Val(DS.Tables(0).Rows(partn)("custordqty") & "")
                        End If
                    Next

                End If
            Next
        Catch ex As Exception
            Dim msg = ex.Message
        End Try
        getProductFields = dt
    End Function


End Class
