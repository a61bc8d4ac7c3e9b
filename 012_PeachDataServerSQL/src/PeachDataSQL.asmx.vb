' Looks up reference products in an Access database file, PBSRef.Mdb, through DAO and returns them
' as one delimited text string. GetProductPriceRefDX first checks the lock status and resolves the
' database folder. It then counts the rows matching the caller's WHERE clause and reads the top
' rows ordered by part. Each row gets per-warehouse stock from the WHStock table and picture
' availability from the pics folder under the application base directory. Fields are joined with
' "~_" and records with "~|". Any failure comes back as a string starting with "!".
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports Microsoft.Office.Interop
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports GemBox

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Returns a header record followed by up to SearchRecords product records (10 when zero).
    ''' strSQL is only the condition after WHERE. WHArea picks which warehouse column fills the
    ''' stock fields. The result, or an error string starting with "!", goes back as text.
    ''' </summary>
    Friend Function GetProductPriceRefDX(ByVal strSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
        Dim sLockStatus As String = getLockStatus(DBLocation, "READ", "")
        ' The lock check uses the same "!" prefix convention as the error return below, so callers
        ' can test the first character of the result either way.
        If Mid(sLockStatus, 1, 1) = "!" Then Return sLockStatus
        Dim dsRef As New DataSet
        Dim Pdblocation As String
        Dim Search As String = ""
        Dim tblWH As Access.Dao.Recordset
        Dim tblRef As Access.Dao.Recordset
        Try
            ' A location such as "./data/ref" becomes the application base directory plus
            ' "data\ref".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            Pdblocation = DBLocation
            ' A bare dotted name with no backslash is turned into a path: "pbs.ref" becomes
            ' "pbs\ref", and a name with no dot, such as "ref", becomes "\ref".
            If Pdblocation > "" And InStr(Pdblocation, "\") = 0 Then
                If InStr(Pdblocation, ".") = 0 Then Pdblocation = "\" & Pdblocation
                For z As Integer = 1 To Len(Pdblocation)
                    If Mid(Pdblocation, z, 1) = "." Then
                        Mid(Pdblocation, z, 1) = "\"
                    End If
                Next
            End If
            If Pdblocation = "" Then Pdblocation = "c:\pbsvb"
            ' Opened non-exclusive and read-only, with the password passed in the connect string.
            Dim ws3 As Access.Dao.Database = DBEngine.OpenDatabase(Pdblocation & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
            tblWH = ws3.OpenRecordset("WHStock")
            ' Setting the SKU index is required before the Seek calls in the loop can work on this
            ' table-type recordset.
            tblWH.Index = "SKU"
            Dim TotalRecords As Integer
            ' The caller's condition arrives with "^" and "`" standing in for "&" and "<"; they
            ' are restored here before the condition is put into SQL.
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            Dim CountSQL As String = "Select Count (*) from RefPart Where " & strSQL
            Dim tblRef2 = ws3.OpenRecordset(CountSQL)
            ' The count query always yields one row, so this reads the total number of matching
            ' rows, not just those returned by TOP.
            If tblRef2.RecordCount > 0 Then
                TotalRecords = tblRef2.Fields(0).Value
            Else
                TotalRecords = 0
            End If
            tblRef2.Close()
            Dim iSearchRecords As Integer
            If Val(SearchRecords) = 0 Then
                iSearchRecords = 10
            Else
                iSearchRecords = Val(SearchRecords)
            End If
            ' Str gives a leading space for positive numbers, which keeps "top" and the count
            ' apart in the SQL text.
            Search = "Select  top " & Str(iSearchRecords)
            Dim first As Boolean = True
            Dim ProductHeader As String = ""
            Search &= " Part,OEM,Brand,[Desc],PriceA,Cost,BarCode,PackSize,SKU,MfgCode,Status,[Group],SubGroup,Category,SubCategory,ReportGroup,MfgCode, Hits as InStkQty,Superseded as PictureFile "
            ProductHeader = Search
            Search &= " from Refpart  "
            Search = Search & "Where " & strSQL
            ' Ordering is only added when more than one row can come back.
            If iSearchRecords > 1 Then Search &= " Order By Part "
            tblRef = ws3.OpenRecordset(Search)
            Dim ResultsList(0) As String
            ' There are 32 slots while the header names fill only 1 to 30, so slot 31 stays empty
            ' in every record. Slot 0 holds the total match count and is never overwritten, so
            ' every data record repeats it.
            Dim FieldValues(0 To 31) As String
            'Product Header Line
            FieldValues(0) = Trim(Str(TotalRecords))
            FieldValues(1) = "Part"
            FieldValues(2) = "Descr"
            FieldValues(3) = "GrpCode"
            FieldValues(4) = "OEM"
            FieldValues(5) = "Brand"
            FieldValues(6) = "RefPrice"
            FieldValues(7) = "BarCode"
            FieldValues(8) = "PriceExGst"
            FieldValues(9) = "PriceIncGst"
            FieldValues(10) = "InStkQty"
            FieldValues(11) = "Available"
            FieldValues(12) = "Status"
            FieldValues(13) = "Picture"
            FieldValues(14) = "Notes"
            FieldValues(15) = "RecordCount"
            FieldValues(16) = "AveCost"
            FieldValues(17) = "Price1"
            FieldValues(18) = "Price2"
            FieldValues(19) = "Price3"
            FieldValues(20) = "Price4"
            FieldValues(21) = "Price5"
            FieldValues(22) = "Price6"
            FieldValues(23) = "Disc"
            FieldValues(24) = "PackSize"
            FieldValues(25) = "PictureFile"
            FieldValues(26) = "QtyPriceLevels"
            FieldValues(27) = "CustOrdQty"
            FieldValues(28) = "BkOrdQty"
            FieldValues(29) = "ConsolidatedInStkQty"
            FieldValues(30) = "TaxCode"
            ResultsList(0) = Join(FieldValues, "~_")
            Dim lTotalRecords As Integer = 0
            If tblRef.RecordCount > 0 Then
                Dim foundNone As Boolean = False
                tblRef.MoveFirst()
                While Not tblRef.EOF
                    lTotalRecords = lTotalRecords + 1
                    ' ResultsList grows one slot per row; slot 0 is the header, so data row n
                    ' lands in slot n.
                    If lTotalRecords > ResultsList.Length - 1 Then ReDim Preserve ResultsList(lTotalRecords)
                    ' Stops after SearchRecords rows when a positive limit was given.
                    If SearchRecords > 0 And lTotalRecords > SearchRecords Then Exit While
                    FieldValues(1) = fnPad(tblRef.Fields("Part").Value & "")
                    FieldValues(2) = fnPad(tblRef.Fields("Desc").Value & "")
                    FieldValues(3) = fnPad(tblRef.Fields("Group").Value & "")
                    FieldValues(4) = fnPad(tblRef.Fields("OEM").Value & "")
                    FieldValues(5) = fnPad(tblRef.Fields("Brand").Value & "")
                    FieldValues(6) = Format(Val(tblRef.Fields("PriceA").Value & ""), "#####0.00")
                    FieldValues(7) = fnPad(tblRef.Fields("BarCode").Value & "")
                    ' CRefPrice, CustomerDisc and QtyPriceLevels are class-level state, reset for
                    ' each row before they are used in fields 23 and 26.
                    CRefPrice = Val(tblRef.Fields("PriceA").Value & "")
                    CustomerDisc = ""
                    QtyPriceLevels = ""
                    ' Fields 8 and 9 are both taken from Cost.
                    FieldValues(8) = Format(Val(tblRef.Fields("Cost").Value & ""), "#####0.00")
                    FieldValues(9) = Format(Val(tblRef.Fields("Cost").Value & ""), "#####0.00")
                    ' Fields 10 and 12 start as Status and are replaced by warehouse stock when
                    ' the SKU is found in WHStock.
                    FieldValues(10) = Trim(tblRef.Fields("Status").Value & "")
                    FieldValues(11) = ""
                    FieldValues(12) = Trim(tblRef.Fields("Status").Value & "")

                    ' Example: stock of 5, 0, 2 and 7 gives Available "BRI:5,MEL:0,PER:2,Total:7".
                    ' If WHArea is none of BRI, MEL or PER, fields 10 and 12 become empty.
                    tblWH.Seek("=", Trim(tblRef.Fields("SKU").Value & ""))
                    Dim InStkQty As String = ""
                    Dim Available As String = ""
                    If Not tblWH.NoMatch Then
                        Available &= "BRI:" & Trim(Val(tblWH.Fields("BRI").Value & ""))
                        Available &= ",MEL:" & Trim(Val(tblWH.Fields("MEL").Value & ""))
                        Available &= ",PER:" & Trim(Val(tblWH.Fields("PER").Value & ""))
                        Available &= ",Total:" & Trim(Val(tblWH.Fields("Total").Value & ""))
                        FieldValues(11) = Available
                        If WHArea = "BRI" Then InStkQty = Trim(Val(tblWH.Fields("BRI").Value & ""))
                        If WHArea = "MEL" Then InStkQty = Trim(Val(tblWH.Fields("MEL").Value & ""))
                        If WHArea = "PER" Then InStkQty = Trim(Val(tblWH.Fields("PER").Value & ""))
                        FieldValues(10) = InStkQty
                        FieldValues(12) = InStkQty
                    End If
                    FieldValues(27) = 0
                    FieldValues(28) = 0
                    FieldValues(29) = 0
                    FieldValues(30) = "G"
                    Dim sfilepath As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    ' A picture named after the part is looked for first as .jpg, then as .png.
                    If System.IO.File.Exists(sfilepath & Trim(tblRef.Fields("Part").Value) & ".jpg") Then
                        FieldValues(13) = "Y"
                        FieldValues(25) = Trim(tblRef.Fields("Part").Value) & ".jpg"
                    ElseIf System.IO.File.Exists(sfilepath & Trim(tblRef.Fields("Part").Value) & ".png") Then
                        FieldValues(13) = "Y"
                        FieldValues(25) = Trim(tblRef.Fields("Part").Value) & ".png"

                    Else
                        FieldValues(13) = "N"
                        FieldValues(25) = ""

                    End If
                    FieldValues(14) = ""
                    FieldValues(15) = Str(Trim(TotalRecords))
                    FieldValues(16) = Format(Val(tblRef.Fields("Cost").Value & ""), "#####0.00")
                    FieldValues(17) = Format(Val(tblRef.Fields("PriceA").Value & ""), "#####0.00")
                    FieldValues(18) = 0
                    FieldValues(19) = 0
                    FieldValues(20) = 0
                    FieldValues(21) = 0
                    FieldValues(22) = 0
                    If CustomerDisc = "0" Then CustomerDisc = ""
                    FieldValues(23) = CustomerDisc
                    If Val(tblRef.Fields("PackSize").Value & "") > 0 Then
                        FieldValues(24) = Val(tblRef.Fields("PackSize").Value & "")
                    Else
                        FieldValues(24) = ""
                    End If
                    ' The PictureFile column, aliased from Superseded, overrides the part-named
                    ' picture only when it is longer than "." and the file exists in pics.
                    If Trim(tblRef.Fields("PictureFile").Value & "") > "." Then
                        If System.IO.File.Exists(sfilepath & Trim(tblRef.Fields("PictureFile").Value)) Then
                            FieldValues(13) = "Y"
                            FieldValues(25) = tblRef.Fields("PictureFile").Value & ""
                        End If
                    End If

                    FieldValues(26) = QtyPriceLevels

                    ResultsList(lTotalRecords) = Join(FieldValues, "~_")
                    tblRef.MoveNext()
                End While
            Else

            End If
            ' This trims ResultsList to the rows actually filled; with no matches only the header
            ' remains.
            ReDim Preserve ResultsList(lTotalRecords)
            Dim ResultsString As String = Join(ResultsList, "~|")
            tblWH.Close()
            tblRef.Close()
            ws3.Close()
            Return ResultsString
        Catch ex As Exception
            ' The log entry includes the class and method name plus the restored SQL condition.
            ' The "!" prefix marks the result as an error for the caller.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message & " " & strSQL)
            Return "!" & ex.Message
        End Try
    End Function


End Class
