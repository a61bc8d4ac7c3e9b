' Turns a JSON report payload into a flat DataTable. The first top-level key names the table, and
' its array of objects becomes the rows. Each object's fields become lower-cased columns. Nested
' arrays and objects are flattened into their own keys' columns, with repeated values joined by
' "^". On failure, the error is returned through the table name rather than thrown.
Option Compare Text

Imports System

Imports System.Data
Imports System.Data.SqlClient

Imports System.Web
Imports System.Web.UI

Imports System.Xml.Serialization

Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text

Imports System.Security.Cryptography.X509Certificates

Imports PeachOnlineServer.General_Functions

Imports Microsoft.Reporting
Imports Microsoft.Reporting.WebForms
Imports PrideNia.EHlpr
Imports System.Net.Http

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    Private Function wooCreateDataTableFromJSON(dxresult As String)
        Dim rDt As New DataTable
        Try
            Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
            ' Raises the serializer's length limit so large report payloads can be deserialized.
            jss.MaxJsonLength = 999999999

            Dim mydict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(dxresult)

            Dim tname As String
            ' An empty top-level object makes this lookup throw, so the caller gets a table named
            ' "!" followed by the message.
            tname = mydict.Keys(0) ' only takes the first key in the dictionary, assuming the JSON from DX contains only one table

            ' This is read late-bound. For an array it is the row count, and for a single object
            ' it is the number of keys.
            Dim ccount As Integer = mydict.Item(tname).count

            Dim cline As Integer = 0

            ' A single object instead of an array yields one blank row with no columns and no
            ' table name.
            If InStr(mydict.Item(tname).GetType().Name, "Dictionary", CompareMethod.Text) > 0 Then
                Dim rc As DataRow = rDt.NewRow()
                rDt.Rows.Add(rc)

                Return rDt
            End If

            For cline = 0 To ccount - 1 Step 1
                Dim rc As DataRow = rDt.NewRow()

                For Each o1 In mydict.Item(tname)(cline)
                    Dim cfield As String = o1.Key
                    Dim cvalue As String = ""

                    If o1.value Is Nothing Then
                        ' Columns are created only when first seen, so different rows can bring in
                        ' different columns. Cells that a row never sets stay empty.
                        If Not rDt.Columns.Contains(LCase(cfield)) Then rDt.Columns.Add(LCase(cfield))
                        rc.Item(cfield) = cvalue

                    ElseIf o1.Value().GetType().Name = "String" Then
                        cvalue = o1.Value

                        ' Only fields whose name contains "date" are reformatted, and only if the
                        ' text parses as a date. Any other text is kept as it is.
                        If InStr(LCase(cfield), "date", CompareMethod.Text) > 0 Then
                            If IsDate(cvalue) Then
                                cvalue = Format(CDate(cvalue), "dd/MM/yyyy")
                            End If
                        End If

                        If Not rDt.Columns.Contains(LCase(cfield)) Then rDt.Columns.Add(LCase(cfield))
                        rc.Item(cfield) = cvalue

                    ElseIf o1.Value().GetType().Name = "ArrayList" Then

                        ' code for handling the arraylist items
                        Dim fcount As Integer = mydict.Item(tname)(cline)(cfield).count
                        Dim vals As New List(Of String)

                        For i = 0 To fcount - 1 Step 1
                            Dim citem = mydict.Item(tname)(cline)(cfield)(i)
                            ' A plain value in an array is appended to the field's own column, so
                            ' ["a","b^c"] becomes "a^b-c". Any "^" inside a value is first turned
                            ' into "-" so it cannot be mistaken for the separator.
                            If Not TypeOf citem Is Dictionary(Of String, Object) Then
                                ' Plain values go in the field's own column.
                                If Not rDt.Columns.Contains(LCase(cfield)) Then rDt.Columns.Add(LCase(cfield))
                                If Trim(rc.Item(cfield) & "") > "" Then rc.Item(cfield) = rc.Item(cfield) & "^"
                                rc.Item(cfield) = Trim(rc.Item(cfield) & "") & CStr(citem & "").Replace("^", "-")
                                Continue For
                            End If
                            ' Objects inside the array spread their keys into separate columns, so
                            ' [{"x":1},{"x":2}] gives column x the value "1^2".
                            For Each o2 In mydict.Item(tname)(cline)(cfield)(i)

                                Dim ckey As String = o2.Key
                                Dim cval As String = CStr(o2.Value & "").Replace("^", "-")

                                If Not rDt.Columns.Contains(LCase(ckey)) Then rDt.Columns.Add(LCase(ckey))

                                ' A caret is added only when the cell already holds non-blank
                                ' text. The first value therefore has no leading separator.
                                If Trim(rc.Item(ckey) & "") > "" Then rc.Item(ckey) = rc.Item(ckey) & "^"

                                rc.Item(ckey) = Trim(rc.Item(ckey) & "") & cval

                            Next


                        Next

                    ElseIf LCase(o1.Value().GetType().Name).StartsWith("keyvaluepair") Then

                        ' code for handling the keyvalue items

                        Dim fcount As Integer = mydict.Item(tname)(cline)(cfield).count
                        Dim vals As New List(Of String)

                        ' The inner loop walks every pair once on each of the fcount passes. Each
                        ' pass appends each value again with a caret.
                        Dim mydictFields = CType(mydict.Item(tname)(cline)(cfield), Object)

                        For i = 0 To fcount - 1 Step 1

                            For Each o2 In mydictFields


                                Dim ckey As String = o2.Key
                                Dim cval As String = o2.Value.replace("^", "-")

                                If Not rDt.Columns.Contains(LCase(ckey)) Then rDt.Columns.Add(LCase(ckey))

                                If Trim(rc.Item(ckey) & "") > "" Then rc.Item(ckey) = rc.Item(ckey) & "^"

                                rc.Item(ckey) = Trim(rc.Item(ckey) & "") & cval

                            Next

                        Next


                    ElseIf LCase(o1.Value().GetType().Name).StartsWith("dictionary") Then


                        ' code for handling the dictionary ( key value ) items

                        Dim fcount As Integer = mydict.Item(tname)(cline)(cfield).count
                        Dim vals As New List(Of String)

                        Dim mydictFields = mydict.Item(tname)(cline)(cfield)

                        ' A nested object is flattened one level, so each of its keys becomes a
                        ' column of the current row rather than part of the field's own column.
                        For Each o2 In mydictFields
                            Dim ckey As String = o2.Key
                            Dim cval As String = CStr(o2.Value & "").Replace("^", "-")

                            If Not rDt.Columns.Contains(LCase(ckey)) Then rDt.Columns.Add(LCase(ckey))

                            If Trim(rc.Item(ckey) & "") > "" Then rc.Item(ckey) = rc.Item(ckey) & "^"

                            rc.Item(ckey) = Trim(rc.Item(ckey) & "") & cval

                        Next


                    Else

                        Dim testu As String = o1.value().GetType().Name

                        If Not rDt.Columns.Contains(LCase(cfield)) Then rDt.Columns.Add(LCase(cfield))
                        ' Numbers, booleans and other scalar types are stored using their string
                        ' conversion.
                        rc.Item(cfield) = CStr(o1.Value & "")

                    End If


                Next

                ' A row is added only after all its fields are filled, so a failure partway
                ' through leaves out the unfinished row.
                rDt.Rows.Add(rc)

            Next
            rDt.TableName = tname
        Catch ex As Exception
            ' The "!" prefix marks failure for callers. Rows completed before the error remain in
            ' the table.
            rDt.TableName = "!" + ex.Message
        End Try
        Return rDt

    End Function

End Class
