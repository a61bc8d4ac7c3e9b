' Applies scheduled future prices and cost to product records in an Access database opened through
' DAO, one batch of at most maxRecords rows per call. ApplyFuturePrices checks a lock, opens
' PBS.Mdb, and reads the system date from Info. It then builds a filtered query ordered by Part
' and edits each matching product that is not fixed-price and whose future start date equals the
' requested date. It returns the part at which to resume, an empty string when the batch reached
' the end, or a message starting with "!" on a lock failure or error. GetProductPriceDX forwards
' to GetProductPriceAltDX with an empty second argument.
Imports System.IO
Imports System.Data.SqlClient
Imports DataEngineSQL.DataServer
Imports Microsoft.Reporting.WebForms
Imports VB = Microsoft.VisualBasic
Imports System.Reflection

Partial Public Class WelriNia

#Region "PBS Procedures"

    REM ====================================================================================================================
    REM  This procedure will apply future Prices and Costs to the Products in the Back Office system - PBS
    REM ====================================================================================================================
    Friend Function ApplyFuturePrices( _
                        ByVal DBLocation As String, _
                        ByVal maxRecords As Integer, _
                        ByVal FromPart As String, _
                        ByVal GrpCode As String, _
                        ByVal SubGroup As String, _
                        ByVal PrefSupp As String, _
                        ByVal FutDate As String, _
                        ByVal Future1 As Boolean, _
                        ByVal Future2 As Boolean, _
                        ByVal Future3 As Boolean, _
                        ByVal Future4 As Boolean, _
                        ByVal Future5 As Boolean, _
                        ByVal Future6 As Boolean, _
                        ByVal FutCost As Boolean _
                        ) As String

        REM read files in the Product File and apply Prices

        Dim lockstat As String

        ' A lock result starting with "!" is passed back unchanged, so callers see the same "!"
        ' failure prefix that the error handler below produces.
        lockstat = getLockStatus(DBLocation, "READ", "")              REM Check for the lock on the file
        If Mid(lockstat, 1, 1) = "!" Then
            Return lockstat
        End If

        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rstT1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim rstT2 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim whereSEL As String

        Dim NextPart As String = ""
        Dim recordcount As Integer = 0
        Dim upd As Integer = 0
        Dim SearchSQL As String = ""

        Try
            ' Expands a relative location against the application base directory, e.g. "./data"
            ' becomes BaseDirectory & "data".
            If VB.Left(DBLocation, 2) = "./" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)

            ' Opens PBS.Mdb non-exclusive and writable (the two False arguments), with the
            ' password supplied through the connect string.
            dbs = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)

            rstT1 = dbs.OpenRecordset("Select PbsDate from Info")
            ' The system date held in Info, not the machine clock, is what gets stamped into
            ' PriceUpdated and LastModified below.
            Dim PbsDate As Date = rstT1.Fields("PBSDate").Value
            ' Implicit string-to-Date conversion; a FutDate that cannot be parsed throws and ends
            ' in the error handler.
            Dim FutureDate As Date = FutDate
            closeRS(rstT1)

            ' Joins each non-blank filter with "and", doubling single quotes, e.g. GrpCode "A" and
            ' FromPart "X1" give "GrpCode='A' and Part >='X1'".
            whereSEL = ""
            If GrpCode > "" Then           REM Group Selection
                If whereSEL > "" Then whereSEL = whereSEL & " and "
                whereSEL = whereSEL & "GrpCode='" & Replace(GrpCode, "'", "''") & "'"
            End If
            If SubGroup > "" Then          REM SubGroup Selection
                If whereSEL > "" Then whereSEL = whereSEL & " and "
                whereSEL = whereSEL & "SubGroup='" & Replace(SubGroup, "'", "''") & "'"
            End If
            If PrefSupp > "" Then           REM Preferred Supplier Selection
                If whereSEL > "" Then whereSEL = whereSEL & " and "
                whereSEL = whereSEL & "PrefSupp='" & Replace(PrefSupp, "'", "''") & "'"
            End If
            If FromPart > "" Then           REM From Part Selection
                If whereSEL > "" Then whereSEL = whereSEL & " and "
                whereSEL = whereSEL & "Part >='" & Replace(FromPart, "'", "''") & "'"
            End If
            ' TOP caps the fetch at maxRecords rows, and the Order By Part makes batches resumable
            ' from NextPart.
            SearchSQL = "Select  top " & Str(maxRecords)
            SearchSQL = SearchSQL & " Part, Price1,Price2,Price3,Price4,Price5,Price6,Future1,Future2,Future3,Future4,Future5,Future6"
            SearchSQL = SearchSQL & " ,CurrCost,FutCost,FutStartDT,PriceLvl, GrpCode, SubGroup, FixPrice,PriceUpdated,LabelRequired,LastModified from Product"

            If whereSEL > "" Then SearchSQL = SearchSQL & " Where " & whereSEL
            SearchSQL = SearchSQL & " Order By Part "

            rstT2 = dbs.OpenRecordset(SearchSQL)

            Dim Updated As Boolean = False
            Dim currprice As Single = 0
            Dim stpWatch As New Stopwatch
            stpWatch.Start()
            If rstT2.RecordCount > 0 Then
                rstT2.MoveFirst()
                Do While Not rstT2.EOF
                    recordcount = recordcount + 1
                    ' The row that reaches maxRecords is not processed. Its Part is returned so
                    ' the caller can pass it back as FromPart, and the ">=" filter then includes
                    ' it. With maxRecords 100, rows 1 to 99 are processed and row 100's part is
                    ' returned. A shorter result ends at EOF with NextPart still "".
                    If recordcount >= maxRecords Then
                        NextPart = Trim(rstT2.Fields("Part").Value & "")
                        Exit Do
                    End If

                    If rstT2.Fields("FixPrice").Value = False Then          REM Alternative Pricing Method
                        If IsDBNull(rstT2.Fields("FutStartDT").Value) = False Then
                            ' Compares dates at day level through the yyyyMMdd text, so any time
                            ' portion of FutStartDT is ignored.
                            If Format(rstT2.Fields("FutStartDT").Value, "yyyyMMdd") = Format(FutureDate, "yyyyMMdd") Then
                                ' Starts the edit that is committed by UpdateRec at the end of
                                ' this block. The pair runs for every date-matched row, even when
                                ' nothing changes.
                                EditRec(rstT2)
                                Updated = False
                                ' Price1 is kept before any change, so the stamping rule below can
                                ' measure how far it moved.
                                currprice = Val(rstT2.Fields("Price1").Value & "")

                                ' A level is applied only when its future value is positive and
                                ' its flag is set. The future value is then zeroed so that a
                                ' repeat run for the same date does not apply it again.
                                If Val(rstT2.Fields("Future1").Value & "") > 0 And Future1 Then
                                    rstT2.Fields("Price1").Value = Val(rstT2.Fields("Future1").Value & "")
                                    rstT2.Fields("Future1").Value = 0
                                    Updated = True
                                End If
                                If Val(rstT2.Fields("Future2").Value & "") > 0 And Future2 Then
                                    rstT2.Fields("Price2").Value = Val(rstT2.Fields("Future2").Value & "")
                                    rstT2.Fields("Future2").Value = 0
                                    Updated = True
                                End If
                                If Val(rstT2.Fields("Future3").Value & "") > 0 And Future3 Then
                                    rstT2.Fields("Price3").Value = Val(rstT2.Fields("Future3").Value & "")
                                    rstT2.Fields("Future3").Value = 0
                                    Updated = True
                                End If
                                If Val(rstT2.Fields("Future4").Value & "") > 0 And Future4 Then
                                    rstT2.Fields("Price4").Value = Val(rstT2.Fields("Future4").Value & "")
                                    rstT2.Fields("Future4").Value = 0
                                    Updated = True
                                End If
                                If Val(rstT2.Fields("Future5").Value & "") > 0 And Future5 Then
                                    rstT2.Fields("Price5").Value = Val(rstT2.Fields("Future5").Value & "")
                                    rstT2.Fields("Future5").Value = 0
                                    Updated = True
                                End If
                                If Val(rstT2.Fields("Future6").Value & "") > 0 And Future6 Then
                                    rstT2.Fields("Price6").Value = Val(rstT2.Fields("Future6").Value & "")
                                    rstT2.Fields("Future6").Value = 0
                                    Updated = True
                                End If

                                ' The cost follows the same rule as the price levels, moving
                                ' FutCost into CurrCost.
                                If Val(rstT2.Fields("FutCost").Value & "") > 0 And FutCost Then
                                    rstT2.Fields("CurrCost").Value = Val(rstT2.Fields("FutCost").Value & "")
                                    rstT2.Fields("FutCost").Value = 0
                                    Updated = True
                                End If
                                ' The start date is cleared only when every future field is zero.
                                ' A level skipped because its flag was off keeps the date alive,
                                ' so a later run for the same date can still apply it. Example:
                                ' Future1 10 is applied and Future2 12 is left with its flag off,
                                ' giving a sum of 12, so FutStartDT is kept.
                                If Val(rstT2.Fields("Future1").Value & "") + Val(rstT2.Fields("Future2").Value & "") +
                                    Val(rstT2.Fields("Future3").Value & "") + Val(rstT2.Fields("Future4").Value & "") +
                                    Val(rstT2.Fields("Future5").Value & "") + Val(rstT2.Fields("Future6").Value & "") +
                                    Val(rstT2.Fields("FutCost").Value & "") = 0 Then
                                    rstT2.Fields("FutStartDt").Value = DBNull.Value
                                End If
                                ' Only a Price1 movement of at least 0.05 stamps PriceUpdated. For
                                ' example, 9.99 to 10.02 (a change of 0.03) is not stamped, and
                                ' changes to levels 2 to 6 never stamp it.
                                If Math.Abs(Val(rstT2.Fields("Price1").Value & "") - currprice) >= 0.05 Then
                                    rstT2.Fields("PriceUpdated").Value = PbsDate
                                End If
                                ' upd counts the records in which at least one future value was
                                ' applied.
                                If Updated Then
                                    upd = upd + 1
                                    rstT2.Fields("LastModified").Value = PbsDate           REM Flag then the for resending
                                End If
                                UpdateRec(rstT2)
                            End If
                        End If
                    End If
                    rstT2.MoveNext()
                Loop
            End If
            stpWatch.Stop()
            ' Handles are released before returning the resume point.
            closeRS(rstT2)
            closeDB(dbs)

            Return NextPart
        Catch ex As Exception
            ' Logs the error under class and method name, then closes every handle. rstT1 may
            ' already have been closed after reading Info.
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            closeRS(rstT1)
            closeRS(rstT2)
            closeDB(dbs)
            ' The "!" prefix is how callers distinguish an error from a resume part.
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Passes an empty string as the second argument to GetProductPriceAltDX, keeps the other
    ''' arguments in order, and returns its result unchanged.
    ''' </summary>
    Friend Function GetProductPriceDX(ByVal SrchProductSQL As String,
                                         ByVal WHArea As String,
                                         ByVal DBLocation As String,
                                         ByVal SearchRecords As Integer,
                                         ByVal CustCode As String,
                                         ByVal RebateYN As Boolean,
                                         ByVal PricingQty As Single
                                         ) As String

        REM This procedure obtains dynamic pricing

        Return GetProductPriceAltDX(SrchProductSQL, "", WHArea, DBLocation, SearchRecords, CustCode, RebateYN, PricingQty)

    End Function

#End Region

End Class
