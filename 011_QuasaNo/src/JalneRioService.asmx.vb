' Looks up parts in a password-protected Access reference database through DAO and returns them to
' the web service caller as one delimited string. The function first checks a read lock and works
' out the database folder. It then counts the RefPart rows matching the caller's WHERE clause and
' reads up to a limit of them. Each row is enriched with per-warehouse stock from the WHStock
' table and a picture file found under the application's pics folder. Fields are joined with "~_"
' and rows with "~|". Row zero is a header carrying the match count and column names. Failures
' return a message starting with "!".
Imports System.Web.Services
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Web
Imports System.IO
Imports GemBox
Imports System.Web.HttpServerUtility
Imports Microsoft.Reporting.WebForms

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

#Region " Class Definitions "


#End Region

#Region " Product Price Search Functions "


    ''' <summary>
    ''' strSQL is a bare WHERE condition that is concatenated straight into two queries. WHArea
    ''' picks which warehouse column becomes the in-stock quantity. CustCode, RebateYN and
    ''' PricingQty are not read in this body.
    ''' </summary>
    Friend Function GetProductPriceRefDX(ByVal strSQL As String, ByVal WHArea As String, ByVal DBLocation As String, _
                                         ByVal SearchRecords As Integer, ByVal CustCode As String, _
                                          ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String


        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim dbRst, rsSQL As Microsoft.Office.Interop.Access.Dao.Recordset

        ' A leading "!" is the error convention shared with the catch block, so a lock refusal
        ' goes back to the caller unchanged before any database is opened.
        Dim LockStatus As String = getLockStatus(DBLocation, "READ", "")
        If Mid(LockStatus, 1, 1) = "!" Then
            Return LockStatus
        End If

        Dim Responsedset As New DataSet

        Dim ErrorMsg As String = ""

        Try


            Dim ctr As Integer
            Dim RecCount As Integer
            Dim SQL As String
            Dim ReturnString As String
            Dim FieldOpen As Boolean


            Dim sc As Integer


            Dim Firstrecord As Boolean

            ' A "./" prefix is resolved against the application's base directory, e.g.
            ' "./data/ref" becomes BaseDirectory & "data\ref".
            If Mid(DBLocation, 1, 2) = "./" Then

                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)

                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A name without backslashes is treated as dotted: "pbs.ref" becomes "pbs\ref", while
            ' a name without dots, e.g. "pbs", becomes "\pbs".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation

                For ctr = 1 To Len(DBLocation)
                    If Mid(DBLocation, ctr, 1) = "." Then Mid(DBLocation, ctr, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' OpenDatabase arguments are not exclusive, read-only, and a connect string carrying
            ' the password. The file name is always PBSRef.Mdb inside the resolved folder.
            db = DBEngine.OpenDatabase(DBLocation & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)

            ' WHStock is opened as a table recordset with the SKU index set so that Seek can find
            ' each part's stock row inside the loop below.
            rsSQL = db.OpenRecordset("WHStock", )

            rsSQL.Index = "SKU"

            ' The clause arrives with "^" standing for "&" and "`" for "<"; these are swapped back
            ' before it is placed into SQL.
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            SQL = "Select Count (*) from RefPart Where " & strSQL

            dbRst = db.OpenRecordset(SQL, )
            ' A count query returns a single row, so the guard only covers an empty recordset.
            If dbRst.RecordCount > 0 Then
                RecCount = dbRst.Fields(0).Value
            Else
                RecCount = 0
            End If
            dbRst.Close()

            ' A SearchRecords of 0 falls back to 10 rows.
            If Val(SearchRecords) = 0 Then sc = 10 Else sc = CInt(Val(SearchRecords))

            SQL = "Select  top " & Str(sc)

            Firstrecord = True

            Dim Msg As String
            Msg = ""

            Dim partsdata() As String
            Dim FieldToPullMax As Integer

            SQL = SQL & " Part,OEM,Brand,[Desc],PriceA,Cost,BarCode,PackSize,SKU,MfgCode,Status,[Group],SubGroup,Category,SubCategory,ReportGroup,MfgCode, Hits as InStkQty,Superseded as PictureFile "

            Msg = SQL

            SQL = SQL & " from Refpart  "

            SQL = SQL & "Where " & strSQL
            ' Sorting by Part is skipped when only one row is wanted.
            If sc > 1 Then
                SQL = SQL & " Order By Part "
            End If

            dbRst = db.OpenRecordset(SQL, )

            ReturnString = ""
            ' FieldToPullMax is still 0 here, so partsdata starts with a single slot, the header.
            ReDim partsdata(FieldToPullMax)
            Dim partdatalist(31) As String

            ' Slot 0 is never overwritten inside the loop, so every data row also starts with the
            ' total match count, not just the header.
            partdatalist(0) = Trim(Str(RecCount))
            partdatalist(1) = "Part"
            partdatalist(2) = "Descr"
            partdatalist(3) = "GrpCode"
            partdatalist(4) = "OEM"
            partdatalist(5) = "Brand"
            partdatalist(6) = "RefPrice"
            partdatalist(7) = "BarCode"
            partdatalist(8) = "PriceExGst"
            partdatalist(9) = "PriceIncGst"
            partdatalist(10) = "InStkQty"
            partdatalist(11) = "Available"
            partdatalist(12) = "Status"
            partdatalist(13) = "Picture"
            partdatalist(14) = "Notes"
            partdatalist(15) = "RecordCount"

            partdatalist(16) = "AveCost"
            partdatalist(17) = "Price1"
            partdatalist(18) = "Price2"
            partdatalist(19) = "Price3"
            partdatalist(20) = "Price4"
            partdatalist(21) = "Price5"
            partdatalist(22) = "Price6"
            partdatalist(23) = "Disc"
            partdatalist(24) = "PackSize"

            partdatalist(25) = "PictureFile"

            partdatalist(26) = "QtyPriceLevels"

            partdatalist(27) = "CustOrdQty"
            partdatalist(28) = "BkOrdQty"
            partdatalist(29) = "ConsolidatedInStkQty"

            partdatalist(30) = "TaxCode" 'G if GST, X if not (export etc)

            partsdata(0) = String.Join("~_", partdatalist)

            ctr = 0

            If dbRst.RecordCount > 0 Then
                FieldOpen = False


                dbRst.MoveFirst()
                Do While Not dbRst.EOF

                    ctr = ctr + 1
                    ' The array grows one slot per row. The guard after it stops at sc rows even
                    ' if the recordset holds more.
                    If ctr > partsdata.Length - 1 Then ReDim Preserve partsdata(ctr)

                    If ctr > sc Then Exit Do

                    partdatalist(1) = fnPad(dbRst.Fields("Part").Value & "")
                    partdatalist(2) = fnPad(dbRst.Fields("Desc").Value & "")
                    partdatalist(3) = fnPad(dbRst.Fields("Group").Value & "")
                    partdatalist(4) = fnPad(dbRst.Fields("OEM").Value & "")
                    partdatalist(5) = fnPad(dbRst.Fields("Brand").Value & "")
                    partdatalist(6) = Format(Val(dbRst.Fields("PriceA").Value & ""), "#####0.00")
                    partdatalist(7) = fnPad(dbRst.Fields("BarCode").Value & "")

                    ' CRefPrice, CustomerDisc and QtyPriceLevels are class-level state. The last
                    ' two are reset per row so nothing carries over from a previous row or call.
                    CRefPrice = Val(dbRst.Fields("PriceA").Value & "")

                    CustomerDisc = ""

                    QtyPriceLevels = ""

                    ' Both the ex-GST and inc-GST prices take Cost formatted to two decimals, e.g.
                    ' 12.5 gives "12.50".
                    partdatalist(8) = Format(Val(dbRst.Fields("Cost").Value & ""), "#####0.00")
                    partdatalist(9) = Format(Val(dbRst.Fields("Cost").Value & ""), "#####0.00")
                    ' Status is only a placeholder in slots 10 and 12; a matching WHStock row
                    ' replaces both with the warehouse quantity.
                    partdatalist(10) = Trim(dbRst.Fields("Status").Value & "")
                    partdatalist(11) = ""
                    partdatalist(12) = Trim(dbRst.Fields("Status").Value & "")

                    rsSQL.Seek("=", Trim(dbRst.Fields("SKU").Value & ""))

                    Dim notes As String
                    Dim InStkQty As String = ""

                    notes = ""


                    If rsSQL.NoMatch = False Then

                        ' Builds a summary such as "BRI:5,MEL:0,PER:2,Total:7". Val turns a null
                        ' or blank field into 0.
                        notes = notes & "BRI:" & Trim(Val(rsSQL.Fields("BRI").Value & ""))
                        notes = notes & ",MEL:" & Trim(Val(rsSQL.Fields("MEL").Value & ""))
                        notes = notes & ",PER:" & Trim(Val(rsSQL.Fields("PER").Value & ""))
                        notes = notes & ",Total:" & Trim(Val(rsSQL.Fields("Total").Value & ""))
                        partdatalist(11) = notes

                        ' Only BRI, MEL and PER select a column. Any other WHArea leaves InStkQty
                        ' empty, which then blanks slots 10 and 12.
                        If WHArea = "BRI" Then InStkQty = Trim(Val(rsSQL.Fields("BRI").Value & ""))
                        If WHArea = "MEL" Then InStkQty = Trim(Val(rsSQL.Fields("MEL").Value & ""))
                        If WHArea = "PER" Then InStkQty = Trim(Val(rsSQL.Fields("PER").Value & ""))

                        partdatalist(10) = InStkQty
                        partdatalist(12) = InStkQty

                    End If

                    ' Integer zeros assigned into the string array are stored as "0".
                    partdatalist(27) = 0
                    partdatalist(28) = 0
                    partdatalist(29) = 0

                    partdatalist(30) = "G"

                    Dim FileLocn As String

                    FileLocn = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"

                    ' A .jpg named after the part is preferred over a .png. With neither file, the
                    ' picture flag is "N".
                    If System.IO.File.Exists(FileLocn & Trim(dbRst.Fields("Part").Value) & ".jpg") Then
                        partdatalist(13) = "Y"
                        partdatalist(25) = Trim(dbRst.Fields("Part").Value) & ".jpg"
                    Else
                        If System.IO.File.Exists(FileLocn & Trim(dbRst.Fields("Part").Value) & ".png") Then
                            partdatalist(13) = "Y"
                            partdatalist(25) = Trim(dbRst.Fields("Part").Value) & ".png"
                        Else
                            partdatalist(13) = "N"
                            partdatalist(25) = ""
                        End If
                    End If
                    partdatalist(14) = ""
                    partdatalist(15) = Str(Trim(RecCount))

                    partdatalist(16) = Format(Val(dbRst.Fields("Cost").Value & ""), "#####0.00")
                    partdatalist(17) = Format(Val(dbRst.Fields("PriceA").Value & ""), "#####0.00")
                    partdatalist(18) = 0
                    partdatalist(19) = 0
                    partdatalist(20) = 0
                    partdatalist(21) = 0
                    partdatalist(22) = 0

                    If CustomerDisc = "0" Then CustomerDisc = ""

                    partdatalist(23) = CustomerDisc
                    ' PackSize is sent only when positive, otherwise empty.
                    If Val(dbRst.Fields("PackSize").Value & "") > 0 Then
                        partdatalist(24) = Val(dbRst.Fields("PackSize").Value & "")
                    Else
                        partdatalist(24) = ""
                    End If

                    ' The PictureFile alias (the Superseded column) overrides the part-named
                    ' picture when its value sorts after "." and the file exists in pics. The
                    ' comparison rules out empty values and a lone ".".
                    If Trim(dbRst.Fields("PictureFile").Value & "") > "." Then
                        If System.IO.File.Exists(FileLocn & Trim(dbRst.Fields("PictureFile").Value) & "") Then
                            partdatalist(13) = "Y"
                            partdatalist(25) = dbRst.Fields("PictureFile").Value & ""
                        End If
                    End If

                    partdatalist(26) = QtyPriceLevels

                    partsdata(ctr) = String.Join("~_", partdatalist)


                    dbRst.MoveNext()

                Loop

            End If
            ' Trims the array to the last filled index. With no matches ctr is 0, so only the
            ' header is returned.
            ReDim Preserve partsdata(ctr)

            ReturnString = String.Join("~|", partsdata)

            rsSQL.Close()
            dbRst.Close()
            db.Close()

            Return ReturnString
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " " & strSQL)
            ' The close helpers are used here because a failure can happen before any of the
            ' recordsets or the database has been opened.
            closeRS(rsSQL)
            closeRS(dbRst)
            closeDB(db)
            Return ("!" & ex.Message)
        End Try

    End Function

#End Region

End Class
