' Works out which open order transactions can be filled from stock: it writes an Available
' quantity and a SelectYN flag onto each matching stock transaction row and returns how many rows
' ended up selected, as text. The request string is decoded into records, and every named setting
' is then read with getO from element 1. The call first checks locks, then normalises the database
' folder, opens pbs.mdb and reads its Activated999 flag. That flag chooses between the PBO and PBS
' tables for goods-in and job-card reads. It then runs either the goods-in pass or the stocked
' pass, and any failure comes back as "!" followed by the error message.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.Odbc.OdbcRowUpdatingEventArgs
Imports Microsoft.Office.Interop.Access
Imports Microsoft.VisualBasic

Imports System.Data.OleDb


Partial Public Class JalneRio

    Friend Function GenerateOrdersAvailable( _
        ByVal dxGenerate As String, _
        ByVal dbLocation As String _
    ) As String


        Dim rstA00 As Dao.Recordset


        ' These single-character markers replace the two-character escape tokens, so the request
        ' can be split on one character.
        Dim Tab As String = Chr(149)
        Dim Det As String = Chr(151)
        Dim Rec As String = Chr(155)


        Dim arrString() As String

        Dim sTmp As String
        Dim retValue As String
        Dim livedb As Boolean


        Dim dxFromArea As String
        Dim iCount As Integer
        Dim rstP As Dao.Recordset
        Dim rstCs As Dao.Recordset
        Dim dtDateFrom As Date
        Dim dtDateTo As Date
        Dim dtDueDate As Date
        Dim dQty As Double
        Dim rstStk As Dao.Recordset
        Dim rstTrans As Dao.Recordset
        Dim tmpGrpCode As String


        ' An empty request falls back to a built-in sample. Its element 0 lists the field names
        ' and element 1 holds the values.
        If dxGenerate = "" Then
            dxGenerate = "GenerateType~_Area~_DateFrom~_DateTo~_GrpCode~_COBO~_COOnly~_BOOnly~_JobCards~_InStock"
            dxGenerate = dxGenerate & "~|"
            dxGenerate = dxGenerate & "stocked~_HOFF01~_~_17/Feb/2016~_~_false~_true~_false~_false~_false"

        End If


        ' "~~" is replaced first because the tokens can overlap: in "~~_", replacing "~_" first
        ' would leave "~" plus a detail marker instead of a tab marker plus "_".
        dxGenerate = dxGenerate.Replace("~~", Tab)
        dxGenerate = dxGenerate.Replace("~_", Det)
        dxGenerate = dxGenerate.Replace("~|", Rec)


        arrString = dxGenerate.Split(CChar(Rec))

        ' A lock result starting with "!" is returned unchanged, before any database is opened.
        Dim sLocks As String = getLockStatus(dbLocation, "READ", "")
        If Mid(sLocks, 1, 1) = "!" Then
            retValue = sLocks
            Return retValue
        End If

        ' "." becomes the application folder, and "./a/b" becomes the application folder followed
        ' by "a\b".
        If dbLocation = "." Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        ' A bare name with no backslash is turned into a path. "data" becomes "\data", and "x.y"
        ' has its dots turned into backslashes, giving "x\y".
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If


        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        ' A trailing backslash is guaranteed so that "pbs.mdb" can be appended directly; an empty
        ' location ends as "c:\pbsvb\".
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If


        Dim dbsA00 As Dao.Database = Nothing
        Try
            dbsA00 = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            rstA00 = dbsA00.OpenRecordset("Select Activated999 from Businfo")
            ' livedb picks PBO.Stktrans for goods-in and job cards when True, and PBS.Stktrans
            ' when False.
            livedb = rstA00.Fields!Activated999.Value
            rstA00.Close()

            sTmp = ""
            iCount = 0
            dxFromArea = Trim(getO(arrString, 1, "Area")) ' Mandatory single value


            ' The goods-in pass gathers the parts received (Supp > 0) in the date range and area,
            ' then marks orders only for those parts.
            If LCase(getO(arrString, 1, "GenerateType")) = "goodsin" Then
                ' These assignments convert text implicitly, so a value that cannot become a date
                ' raises an error that the Catch turns into a "!" result.
                dtDateFrom = getO(arrString, 1, "DateFrom")
                dtDateTo = getO(arrString, 1, "DateTo")

                rstP = dbsA00.OpenRecordset("Product")
                rstP.Index = "Part"

                'EngineMarque
                rstCs = dbsA00.OpenRecordset("ProdCsgn")
                rstCs.Index = "Part"

                If livedb Then
                    sTmp = "Select Part from PBO.Stktrans where ID Like 'GI*' and Supp > 0  "
                Else
                    sTmp = "Select Part from PBS.Stktrans where ID Like 'GI*' and Supp > 0  "
                End If
                If dxFromArea > "" Then
                    sTmp = sTmp & " and FromArea = '" & Replace(dxFromArea, "'", "''") & "'"
                End If

                ' Both date bounds are inclusive and are written as dd/MMM/yyyy inside #
                ' delimiters.
                sTmp = sTmp & " and duedate >= #" & dtDateFrom.ToString("dd/MMM/yyyy") & "# and DueDate <= #" & dtDateTo.ToString("dd/MMM/yyyy") & "#"
                sTmp = sTmp & " order by Part"
                sTmp = setDBOpenString(sTmp, dbLocation)
                rstStk = dbsA00.OpenRecordset(sTmp)

                ' Orders are only touched when at least one goods-in row exists and an order-type
                ' flag is set.
                If rstStk.RecordCount > 0 AndAlso (fnTrue(getO(arrString, 1, "COBO")) OrElse fnTrue(getO(arrString, 1, "COOnly")) OrElse fnTrue(getO(arrString, 1, "BOOnly"))) Then

                    ' Each flag overwrites sTmp, so when several are True the last one checked
                    ' wins. Order rows always come from PBO.
                    If fnTrue(getO(arrString, 1, "COBO")) Then
                        sTmp = "Select * from PBO.Stktrans where (Id Like 'BO*' OR Id Like 'CO*') and Part >'.' "
                    End If

                    If fnTrue(getO(arrString, 1, "COOnly")) Then
                        sTmp = "Select * from PBO.Stktrans where (Id Like 'CO*') and Part >'.' "
                    End If

                    If fnTrue(getO(arrString, 1, "BOOnly")) Then
                        sTmp = "Select * from PBO.Stktrans where (Id Like 'BO*') and Part >'.' "
                    End If
                    If dxFromArea > "" Then
                        sTmp = sTmp & " and FromArea = '" & Replace(dxFromArea, "'", "''") & "'"
                    End If
                    sTmp = sTmp & " Order By ID ASC "
                    sTmp = setDBOpenString(sTmp, dbLocation)
                    rstTrans = dbsA00.OpenRecordset(sTmp)
                    dQty = 0
                    If rstTrans.RecordCount > 0 Then
                        rstTrans.MoveFirst()
                        Do While Not rstTrans.EOF
                            ' A hit in rstStk means this order's part had goods in during the
                            ' period. A miss deselects the row.
                            rstStk.FindFirst("Part ='" & Replace(Trim(rstTrans.Fields("Part").Value & ""), "'", "''") & "'")
                            ' Every visited row is edited and written back, including rows that
                            ' end up deselected, so earlier selections are always overwritten.
                            EditRec(rstTrans)

                            If Not rstStk.NoMatch Then
                                rstTrans.Fields("SelectYN").Value = True

                                rstP.Seek("=", rstTrans.Fields("Part").Value & "")


                                If Not rstP.NoMatch Then

                                    ' Lookup ASQ file for Quantity Available.
                                    If dxFromArea > "" Then
                                        ' With an area, stock comes from ProdCsgn keyed by part
                                        ' and area. Without one it comes from the product's own
                                        ' InStkQty. Val turns blank text into 0.
                                        rstCs.Seek("=", rstP.Fields("Part").Value & "", dxFromArea)

                                        If Not rstCs.NoMatch Then
                                            dQty = Val((rstCs.Fields("InStkQty").Value & ""))
                                        Else
                                            dQty = 0
                                        End If
                                    Else
                                        dQty = Val((rstP.Fields("InStkQty").Value & ""))
                                    End If
                                Else ' Part no longer exists in the Product file??? 
                                    dQty = 0
                                End If

                                rstTrans.Fields("Available").Value = dQty
                                ' With InStock set, a row needs at least 1 unit available, so 0.5
                                ' deselects it.
                                If fnTrue(getO(arrString, 1, "InStock")) Then
                                    If dQty < 1 Then
                                        rstTrans.Fields("SelectYN").Value = False
                                    End If
                                End If

                            Else
                                rstTrans.Fields("SelectYN").Value = False

                            End If
                            If rstTrans.Fields("SelectYN").Value = True Then iCount = iCount + 1

                            UpdateRec(rstTrans)
                            rstTrans.MoveNext()
                        Loop
                    End If
                    rstTrans.Close()

                End If

                rstP.Close()
                rstCs.Close()
                rstStk.Close()
            End If

            ' The stocked pass runs only when at least one of the four order-type flags is True.
            If LCase(getO(arrString, 1, "GenerateType")) = "stocked" AndAlso (fnTrue(getO(arrString, 1, "COBO")) OrElse fnTrue(getO(arrString, 1, "COOnly")) OrElse fnTrue(getO(arrString, 1, "BOOnly")) OrElse fnTrue(getO(arrString, 1, "JobCards"))) Then


                ' Nothing leaves dtDueDate at its minimum value, which means no ship-date cutoff
                ' is applied.
                dtDueDate = Nothing
                If IsDate(getO(arrString, 1, "DateTo")) Then
                    dtDueDate = getO(arrString, 1, "DateTo")
                End If


                rstP = dbsA00.OpenRecordset("Product")
                rstP.Index = "Part"

                'EngineMarque
                rstCs = dbsA00.OpenRecordset("ProdCsgn")
                rstCs.Index = "Part"

                If fnTrue(getO(arrString, 1, "COBO")) Then
                    sTmp = "Select * from PBO.Stktrans where (Id Like 'BO*' OR Id Like 'CO*') and Part >'.' "
                End If

                If fnTrue(getO(arrString, 1, "COOnly")) Then
                    sTmp = "Select * from PBO.Stktrans where (Id Like 'CO*') and Part >'.' "
                End If

                If fnTrue(getO(arrString, 1, "BOOnly")) Then
                    sTmp = "Select * from PBO.Stktrans where (Id Like 'BO*') and Part >'.' "
                End If

                ' JobCards is checked last, so it overrides the other flags, and its table follows
                ' livedb.
                If fnTrue(getO(arrString, 1, "JobCards")) Then
                    If livedb Then
                        sTmp = "Select * from PBO.Stktrans where (Id Like 'JC*') and Part >'.' "
                    Else
                        sTmp = "Select * from PBS.Stktrans where (Id Like 'JC*') and Part >'.' "
                    End If
                End If

                If dxFromArea > "" Then
                    sTmp = sTmp & " and FromArea = '" & Replace(dxFromArea, "'", "''") & "'"
                End If
                sTmp = sTmp & " Order By ID ASC "

                ' A non-blank group code restricts availability to products in that group; other
                ' parts get 0 below.
                tmpGrpCode = Trim(UCase(getO(arrString, 1, "GrpCode") & ""))


                sTmp = setDBOpenString(sTmp, dbLocation)
                rstTrans = dbsA00.OpenRecordset(sTmp)
                dQty = 0
                If rstTrans.RecordCount > 0 Then

                    rstTrans.MoveFirst()
                    Do While Not rstTrans.EOF
                        EditRec(rstTrans)
                        rstP.Seek("=", rstTrans.Fields("Part").Value & "")
                        If Not rstP.NoMatch Then
                            If dxFromArea > "" Then
                                rstCs.Seek("=", rstP.Fields("Part").Value & "", dxFromArea)
                                If Not rstCs.NoMatch Then
                                    dQty = Val((rstCs.Fields("InStkQty").Value & ""))
                                Else
                                    dQty = 0
                                End If
                            Else
                                dQty = Val((rstP.Fields("InStkQty").Value & ""))
                            End If

                            If Trim(tmpGrpCode) > "" And Not Trim(rstP.Fields("Grpcode").Value & "") = Trim(tmpGrpCode & "") Then
                                dQty = 0 ' This part is not in the required Group / Fabric, so no available qty.
                            End If


                            ' A row whose Shipdate is after DateTo cannot be filled. For example,
                            ' with DateTo on the 10th, a row shipping on the 12th gets 0.
                            If Not dtDueDate = Nothing Then
                                If IsDate(rstTrans.Fields("Shipdate").Value) And IsDate(dtDueDate) Then
                                    If rstTrans.Fields("Shipdate").Value > dtDueDate Then dQty = 0 ' We can't fill this one
                                End If
                            End If
                        Else
                            dQty = 0
                        End If

                        rstTrans.Fields("Available").Value = dQty

                        ' Here selection depends only on dQty > 0, so 0.5 counts as available,
                        ' unlike the goods-in pass with InStock set.
                        If dQty > 0 Then
                            rstTrans.Fields("SelectYN").Value = True
                        Else
                            rstTrans.Fields("SelectYN").Value = False
                        End If
                        If rstTrans.Fields("SelectYN").Value = True Then iCount = iCount + 1

                        UpdateRec(rstTrans)
                        rstTrans.MoveNext()
                    Loop
                End If
                rstTrans.Close()
                rstP.Close()
                rstCs.Close()
            End If


            dbsA00.Close()
            ' Str puts a leading space before positive numbers, so Trim is needed: 3 selected rows
            ' return "3".
            retValue = Trim(Str(iCount))

        Catch ex As Exception
            ' The error is logged and the database is closed, and the returned message gets a "!"
            ' prefix so callers can tell it apart from a count.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            retValue = "!" & ex.Message
            closeDB(dbsA00)
        End Try

        Return retValue
    End Function

End Class
