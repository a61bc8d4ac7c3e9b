' Fills in a delimited order text from a parts reference database and returns the updated text.
' Each order line after the header is looked up in RefPart, first by a numeric barcode and then by
' SKU or part number. Its columns are then overwritten with part, description, price, cost,
' status, pack size and warehouse stock. The markers "~~", "~_" and "~|" are swapped for single
' characters while parsing and put back before returning. On any exception the error is logged,
' open recordsets and databases are closed, and a reply starting with "! " is returned.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Math
Imports System.IO
Imports GemBox.Spreadsheet

Partial Public Class JalneRio

    '------------------------------------------------------------------------
    ' WH Refcheck, no CustID
    '------------------------------------------------------------------------
    Friend Function GetProductRefStatus(dx As String, WHArea As String, CustCode As String, DBLocation As String, RebateYN As Boolean) As String
        ' bpos walks the order lines and spos walks the characters of a barcode.
        Dim bpos, spos As Integer
        ' These hold zero-based column positions, so LN means column N-1: L2 is column 1 (part),
        ' L3 is column 2 (barcode) and L6 is column 5 (order quantity).
        Dim L1, L2, L3, L4, L5, L6, L7, L8, L9, L10, L11, L12, L13, L14, L15, L16, L17, L18, L19 As Object
        L1 = 0
        L2 = 1
        L3 = 2
        L4 = 3
        L5 = 4
        L6 = 5
        L7 = 6
        L8 = 7
        L9 = 8
        L10 = 9
        L11 = 10
        L12 = 11
        L13 = 12
        L14 = 13
        L15 = 14
        L16 = 15
        L17 = 16
        L18 = 17
        L19 = 18

        ' Response stays empty unless every step below completes.
        Dim Response As String = ""

        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim SCRefYN As Boolean
        Dim db2 As Microsoft.Office.Interop.Access.Dao.Database
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database
        Dim rs1 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim Dtbl As New DataTable
        Dim DSubSet As New DataSet
        Dim rs6 As Microsoft.Office.Interop.Access.Dao.Recordset

        Try

            Dim Lines() As String
            Dim Collumns() As String

            ' 1 =Part , 2=Barcode
            Dim PartBarcode As String

            Dim Cost As Double

            Dim packsize As Double

            ' When this file exists, its whole content replaces dx, so the text passed in is
            ' ignored.
            If File.Exists("c:\ab_order.txt") Then
                Dim sr As StreamReader = File.OpenText("c:\ab_order.txt")
                Dim inputline As String = sr.ReadToEnd
                dx = inputline
                sr.Close()
            End If

            ' Carriage returns and line feeds are removed, so only "~|" separates lines.
            dx = dx.Replace(vbCr, "")
            dx = dx.Replace(vbLf, "")

            ' A "./" prefix is taken relative to the application's base directory, so "./data/ref"
            ' becomes the base directory followed by "data\ref".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A non-blank location with no backslash is read as a dotted path: "a.b" becomes
            ' "a\b", and a name with no dot, such as "ref", becomes "\ref".
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            ' An empty location falls back to the default folder, and both database files are
            ' expected in that one folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Both databases are opened non-exclusive and read-only, with the class's dbPwd as
            ' password.
            db1 = DBEngine.OpenDatabase(DBLocation & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
            db2 = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ' Seek needs table-type recordsets with an index set, so RefPart is searched by
            ' BarCode and WHStock by SKU.
            rs = db1.OpenRecordset("RefPart",,,)
            rs.Index = "BarCode"
            rs6 = db1.OpenRecordset("WHStock",,,)
            rs6.Index = "SKU"

            rs.Index = "BarCode"
            Dim PackUnitYN As Boolean = False
            ' The PackUnit column is optional, so its presence is checked once here and later
            ' reads of it are guarded by PackUnitYN.
            For Each pu As Microsoft.Office.Interop.Access.Dao.Field In rs.Fields
                If LCase(pu.Name) = "packunit" Then
                    PackUnitYN = True
                    Exit For
                End If
            Next

            packsize = 0

            Dim partone As String

            ' The three-character markers become single characters so Split can break on them;
            ' they are restored after processing.
            Dim SepStart As String = Chr(149)
            Dim SepCol As String = Chr(151)
            Dim SepLine As String = Chr(155)

            dx = dx.Replace("~~", SepStart)
            dx = dx.Replace("~_", SepCol)
            dx = dx.Replace("~|", SepLine)

            ' Get the line

            Lines = dx.Split(SepLine)

            For bpos = 1 To Lines.GetUpperBound(0)

                ' partone keeps the original column 1 before any overwrite, because the SKU and
                ' part fallback searches on it.
                Collumns = Lines(bpos).Split(SepCol)
                partone = Collumns(L2)

                PartBarcode = Trim(Collumns(L3))

                ' Find part by PartBarcode

                SCRefYN = False


                Dim BarCodeOK As Boolean

                ' A barcode is accepted only if it has 10 to 13 characters, all digits. For
                ' example, "9312345678901" passes, while "12345-67890" jumps to BadBarcode with
                ' BarCodeOK False.
                If Len(PartBarcode) >= 10 And Len(PartBarcode) <= 13 Then

                    BarCodeOK = True
                    For spos = 1 To Len(PartBarcode)


                        If Mid(PartBarcode, spos, 1) >= "0" And Mid(PartBarcode, spos, 1) <= "9" Then
                            BarCodeOK = True

                        Else
                            BarCodeOK = False
                            GoTo BadBarcode
                        End If

                    Next


BadBarcode:

                    If BarCodeOK Then
                        ' This is an exact seek on the BarCode index, and NoMatch is False when a
                        ' record is found.
                        rs.Seek("=", PartBarcode)


                        If Not rs.NoMatch Then
                            SCRefYN = True
                            ' Column 1 gets the part, column 3 the description and column 7 the
                            ' price to two decimals, and column 12 is cleared.
                            Collumns(L2) = fnPad(rs.Fields("Part").Value & "")
                            Collumns(L4) = fnPad(rs.Fields("Desc").Value & "")
                            Collumns(L8) = Format(Val(rs.Fields("PriceA").Value & ""), "#####0.00")
                            Collumns(L13) = ""
                            Dim OrderQty As Integer
                            OrderQty = Val(Collumns(L6))

                            ' The quantity is rounded up to whole packs. With an order of 7 and a
                            ' pack size of 6, Int(7/6)=1 differs from 1.1667, so 2*6=12 is written
                            ' to columns 5 and 6. An exact multiple, or a pack size of 0 or 1,
                            ' leaves the quantity as sent.
                            packsize = Val(rs.Fields("PackSize").Value & "")
                            If packsize > 1 Then
                                If Int(OrderQty / packsize) <> OrderQty / packsize Then
                                    OrderQty = (Int(OrderQty / packsize) + 1) * packsize
                                    Collumns(L6) = OrderQty
                                    Collumns(L7) = OrderQty '  Part and Carton Qty
                                End If
                            End If

                            ' CRefPrice and CustomerDisc are class-level fields updated as a side
                            ' effect, and CustomerDisc is cleared for each matched line.
                            CRefPrice = Val(rs.Fields("PriceA").Value & "")
                            Cost = Val(rs.Fields("Cost").Value & "")

                            CustomerDisc = ""
                            Collumns(L10) = Format(Cost, "#####0.00")
                            ' Column 4 takes the part status here, and the warehouse lookup below
                            ' may replace it.
                            Collumns(L5) = Trim(rs.Fields("Status").Value & "")

                            '   S =Stock Flag amd Qty or assume 0
                            Collumns(L12) = ""


                            ' Columns 17 and 18 are written only when the line has that many
                            ' columns, so shorter lines don't index past the array.
                            If Collumns.Length > L18 Then
                                Collumns(L18) = Trim(rs.Fields("PackSize").Value & "")

                                ' Package Unit of Measure
                                If PackUnitYN AndAlso Collumns.Length > L19 Then
                                    Collumns(L19) = Trim(rs.Fields("PackUnit").Value & "")
                                End If

                            End If


                            ' Get Stock Information (SKU)
                            rs6.Seek("=", Trim(rs.Fields("SKU").Value & ""))
                            ' Column 11 gets a summary such as "BRI:5,MEL:0,PER:2,Total:7", where
                            ' Val turns blanks into 0. Column 4 becomes the quantity for WHArea,
                            ' or empty if WHArea is none of the three codes.
                            Dim Avail, Avail1 As String
                            Avail = ""
                            Avail1 = ""
                            If Not rs6.NoMatch Then

                                Avail &= "BRI:" & Trim(Val(rs6.Fields("BRI").Value & ""))
                                Avail &= ",MEL:" & Trim(Val(rs6.Fields("MEL").Value & ""))
                                Avail &= ",PER:" & Trim(Val(rs6.Fields("PER").Value & ""))
                                Avail &= ",Total:" & Trim(Val(rs6.Fields("Total").Value & ""))

                                Collumns(L12) = Avail

                                If WHArea = "BRI" Then Avail1 = Trim(Val(rs6.Fields("BRI").Value & ""))
                                If WHArea = "MEL" Then Avail1 = Trim(Val(rs6.Fields("MEL").Value & ""))
                                If WHArea = "PER" Then Avail1 = Trim(Val(rs6.Fields("PER").Value & ""))

                                Collumns(L5) = Avail1


                            End If


                        End If
                    End If
                End If

                ' The fallback tries an SKU match and then a Part match, both excluding status
                ' DTS. Single quotes are doubled so the value stays inside the SQL literal.
                If Not SCRefYN Then
                    Dim SafePart As String = Replace(partone, "'", "''")
                    rs1 = db1.OpenRecordset("Select * from RefPart where SKU ='" & SafePart & "' and (Status<>'DTS')",,,)


                    If rs1.RecordCount = 0 Then
                        rs1.Close()
                        rs1 = db1.OpenRecordset("Select * from RefPart where Part ='" & SafePart & "' and (Status<>'DTS')",,,)

                    End If

                    ' MoveLast makes RecordCount reflect every row. Only exactly one match is
                    ' used, and several matches leave the line as not found.
                    If rs1.RecordCount > 0 Then
                        rs1.MoveLast(0)
                        If rs1.RecordCount = 1 Then

                            Collumns(L2) = fnPad(rs1.Fields("Part").Value & "")
                            ' Unlike the barcode path, this path also writes the stored barcode
                            ' into column 2.
                            Collumns(L3) = fnPad(rs1.Fields("BarCode").Value & "")
                            Collumns(L4) = fnPad(rs1.Fields("Desc").Value & "")
                            Collumns(L8) = Format(Val(rs1.Fields("PriceA").Value & ""), "#####0.00")
                            Collumns(L13) = ""
                            Dim OrderQty As Integer
                            OrderQty = Val(Collumns(L6))

                            packsize = Val(rs1.Fields("PackSize").Value & "")
                            If packsize > 1 Then
                                If Int(OrderQty / packsize) <> OrderQty / packsize Then
                                    OrderQty = (Int(OrderQty / packsize) + 1) * packsize
                                    Collumns(L6) = OrderQty
                                    Collumns(L7) = OrderQty '  Part and Carton Qty
                                End If
                            End If

                            CRefPrice = Val(rs1.Fields("PriceA").Value & "")
                            Cost = Val(rs1.Fields("Cost").Value & "")

                            CustomerDisc = ""
                            Collumns(L10) = Format(Cost, "#####0.00")
                            Collumns(L5) = Trim(rs1.Fields("Status").Value & "")

                            '   S =Stock Flag amd Qty or assume 0
                            Collumns(L12) = ""


                            If Collumns.Length > L18 Then
                                Collumns(L18) = Trim(rs1.Fields("PackSize").Value & "")

                                ' Package Unit of Measure
                                If PackUnitYN AndAlso Collumns.Length > L19 Then
                                    Collumns(L19) = Trim(rs1.Fields("PackUnit").Value & "")
                                End If
                            End If


                            ' Get Stock Information (SKU)
                            rs6.Seek("=", Trim(rs1.Fields("SKU").Value & ""))
                            Dim Avail, Avail1 As String
                            Avail = ""
                            Avail1 = ""
                            If Not rs6.NoMatch Then

                                Avail &= "BRI:" & Trim(Val(rs6.Fields("BRI").Value & ""))
                                Avail &= ",MEL:" & Trim(Val(rs6.Fields("MEL").Value & ""))
                                Avail &= ",PER:" & Trim(Val(rs6.Fields("PER").Value & ""))
                                Avail &= ",Total:" & Trim(Val(rs6.Fields("Total").Value & ""))

                                Collumns(L12) = Avail

                                If WHArea = "BRI" Then Avail1 = Trim(Val(rs6.Fields("BRI").Value & ""))
                                If WHArea = "MEL" Then Avail1 = Trim(Val(rs6.Fields("MEL").Value & ""))
                                If WHArea = "PER" Then Avail1 = Trim(Val(rs6.Fields("PER").Value & ""))

                                Collumns(L5) = Avail1


                            End If

                            SCRefYN = True
                        End If

                    End If
                    ' A new rs1 is opened for each unmatched line, so it is closed before the next
                    ' one.
                    rs1.Close()
                    ' An unmatched line gets "***Not Found" in column 3 and "X" in column 4, and
                    ' its stock column is cleared; its other columns stay as sent.
                    If Not SCRefYN Then
                        Collumns(L4) = "***Not Found"
                        Collumns(L5) = "X"
                        Collumns(L12) = ""
                    Else

                    End If
                End If

                ' The line is rejoined with the original "~_" marker.
                Lines(bpos) = String.Join("~_", Collumns)

            Next

            ' The header was skipped by the loop, so its column markers are restored here before
            ' the lines are joined with "~|" and the start markers restored.
            Lines(0) = Lines(0).Replace(SepCol, "~_")
            dx = String.Join("~|", Lines)
            dx = dx.Replace(SepStart, "~~")
            rs.Close()


            rs6.Close()
            db2.Close()
            db1.Close()

            Response = dx

        Catch ex As Exception
            ' The log entry names the class and method, then the closeRS and closeDB helpers are
            ' called on each recordset and database. The "! " prefix sets an error reply apart
            ' from normal order text.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(rs1)
            closeRS(rs6)
            closeRS(rs)
            closeDB(db2)
            closeDB(db1)
            Return "! " & ex.Message
        End Try

        Return Response

    End Function
End Class
