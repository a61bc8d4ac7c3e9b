' Rewrites a delimited list of order lines against a reference Access database and returns the
' same list with fields filled in. The text is split into records on "~|" and fields on "~_". Each
' record after the first is looked up by its numeric barcode, or else by its SKU or part text.
' Part, description, prices, status, pack size and warehouse stock are then written into fixed
' field positions, and quantities are rounded up to whole packs. The databases and recordsets
' opened at the start serve every record; on error the databases are closed and "! " plus the
' message is returned.
Imports PeachDataServerSQL.PBS
Imports System.IO

Partial Public Class WelriNia
    ' ******************************************************************************************************
    ' GetProductRefStatus
    '
    ' called from peach to open the reference RefPart table, and loop thru the products passed and get the current
    ' status from that table, the stock levels for the required area and country are updated as well and returned
    ' to the user for using.
    '
    ' e.g
    '     dx="92746782~85849~Door handle black on~0~0~0~@92748673~15460~Metal ring pull toilet seat~0~0~0~~"
    '
    '     If the packsize is a known quantity then set "Status" as the packsize in the last field.
    '
    ' Created for version 3.1.3.0m 20150824
    ' ******************************************************************************************************
    Friend Function GetProductRefStatus(ByVal dx As String, WHArea As String, CustCode As String, DBLocation As String, RebateYN As Boolean) As String
        ' Fixed field positions inside one record, e.g. ar = 1 is the part, as1 = 2 the
        ' barcode/SKU, aw = 5 the quantity, bc = 11 the stock summary, bi = 17 and bj = 18 the
        ' pack size and pack unit.
        Dim ap, ar, as1, at, av, aw, ax, ay, az, ba, bb, bc, bd, be As Object
        ap = 0
        ar = 1
        as1 = 2
        at = 3
        av = 4
        aw = 5
        ax = 6
        ay = 7
        az = 8
        ba = 9
        bb = 10
        bc = 11
        bd = 12
        be = 13
        Dim bf, bg, bh, bi, bj As Object
        bf = 14
        bg = 15
        bh = 16
        bi = 17
        bj = 18
        Dim rq, WHS, dbRefPart As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim ServerAddress As String = "" : Dim i, t As Integer
        Dim Alpha As Boolean
        Dim dbs As New DataTable, dbRefPartRW, dbPeach As Microsoft.Office.Interop.Access.Dao.Database
        Dim lds As New DataSet
        Dim Part, SKU As String
        Dim SalePrice, PackSize As Double
        Dim Qty As Integer
        Dim Found As Boolean
        Dim tmp, Tmp2 As String
        Try

            ' When this file exists its whole contents replace the passed dx, so the caller's list
            ' is ignored.
            If System.IO.File.Exists("c:\ab_order.txt") Then
                Dim srr As StreamReader = File.OpenText("c:\ab_order.txt")
                Dim ccstr As String = srr.ReadToEnd()
                dx = ccstr
                srr.Close()
            End If
            ' Line breaks are stripped so they cannot end up inside a field or separator.
            dx = dx.Replace(Chr(13), "") : dx = dx.Replace(Chr(10), "")

            ' A relative "./db/x" becomes the application base directory plus "db\x", with forward
            ' slashes turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-blank location with no backslash has its dots read as path separators, e.g.
            ' "d:.data" becomes "d:\data", while "data" with no dot becomes "\data".
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Both files are opened read-only with the shared password, and all lookups run
            ' against PBSRef.Mdb.
            dbPeach = DBEngine.OpenDatabase(DBLocation & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
            dbRefPartRW = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            ' Table-type recordsets are used so Seek can run on the named indexes: BarCode for
            ' RefPart and SKU for WHStock.
            dbRefPart = dbPeach.OpenRecordset("RefPart")
            dbRefPart.Index = "BarCode"

            WHS = dbPeach.OpenRecordset("WHStock")
            WHS.Index = "SKU"

            dbRefPart.Index = "BarCode"
            ' Check for the existence of packunit field to support packsize x is each.
            ' This has been tested in April 2015 and is supported, need this next line to check for it.
            Dim FieldExists As Boolean = False
            ' Older RefPart tables may lack PackUnit, so field 18 is written only when the column
            ' is present.
            For Each fld As Microsoft.Office.Interop.Access.Dao.Field In dbRefPart.Fields
                If LCase(fld.Name) = "packunit" Then FieldExists = True : Exit For
            Next
            PackSize = 0
            ' Each two-character delimiter is swapped for a single placeholder character so that
            ' String.Split can work on one character.
            Dim tab As String = Chr(149) : Dim tilda As String = Chr(151) : Dim pipe As String = Chr(155)
            ' "~~" is replaced first so a doubled tilde is not taken as the start of a "~_" or
            ' "~|" separator.
            dx = dx.Replace("~~", tab) : dx = dx.Replace("~_", tilda) : dx = dx.Replace("~|", pipe)
            Dim s1() As String = dx.Split(pipe)
            ' Record 0 is the text before the first "~|" and is never looked up, only restored at
            ' the end.
            For i = 1 To s1.GetUpperBound(0)
                Dim s2() As String = s1(i).Split(tilda)
                ' Fields 1 to 11 are used without a length check, so a short record throws and the
                ' whole call returns the error text.
                Part = s2(ar) : SKU = Trim(s2(as1)) : Found = False

                ' Only a 10 to 13 character all-digit SKU is tried as a barcode; any other
                ' character clears Alpha and skips the Seek.
                If Len(SKU) >= 10 And Len(SKU) <= 13 Then
                    Alpha = True
                    For t = 1 To Len(SKU)
                        If Mid(SKU, t, 1) >= "0" And Mid(SKU, t, 1) <= "9" Then
                            Alpha = True
                        Else : Alpha = False : Exit For
                        End If
                    Next
                    If Alpha Then
                        dbRefPart.Seek("=", SKU)
                        If Not dbRefPart.NoMatch Then
                            Found = True
                            s2(ar) = fnPad(dbRefPart.Fields("Part").Value & "")
                            s2(at) = fnPad(dbRefPart.Fields("Desc").Value & "")
                            s2(ay) = Format(Val(dbRefPart.Fields("PriceA").Value & ""), "#####0.00")
                            s2(az) = ""

                            ' Rounds the quantity up to whole packs, e.g. Qty 7 with PackSize 5
                            ' gives 7/5 = 1.4, so Qty becomes (1 + 1) * 5 = 10 in fields 5 and 6;
                            ' Qty 10 is left as is.
                            Qty = CInt(Val(s2(aw)))
                            PackSize = Val(dbRefPart.Fields("PackSize").Value & "")
                            If PackSize > 1 Then
                                If Int(Qty / PackSize) <> Qty / PackSize Then
                                    Qty = CInt((Int(Qty / PackSize) + 1) * PackSize)
                                    s2(aw) = Qty : s2(ax) = Qty
                                End If
                            End If
                            ' CRefPrice and CustomerDisc are not local, so after the loop they
                            ' hold the values from the last product found.
                            CRefPrice = Val(dbRefPart.Fields("PriceA").Value & "")
                            SalePrice = Val(dbRefPart.Fields("Cost").Value & "")
                            CustomerDisc = ""

                            s2(ba) = Format(SalePrice, "#####0.00")
                            s2(av) = Trim(dbRefPart.Fields("Status").Value & "")
                            s2(bc) = "" ' Updating status
                            ' Pack size and pack unit are written only when the record already has
                            ' those trailing fields; the record is never lengthened.
                            If s2.Length > bi Then
                                s2(bi) = Trim(dbRefPart.Fields("PackSize").Value & "")
                                If FieldExists And s2.Length > bj Then
                                    s2(bj) = Trim(dbRefPart.Fields("PackUnit").Value & "")
                                End If
                            End If
                            ' The stock summary in field 11 reads like
                            ' "BRI:3,MEL:0,PER:12,Total:15". Field 4 is then overwritten with the
                            ' stock for WHArea, or with an empty string when WHArea is none of the
                            ' three areas.
                            WHS.Seek("=", Trim(dbRefPart.Fields("SKU").Value & ""))
                            tmp = "" : Tmp2 = ""
                            If Not WHS.NoMatch Then
                                Tmp2 = Tmp2 & "BRI:" & Trim(Val(WHS.Fields("BRI").Value & ""))
                                Tmp2 = Tmp2 & ",MEL:" & Trim(Val(WHS.Fields("MEL").Value & ""))
                                Tmp2 = Tmp2 & ",PER:" & Trim(Val(WHS.Fields("PER").Value & ""))
                                Tmp2 = Tmp2 & ",Total:" & Trim(Val(WHS.Fields("Total").Value & ""))
                                s2(bc) = Tmp2
                                If WHArea = "BRI" Then tmp = Trim(Val(WHS.Fields("BRI").Value & ""))
                                If WHArea = "MEL" Then tmp = Trim(Val(WHS.Fields("MEL").Value & ""))
                                If WHArea = "PER" Then tmp = Trim(Val(WHS.Fields("PER").Value & ""))
                                s2(av) = tmp
                            End If
                        End If
                    End If
                End If
                ' Fallback for non-numeric SKUs and barcode misses. The part text from field 1 is
                ' matched first against the SKU column and then against the Part column, and rows
                ' with status DTS are left out.
                If Found = False Then
                    rq = dbPeach.OpenRecordset("Select * from RefPart where SKU ='" & Replace(Part, "'", "''") & "' and (Status<>'DTS')")
                    If rq.RecordCount = 0 Then rq.Close() : rq = dbPeach.OpenRecordset("Select * from RefPart where Part ='" & Replace(Part, "'", "''") & "' and (Status<>'DTS')")
                    If rq.RecordCount > 0 Then
                        ' DAO reports a full RecordCount only after MoveLast. Without it, a query
                        ' with several matches could still show a count of 1.
                        rq.MoveLast()
                        ' Only a unique match is used; two or more matching rows leave Found false
                        ' and the record is marked not found.
                        If rq.RecordCount = 1 Then
                            s2(ar) = fnPad(rq.Fields("Part").Value & "")
                            s2(as1) = fnPad(rq.Fields("BarCode").Value & "")
                            s2(at) = fnPad(rq.Fields("Desc").Value & "")
                            s2(ay) = Format(Val(rq.Fields("PriceA").Value & ""), "#####0.00")
                            s2(az) = ""

                            Qty = CInt(Val(s2(aw)))
                            PackSize = Val(rq.Fields("PackSize").Value & "")
                            If PackSize > 1 Then
                                If Int(Qty / PackSize) <> Qty / PackSize Then
                                    Qty = CInt((Int(Qty / PackSize) + 1) * PackSize)
                                    s2(aw) = Qty : s2(ax) = Qty
                                End If
                            End If
                            CRefPrice = Val(rq.Fields("PriceA").Value & "")
                            SalePrice = Val(rq.Fields("Cost").Value & "")
                            CustomerDisc = ""

                            s2(ba) = Format(SalePrice, "#####0.00")
                            s2(av) = Trim(rq.Fields("Status").Value & "")
                            s2(bc) = "" ' Updating status
                            If s2.Length > bi Then
                                s2(bi) = Trim(rq.Fields("PackSize").Value & "")
                                If FieldExists And s2.Length > bj Then
                                    s2(bj) = Trim(rq.Fields("PackUnit").Value & "")
                                End If
                            End If
                            WHS.Seek("=", Trim(rq.Fields("SKU").Value & ""))
                            tmp = "" : Tmp2 = ""
                            If Not WHS.NoMatch Then
                                Tmp2 = Tmp2 & "BRI:" & Trim(Val(WHS.Fields("BRI").Value & ""))
                                Tmp2 = Tmp2 & ",MEL:" & Trim(Val(WHS.Fields("MEL").Value & ""))
                                Tmp2 = Tmp2 & ",PER:" & Trim(Val(WHS.Fields("PER").Value & ""))
                                Tmp2 = Tmp2 & ",Total:" & Trim(Val(WHS.Fields("Total").Value & ""))
                                s2(bc) = Tmp2
                                If WHArea = "BRI" Then tmp = Trim(Val(WHS.Fields("BRI").Value & ""))
                                If WHArea = "MEL" Then tmp = Trim(Val(WHS.Fields("MEL").Value & ""))
                                If WHArea = "PER" Then tmp = Trim(Val(WHS.Fields("PER").Value & ""))
                                s2(av) = tmp
                            End If
                            Found = True
                        End If
                    End If
                    rq.Close()

                    ' A record with no match keeps its other fields but is flagged with a "***Not
                    ' Found" description and status "X".
                    If Found = False Then ' Not found so quick say it is not found
                        s2(at) = "***Not Found"
                        s2(av) = "X"
                        s2(bc) = ""
                    Else
                        ' Have found the product and set it as requested 
                    End If
                End If
                ' Rejoining with the real separator puts back any "~_" that was held as a
                ' placeholder within this record.
                s1(i) = String.Join("~_", s2)
            Next
            ' Record 0 was never split, so its placeholders are changed back here by hand.
            s1(0) = s1(0).Replace(tilda, "~_")
            dx = String.Join("~|", s1)
            ' The doubled tildes shielded at the start are put back last, after every separator
            ' has been restored.
            dx = dx.Replace(tab, "~~")
            dbRefPart.Close()
            WHS.Close()
            dbRefPartRW.Close() : dbPeach.Close()
            GetProductRefStatus = dx
        Catch ex As Exception
            ' On failure the caller gets "! " followed by the message instead of the list, and
            ' both databases are closed.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message) : GetProductRefStatus = "! " & ex.Message
            closeDB(dbPeach)
            closeDB(dbRefPartRW)
        End Try
    End Function

End Class
