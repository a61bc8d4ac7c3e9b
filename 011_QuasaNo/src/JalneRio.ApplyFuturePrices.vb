' Applies scheduled future prices and a future cost to Product rows in the PBS Access database
' whose future start date equals a given date, then records the run in a posting log.
' ApplyFuturePrices checks the lock status, opens the database and reads the business date from
' Info. It then builds a filtered query ordered by Part and walks the rows, moving each enabled
' future value into its current column. Afterwards it increments LastPostingUID in BusInfo and,
' unless processingPBSPostLog is set, logs a line carrying that UID and every argument. It returns
' the Part where a batch stopped, an empty string when the rows ran out first, or a message
' starting with "!" on failure.
Imports Microsoft.Office.Interop

Partial Public Class JalneRio

    Friend Function ApplyFuturePrices(ByVal DBLocation As String, ByVal maxRecords As Integer,
                                      ByVal FromPart As String, ByVal GrpCode As String, ByVal SubGroup As String,
                                      ByVal PrefSupp As String, ByVal FutDate As String, ByVal Future1 As Boolean,
                                      ByVal Future2 As Boolean, ByVal Future3 As Boolean, ByVal Future4 As Boolean,
                                      ByVal Future5 As Boolean, ByVal Future6 As Boolean, ByVal FutCost As Boolean) As String

        Dim LockStatus As String

        ' A lock status starting with "!" is returned unchanged; the catch block uses the same "!"
        ' prefix, so callers can test the first character for failure.
        LockStatus = getLockStatus(DBLocation, "READ", "")
        If Mid(LockStatus, 1, 1) = "!" Then Return LockStatus
        '----PBS FILE----
        Dim rs, rsI As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim dbT As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim strSql As String = ""
        Dim LastPart As String = ""
        Dim i = 0
        Dim CountPrice = 0
        Dim msg As String


        Try
            ' A location starting "./" is resolved against the application base directory, so
            ' "./data" becomes the base directory followed by "data".
            If Left(DBLocation, 2) = "./" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            dbT = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)

            rs = dbT.OpenRecordset("Select PbsDate from Info")
            ' PbsDate is the business date later stamped into PriceUpdated and LastModified;
            ' FutDate converts implicitly to Date, so an unparsable string throws into the catch
            ' block.
            Dim PbsDate As Date = rs.Fields("PBSDate").Value
            Dim PriceDate As Date = FutDate
            closeRS(rs)

            Dim WhereStr As String = ""
            ' Each non-empty filter adds an equality clause joined with " and "; doubling single
            ' quotes keeps each value inside its SQL string literal.
            If GrpCode > "" Then
                If WhereStr > "" Then WhereStr = WhereStr & " and "
                WhereStr = WhereStr & "GrpCode='" & GrpCode.Replace("'", "''") & "'"
            End If

            If SubGroup > "" Then
                'Do not include blank or zero subgroups
                If WhereStr > "" Then WhereStr = WhereStr & " and "
                WhereStr = WhereStr & "SubGroup='" & SubGroup.Replace("'", "''") & "'"
            End If

            If PrefSupp > "" Then
                If WhereStr > "" Then WhereStr = WhereStr & " and "
                WhereStr = WhereStr & "PrefSupp='" & PrefSupp.Replace("'", "''") & "'"
            End If

            If FromPart > "" Then
                If WhereStr > "" Then WhereStr = WhereStr & " and "
                ' FromPart is an inclusive lower bound, so passing back the Part returned by a
                ' previous call resumes from that row.
                WhereStr = WhereStr & "Part >='" & FromPart.Replace("'", "''") & "'"
            End If
            strSql = "Select  top " & Str(maxRecords)

            strSql = strSql & " Part, Price1,Price2,Price3,Price4,Price5,Price6,Future1,Future2,Future3,Future4,Future5,Future6"
            strSql = strSql & " ,CurrCost,FutCost,FutStartDT,PriceLvl, GrpCode, SubGroup, FixPrice,PriceUpdated,LabelRequired,LastModified from Product"


            If WhereStr > "" Then strSql = strSql & " Where " & WhereStr
            strSql = strSql & " Order By Part "

            rs = dbT.OpenRecordset(strSql)

            Dim FoundFuturePrices As Boolean = False
            Dim CurrPrice As Single = 0
            Dim s As New Stopwatch
            s.Start()
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While Not rs.EOF


                    i = i + 1

                    ' Because i is incremented before this check, only maxRecords - 1 rows are
                    ' processed. With maxRecords 100, rows 1 to 99 are handled, and the 100th
                    ' row's Part is returned unprocessed so the next call starts on it. When fewer
                    ' than maxRecords rows match, LastPart stays empty.
                    If i >= maxRecords Then
                        LastPart = Trim(rs.Fields("Part").Value & "")
                        Exit While
                    End If
                    If rs.Fields("FixPrice").Value = False Then   'Don't put future prices in fix prices
                        If Not IsDBNull(rs.Fields("FutStartDT").Value) Then
                            ' Dates are compared as yyyyMMdd strings so the time of day is
                            ' ignored.
                            If Format(rs.Fields("FutStartDT").Value, "yyyyMMdd") = Format(PriceDate, "yyyyMMdd") Then
                                EditRec(rs)
                                FoundFuturePrices = False
                                ' Price1 is saved before any change so the size of its move can be
                                ' measured after the future values are applied.
                                CurrPrice = Val(rs.Fields("Price1").Value & "")
                                ' A future value is applied only when it is positive and its flag
                                ' is set, and it is then zeroed so it cannot be applied twice.
                                If Val(rs.Fields("Future1").Value & "") > 0 And Future1 Then
                                    rs.Fields("Price1").Value = Val(rs.Fields("Future1").Value & "")
                                    rs.Fields("Future1").Value = 0
                                    FoundFuturePrices = True
                                End If
                                If Val(rs.Fields("Future2").Value & "") > 0 And Future2 Then
                                    rs.Fields("Price2").Value = Val(rs.Fields("Future2").Value & "")
                                    rs.Fields("Future2").Value = 0
                                    FoundFuturePrices = True
                                End If
                                If Val(rs.Fields("Future3").Value & "") > 0 And Future3 Then
                                    rs.Fields("Price3").Value = Val(rs.Fields("Future3").Value & "")
                                    rs.Fields("Future3").Value = 0
                                    FoundFuturePrices = True
                                End If
                                If Val(rs.Fields("Future4").Value & "") > 0 And Future4 Then
                                    rs.Fields("Price4").Value = Val(rs.Fields("Future4").Value & "")
                                    rs.Fields("Future4").Value = 0
                                    FoundFuturePrices = True
                                End If
                                If Val(rs.Fields("Future5").Value & "") > 0 And Future5 Then
                                    rs.Fields("Price5").Value = Val(rs.Fields("Future5").Value & "")
                                    rs.Fields("Future5").Value = 0
                                    FoundFuturePrices = True
                                End If
                                If Val(rs.Fields("Future6").Value & "") > 0 And Future6 Then
                                    rs.Fields("Price6").Value = Val(rs.Fields("Future6").Value & "")
                                    rs.Fields("Future6").Value = 0
                                    FoundFuturePrices = True
                                End If
                                If Val(rs.Fields("FutCost").Value & "") > 0 And FutCost Then
                                    rs.Fields("CurrCost").Value = Val(rs.Fields("FutCost").Value & "")
                                    rs.Fields("FutCost").Value = 0
                                    FoundFuturePrices = True
                                End If

                                ' The start date is cleared only when every future value is now
                                ' zero. If a flag was off and its future value is still positive,
                                ' the date stays, so a later call with the same date can apply it.
                                If Val(rs.Fields("Future1").Value & "") + Val(rs.Fields("Future2").Value & "") + Val(rs.Fields("Future3").Value & "") + Val(rs.Fields("Future4").Value & "") + Val(rs.Fields("Future5").Value & "") + Val(rs.Fields("Future6").Value & "") + Val(rs.Fields("FutCost").Value & "") = 0 Then
                                    rs.Fields("FutStartDt").Value = System.DBNull.Value
                                End If

                                ' PriceUpdated is stamped only for a real move in Price1, for
                                ' example 10.00 to 10.50, but not 10.00 to 10.04.
                                If Math.Abs(Val(rs.Fields("Price1").Value & "") - CurrPrice) >= 0.05 Then
                                    rs.Fields("PriceUpdated").Value = PbsDate
                                End If

                                ' CountPrice counts rows where at least one value was applied; it
                                ' is not part of the return value.
                                If FoundFuturePrices Then
                                    CountPrice = CountPrice + 1
                                    rs.Fields("LastModified").Value = PbsDate
                                End If
                                ' Every row whose date matched is written back, even when no flag
                                ' applied a value.
                                UpdateRec(rs)

                            End If
                        End If
                    End If
                    rs.MoveNext()
                End While
            End If
            s.Stop()
            closeRS(rs)


            Dim rsT As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim NextUID As Double = 0
            ' LastPostingUID is incremented on every successful run, even when no row changed, and
            ' the new value identifies this run in the log entry.
            rsT = dbT.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rsT)
            rsT.Fields("LastPostingUID").Value = Val(rsT.Fields("LastPostingUID").Value & "") + 1
            NextUID = rsT.Fields("LastPostingUID").Value
            UpdateRec(rsT)
            rsT.Close()

            dbT.Close()
            If Not processingPBSPostLog Then
                ' The UID is right-aligned and the "FX" command left-aligned, each in 10
                ' characters, giving fixed-width columns in the log line.
                Dim Processor As String = RSet(Str(NextUID), 10)
                Dim Cmd As String = LSet("FX", 10)
                Dim p As String = "f=applyfutureprices&dblocation=" & DBLocation & "&maxrecordsb=" & maxRecords & "&frompart=" & FromPart & "&grpcode=" & GrpCode & "&subgroup=" & SubGroup & "&prefsupp=" & PrefSupp & "&futdate=" & FutDate
                p = p & "&future1=" & Future1 & "&future2=" & Future2 & "&future3=" & Future3 & "&future4=" & Future4 & "&future5=" & Future5 & "&future6=" & Future6 & "&futcost=" & FutCost

                ' CR and LF are stripped so each log entry stays on one line.
                msg = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & Processor & " " & Cmd & " " & p.Replace(vbCr, "").Replace(vbLf, "")
                Call updatePBSPostLog(DBLocation, msg)
            End If


            Return LastPart
        Catch ex As Exception
            ' On any error the message is logged, the database is closed, and "!" plus the message
            ' is returned in place of a Part.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            closeDB(dbT)
            ApplyFuturePrices = "!" & ex.Message
        End Try

    End Function

End Class
