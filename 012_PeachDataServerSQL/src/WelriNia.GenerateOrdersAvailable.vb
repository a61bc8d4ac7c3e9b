' Works out how many customer or back orders can be filled and flags each one, writing the result
' back into the Access database found at a normalised folder path. The request string holds
' `~`-escaped delimiters. After unescaping, it splits into nodes. Named options are read from the
' second node through getO. A "goodsin" run marks orders whose part has goods-in transactions in a
' due-date range. A "stocked" run marks orders whose part has stock on hand. Both runs set
' SelectYN and Available on each order row and return the count of selected rows as text, or "!"
' plus a message on failure.
Imports System.Data.Odbc
Imports System.Data.DataTable
Imports System.Data.DataRow

Imports System.Web.Services.Protocols
Imports System.Linq
Imports System.Runtime.InteropServices
Imports GemBox.Spreadsheet
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Public Class WelriNia

    Friend Function GenerateOrdersAvailable(dxGenerate As String, dbLocation As String) As String
        ' The three escape pairs become single-character delimiters: "~~" for sDel4, "~_" for
        ' fields and "~|" for nodes, so the split below yields a header node and a value node.
        Dim sDel4 As String = Chr(149)
        Dim sDel5 As String = Chr(151)
        Dim sDel6 As String = Chr(155)
        Dim sNodes() As String
        Dim sStrans As String
        Dim dbBo As DAO.Database
        Dim ro As DAO.Recordset
        Dim roP As DAO.Recordset
        Dim ro3 As DAO.Recordset
        Dim iOrdersAvailable As Integer
        ' An empty request falls back to a built-in header and value pair, so the method can run
        ' with a default stocked request.
        If dxGenerate = "" Then
            dxGenerate = "GenerateType~_Area~_DateFrom~_DateTo~_GrpCode~_COBO~_COOnly~_BOOnly~_JobCards~_InStock"
            dxGenerate &= "~|"
            dxGenerate &= "stocked~_HOFF01~_~_17/Feb/2016~_~_false~_true~_false~_false~_false"
        End If
        ' "~~" is replaced first, so a doubled tilde is consumed before it could be read as the
        ' start of "~_" or "~|".
        dxGenerate = dxGenerate.Replace("~~", sDel4)
        dxGenerate = dxGenerate.Replace("~_", sDel5)
        dxGenerate = dxGenerate.Replace("~|", sDel6)
        sNodes = dxGenerate.Split(sDel6)

        Dim s As String = getLockStatus(dbLocation, "READ", "")
        ' Lock status messages use the same leading "!" error convention as this method's own
        ' failures, so they are passed straight back to the caller.
        If Mid(s, 1, 1) = "!" Then
            GenerateOrdersAvailable = s
            Exit Function
        End If

        ' The location is normalised before use. For example, "./data/x" becomes the base
        ' directory plus "data\x\". "abc" becomes "\abc\". "a.b" becomes "a\b\". An empty value
        ' becomes "c:\pbsvb\". A trailing backslash is always ensured so "pbs.mdb" can be
        ' appended.
        If dbLocation = "." Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If
        Try
            dbBo = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            ro = dbBo.OpenRecordset("Select Activated999 from Businfo")
            ' The Activated999 flag only picks which transaction source (PBO or PBS) the goods-in
            ' query reads. The order queries below always read PBO.
            Dim bActivatedBO As Boolean = ro.Fields("Activated999").Value
            ro.Close()

            iOrdersAvailable = 0

            Dim sArea As String = Trim(getO(sNodes, 1, "Area"))
            If LCase(getO(sNodes, 1, "GenerateType")) = "goodsin" Then
                Dim d1 As Date = CDate(getO(sNodes, 1, "DateFrom"))
                Dim d2 As Date = CDate(getO(sNodes, 1, "DateTo"))
                Dim rp As DAO.Recordset
                Dim rsgi As DAO.Recordset
                ' Product and ProdCsgn are opened as tables with the "Part" index so Seek can be
                ' used. ProdCsgn is sought on part plus area, giving stock for one area, while
                ' Product holds the overall InStkQty.
                roP = dbBo.OpenRecordset("Product")
                roP.Index = "Part"
                rp = dbBo.OpenRecordset("ProdCsgn")
                rp.Index = "Part"
                If bActivatedBO = True Then
                    sStrans = "Select Part from PBO.Stktrans where ID Like 'GI*' and Supp > 0  "
                Else
                    sStrans = "Select Part from PBS.Stktrans where ID Like 'GI*' and Supp > 0  "
                End If
                If sArea > "" Then
                    sStrans &= " and FromArea = '" & sArea.Replace("'", "''") & "'"
                End If
                ' Both dates bound DueDate inclusively. Goods-in IDs start with "GI" and must have
                ' Supp above zero.
                sStrans &= " and duedate >= #" & d1.ToString("dd/MMM/yyyy") & "# and DueDate <= #" & d2.ToString("dd/MMM/yyyy") & "#"
                sStrans &= " order by Part"
                sStrans = setDBOpenString(sStrans, dbLocation)
                rsgi = dbBo.OpenRecordset(sStrans)
                ' Orders are only touched when goods-in rows exist and at least one order type
                ' flag is set. Otherwise the count stays 0.
                If rsgi.RecordCount > 0 AndAlso (fnTrue(getO(sNodes, 1, "COBO")) OrElse fnTrue(getO(sNodes, 1, "COOnly")) OrElse fnTrue(getO(sNodes, 1, "BOOnly"))) Then

                    ' If several type flags are true, the later assignment wins, so BOOnly
                    ' overrides COOnly, which overrides COBO.
                    If fnTrue(getO(sNodes, 1, "COBO")) Then
                        sStrans = "Select * from PBO.Stktrans where (Id Like 'BO*' OR Id Like 'CO*') and Part >'.' "
                    End If
                    If fnTrue(getO(sNodes, 1, "COOnly")) Then
                        sStrans = "Select * from PBO.Stktrans where (Id Like 'CO*') and Part >'.' "
                    End If
                    If fnTrue(getO(sNodes, 1, "BOOnly")) Then
                        sStrans = "Select * from PBO.Stktrans where (Id Like 'BO*') and Part >'.' "
                    End If
                    If sArea > "" Then
                        sStrans &= " and FromArea = '" & sArea.Replace("'", "''") & "'"
                    End If
                    sStrans &= " Order By ID ASC "
                    sStrans = setDBOpenString(sStrans, dbLocation)
                    ro3 = dbBo.OpenRecordset(sStrans)
                    Dim dAvailable As Double = 0

                    If ro3.RecordCount > 0 Then
                        ro3.MoveFirst()
                        Do While ro3.EOF = False
                            ' An order is a candidate only if its part appears among the goods-in
                            ' parts. The lookup is done before EditRec so the match result decides
                            ' which fields get written.
                            rsgi.FindFirst("Part ='" & Trim(ro3.Fields("Part").Value & "").Replace("'", "''") & "'")
                            EditRec(ro3)
                            If rsgi.NoMatch = False Then
                                ro3.Fields("SelectYN").Value = True
                                roP.Seek("=", ro3.Fields("Part").Value & "")
                                If roP.NoMatch = False Then
                                    ' now retrieve csgn info
                                    If sArea > "" Then
                                        rp.Seek("=", roP.Fields("Part").Value & "", sArea)
                                        If rp.NoMatch = False Then
                                            ' With an area given, availability is that area's
                                            ' consignment quantity, with no consignment row
                                            ' meaning 0. Without an area, it is the product's
                                            ' total InStkQty. Val turns blank or non-numeric
                                            ' values into 0.
                                            dAvailable = Val(rp.Fields("InStkQty").Value & "")
                                        Else
                                            dAvailable = 0
                                        End If
                                    Else
                                        dAvailable = Val(roP.Fields("InStkQty").Value & "")
                                    End If
                                Else
                                    dAvailable = 0
                                End If
                                ro3.Fields("Available").Value = dAvailable
                                If fnTrue(getO(sNodes, 1, "InStock")) Then
                                    ' With InStock set, anything under one unit is deselected. For
                                    ' example, an Available of 0.5 leaves SelectYN False even
                                    ' though goods arrived.
                                    If dAvailable < 1 Then
                                        ' When generating COs  we only want those that can be sent if instock conditions apply
                                        ' mark as non selected
                                        ro3.Fields("SelectYN").Value = False
                                    End If
                                End If
                            Else
                                ' A part with no goods-in is deselected, and its Available field
                                ' is left as it was.
                                ro3.Fields("SelectYN").Value = False
                            End If
                            If ro3.Fields("SelectYN").Value = True Then
                                iOrdersAvailable += 1
                            End If
                            ' Each row is saved before moving on. Every visited order row is
                            ' rewritten, so earlier selections from a previous run are always
                            ' replaced.
                            UpdateRec(ro3)
                            ro3.MoveNext()
                        Loop
                    End If
                    ro3.Close()
                End If
                roP.Close()
                rp.Close()
                rsgi.Close()
            End If

            ' With no order type chosen, no order row is touched and the count stays 0.
            If LCase(getO(sNodes, 1, "GenerateType")) = "stocked" AndAlso (fnTrue(getO(sNodes, 1, "COBO")) OrElse fnTrue(getO(sNodes, 1, "COOnly")) OrElse fnTrue(getO(sNodes, 1, "BOOnly"))) Then
                ' A missing or invalid DateTo leaves dDateTo at the default date, which turns off
                ' the ship-date filter below.
                Dim dDateTo As Date = Nothing
                If IsDate(getO(sNodes, 1, "DateTo")) Then
                    dDateTo = CDate(getO(sNodes, 1, "DateTo"))
                End If
                Dim roD As DAO.Recordset
                Dim rg As DAO.Recordset
                roP = dbBo.OpenRecordset("Product")
                roP.Index = "Part"
                rg = dbBo.OpenRecordset("ProdCsgn")
                rg.Index = "Part"
                If fnTrue(getO(sNodes, 1, "COBO")) Then
                    sStrans = "Select * from PBO.Stktrans where (Id Like 'BO*' OR Id Like 'CO*') and Part >'.' "
                End If
                If fnTrue(getO(sNodes, 1, "COOnly")) Then
                    sStrans = "Select * from PBO.Stktrans where (Id Like 'CO*') and Part >'.' "
                End If
                If fnTrue(getO(sNodes, 1, "BOOnly")) Then
                    sStrans = "Select * from PBO.Stktrans where (Id Like 'BO*') and Part >'.' "
                End If
                If sArea > "" Then
                    sStrans &= " and FromArea = '" & sArea.Replace("'", "''") & "'"
                End If
                sStrans &= " Order By ID ASC "
                ' The group code is upper-cased here but compared as stored on the product. The
                ' match is exact, so any difference in case between the two zeroes availability.
                Dim sGrpCode As String = Trim(UCase(getO(sNodes, 1, "GrpCode") & ""))

                sStrans = setDBOpenString(sStrans, dbLocation)
                roD = dbBo.OpenRecordset(sStrans)
                Dim dAvailable As Double = 0
                If roD.RecordCount > 0 Then
                    roD.MoveFirst()
                    Do While roD.EOF = False
                        EditRec(roD)
                        roP.Seek("=", roD.Fields("Part").Value & "")
                        If roP.NoMatch = False Then
                            ' now retrieve csgn info
                            If sArea > "" Then
                                rg.Seek("=", roP.Fields("Part").Value & "", sArea)
                                If rg.NoMatch = False Then
                                    dAvailable = Val(rg.Fields("InStkQty").Value & "")
                                Else
                                    dAvailable = 0
                                End If
                            Else
                                dAvailable = Val(roP.Fields("InStkQty").Value & "")
                            End If
                            ' mod 26/10/2020 check that product is in grp
                            If Trim(sGrpCode) > "" And Trim(roP.Fields("Grpcode").Value & "") <> Trim(sGrpCode & "") Then
                                dAvailable = 0
                            End If
                            If dDateTo <> Nothing Then
                                If IsDate(roD.Fields("Shipdate").Value) And IsDate(dDateTo) Then
                                    ' Orders shipping after DateTo are treated as not available,
                                    ' even when stock exists.
                                    If roD.Fields("Shipdate").Value > dDateTo Then
                                        dAvailable = 0
                                    End If
                                End If
                            End If
                        Else
                            dAvailable = 0
                        End If
                        roD.Fields("Available").Value = dAvailable
                        ' In the stocked run, selection depends only on a positive Available
                        ' value. Unlike the goods-in run, even 0.5 counts as selected.
                        If dAvailable > 0 Then
                            roD.Fields("SelectYN").Value = True
                        Else
                            roD.Fields("SelectYN").Value = False
                        End If
                        If roD.Fields("SelectYN").Value = True Then
                            iOrdersAvailable += 1
                        End If
                        UpdateRec(roD)
                        roD.MoveNext()
                    Loop
                End If
                roD.Close()
                roP.Close()
                rg.Close()
            End If

            dbBo.Close()
            ' Str puts a leading space before non-negative numbers, so Trim is needed. For
            ' example, 3 gives " 3" and the method returns "3".
            GenerateOrdersAvailable = Trim(Str(iOrdersAvailable))
        Catch e As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            ' The "!" prefix lets callers tell an error from a count. The database is closed
            ' through closeDB on this path.
            GenerateOrdersAvailable = "!" & e.Message
            closeDB(dbBo)
        End Try
    End Function

End Class
