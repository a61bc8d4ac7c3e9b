' Turns DAO recordsets into delimited text, and holds two helpers for the data-access code around
' them. Each builder reads the whole recordset into memory and writes a header line whose first
' cell is a record count. Cells within a line are joined with "~_" and lines with "~|". Any "~"
' inside a value becomes "-", so these separators cannot be confused with data. The typed builder
' adds a line of field type codes, and both builders report failure by returning the error text
' prefixed with "!". sql999 rewrites table references in a SQL string, and UpdateRec retries a
' recordset update.
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.HttpServerUtility

Partial Class UpdateInvoice

    Friend Function CreateDXFromRecordset(rs As Recordset, recordCount As Integer, headerString As String, Optional maxRecords As Integer = 0, Optional pageField As String = "") As String
        Try

            ' Sets the calling thread to en-AU with day-first short dates, so dates turned into
            ' text by the concatenations below come out as dd/MM/yyyy; the setting stays on the
            ' thread after the function returns.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            Dim pageString As String = ""

            Dim populateSW As New Stopwatch

            ' DAO counts only the rows it has visited, so moving to the last row and back makes
            ' RecordCount the full count before the arrays are sized; the guard skips the moves on
            ' an empty recordset, where there is no row to move to.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If

            Dim recCount As Integer = rs.RecordCount
            Dim выбранныедаты As Integer = recCount

            ' Number of rows to emit: 250 records with maxRecords 100 gives 100, while maxRecords
            ' 0, or any value not below the count, emits every row.
            If maxRecords > 0 And maxRecords < recCount Then
                выбранныедаты = maxRecords
            End If
            Dim numFields As Integer = rs.Fields.Count
            Dim reply As String = ""
            ' Slot 0 holds the count, or a row index on data lines, and slots 1 to numFields hold
            ' the fields; this array is reused as the buffer for every data line, while ob keeps
            ' the header line in slot 0 and one line per emitted row after it.
            Dim header(numFields) As String
            Dim ob(выбранныедаты) As String

            Dim headerSplit(numFields) As String
            Dim ticker As Integer = 0
            Dim headerCounter As Integer

            populateSW.Start()
            If headerString = "" Then
                For Each fld In rs.Fields
                    ticker += 1
                    header(ticker) = fld.Name
                Next
            Else
                ' A custom header list loses its spaces and is split on commas into slots 1
                ' onward. It must not name more columns than the recordset has fields, or the
                ' write falls outside header and the call ends in the catch block. Fewer names
                ' leave trailing slots Nothing, which Join writes as empty cells.
                headerString = headerString.Replace(" ", "")

                headerSplit = headerString.Split(",")
                For ticker = 0 To headerSplit.Length - 1
                    header(ticker + 1) = headerSplit(ticker)
                Next ticker

            End If

            ' Str puts a leading space before a positive number, so Trim is needed: Str(42) is "
            ' 42" and the cell becomes "42". A positive recordCount argument replaces the
            ' recordset's own count in this cell.
            If recordCount > 0 Then
                header(0) = Trim(Str(recordCount))
            Else
                header(0) = Trim(Str(recCount))
            End If

            Dim fieldByWhichYouWantToNameThePicture As Integer = -1
            Dim pictureFileField As Integer = -1


            ' Finds the first picturefile column, ignoring case, and then the first part, custcode
            ' or suppcode column anywhere in the header. Pictures are substituted only when both
            ' are found. The indices are header slots, so with a custom header they point at
            ' whichever field sits in that position.
            For headerCounter = 0 To header.Length - 1
                If LCase(header(headerCounter)) = "picturefile" Then
                    pictureFileField = headerCounter
                    For ticker = 0 To header.Length - 1
                        If LCase(header(ticker)) = "part" Or LCase(header(ticker)) = "custcode" Or LCase(header(ticker)) = "suppcode" Then
                            fieldByWhichYouWantToNameThePicture = ticker
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next

            ob(0) = String.Join("~_", header)

            If recCount > 0 Then
                headerCounter = 0
                ' GetRows returns a two-dimensional array indexed by (field, row) and leaves the
                ' cursor after the rows it read.
                Dim recordsArray As Object = rs.GetRows(выбранныедаты)

                For repCount As Integer = 0 To выбранныедаты - 1
                    ticker = 0
                    ' Slot 0 of each data line is the zero-based position of the row in this
                    ' result, not a stored value.
                    header(ticker) = Trim(Str(repCount))
                    For headerCounter = 0 To numFields - 1
                        ticker += 1
                        ' Replacing every "~" with "-" stops a value from containing "~_" or "~|"
                        ' and breaking the split on the receiving side; the checks that follow
                        ' apply the same replacement again.
                        header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")
                        If InStr(recordsArray(headerCounter, repCount) & "", "~") > 0 Then
                            If InStr(recordsArray(headerCounter, repCount) & "", "~_") > 0 Then
                                header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")
                            End If
                            If InStr(recordsArray(headerCounter, repCount) & "", "~|)_") > 0 Then
                                header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")
                            End If
                            If InStr(recordsArray(headerCounter, repCount) & "", "~~)_") > 0 Then
                                header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")
                            End If
                        End If
                    Next

                    ' If pics\<key>.jpg exists under the application's base directory, the picture
                    ' cell becomes "<key>.jpg"; otherwise a .png is tried; if neither exists, the
                    ' stored value stays. A key of " AB12 " is trimmed, so pics\AB12.jpg is
                    ' checked first.
                    If pictureFileField > -1 And fieldByWhichYouWantToNameThePicture > -1 Then
                        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(header(fieldByWhichYouWantToNameThePicture)) & ".jpg") Then
                            header(pictureFileField) = Trim(header(fieldByWhichYouWantToNameThePicture)) & ".jpg"
                        Else ' If the preferred jpg doesn't exist, check for pngs.
                            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(header(fieldByWhichYouWantToNameThePicture)) & ".png") Then
                                header(pictureFileField) = Trim(header(fieldByWhichYouWantToNameThePicture)) & ".png"
                            End If
                        End If
                    End If
                    ob(repCount + 1) = String.Join("~_", header)

                    ' Three characters are removed from the whole joined line; the separators
                    ' contain none of them, so the cell layout is unaffected.
                    If InStr(ob(repCount + 1), Chr(149)) > 0 Then
                        ob(repCount + 1) = ob(repCount + 1).Replace(Chr(149), "")
                    End If
                    If InStr(ob(repCount + 1), Chr(151)) > 0 Then
                        ob(repCount + 1) = ob(repCount + 1).Replace(Chr(151), "")
                    End If
                    If InStr(ob(repCount + 1), Chr(155)) > 0 Then
                        ob(repCount + 1) = ob(repCount + 1).Replace(Chr(155), "")
                    End If

                Next repCount

                ' GetRows moved the cursor, so the recordset is rewound and walked in full.
                ' pageField is read from records 0, maxRecords, 2×maxRecords and so on: 25 records
                ' with maxRecords 10 give keys from records 0, 10 and 20, joined by "~_". The test
                ' pageField > "" is true for any non-empty name.
                If pageField > "" And maxRecords > 0 And rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Dim pageCount As Integer = 0
                    Dim pageSize As Integer = 0
                    Do Until rs.EOF
                        If pageCount Mod maxRecords = 0 Then
                            If pageSize > 0 Then pageString &= "~_"
                            pageString &= rs.Fields(pageField).Value
                            pageSize += 1
                        End If
                        pageCount += 1

                        rs.MoveNext()
                    Loop
                End If
            End If

            ' The reply is the header line and the data lines joined by "~|", followed by "~%" and
            ' the page keys when there are any. With no records, the reply is only the header
            ' line.
            reply = String.Join("~|", ob)
            If pageString > "" Then
                reply &= "~%" & pageString
            End If
            populateSW.Stop()
            Return reply

        Catch ex As Exception
            ' Any error is logged with the method name and stored in PBS.errorMessage. The message
            ' is returned with a leading "!", which is how callers can tell a failure from data.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return "!" & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Builds the same text as CreateDXFromRecordset, but puts a line of field type codes straight
    ''' after the header and builds no page-key section.
    ''' </summary>
    Friend Function CreateTypedDXFromRecordset(rs As Recordset, recordCount As Integer, Optional headerString As String = "", Optional maxRecords As Integer = 0, Optional pageField As String = "") As String
        Try

            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"

            Dim populateSW As New Stopwatch

            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If

            Dim recCount As Integer = rs.RecordCount
            Dim выбранныедаты As Integer = recCount

            If maxRecords > 0 And maxRecords < recCount Then
                выбранныедаты = maxRecords
            End If
            Dim numFields As Integer = rs.Fields.Count
            Dim reply As String = ""
            Dim header(numFields) As String
            ' Two fixed lines come before the rows, so ob has rows + 2 slots; with zero records
            ' the reply is just the header line and the type line.
            Dim ob(выбранныедаты + 1) As String

            Dim headerSplit(numFields) As String
            Dim ticker As Integer = 0
            Dim headerCounter As Integer

            If recordCount > 0 Then
                header(0) = Trim(Str(recordCount))
            Else
                header(0) = Trim(Str(recCount))
            End If

            If headerString = "" Then
                For Each fld In rs.Fields
                    ticker += 1
                    header(ticker) = fld.Name
                Next
            Else
                headerString = headerString.Replace(" ", "")

                headerSplit = headerString.Split(",")
                For ticker = 0 To headerSplit.Length - 1
                    header(ticker + 1) = headerSplit(ticker)
                Next ticker

            End If

            Dim fieldByWhichYouWantToNameThePicture As Integer = -1
            Dim pictureFileField As Integer = -1


            For headerCounter = 0 To header.Length - 1
                If LCase(header(headerCounter)) = "picturefile" Then
                    pictureFileField = headerCounter
                    For ticker = 0 To header.Length - 1


                        If LCase(header(ticker)) = "part" Or LCase(header(ticker)) = "custcode" Or LCase(header(ticker)) = "suppcode" Then
                            fieldByWhichYouWantToNameThePicture = ticker
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next

            ob(0) = String.Join("~_", header)

            ticker = 0
            ' The type line has "DataType" in slot 0, then each field's DAO type number as text in
            ' recordset field order, whatever a custom header says.
            header(ticker) = "DataType"

            For Each fld In rs.Fields
                ticker += 1
                header(ticker) = Trim(fld.Type)
            Next

            ob(1) = String.Join("~_", header)

            If recCount > 0 Then
                headerCounter = 0
                Dim recordsArray As Object = rs.GetRows(выбранныедаты)
                populateSW.Start()
                For repCount As Integer = 0 To выбранныедаты - 1
                    ticker = 0
                    header(ticker) = Trim(Str(repCount))
                    For headerCounter = 0 To numFields - 1
                        ticker += 1
                        header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")

                        If InStr(recordsArray(headerCounter, repCount) & "", "~") > 0 Then
                            If InStr(recordsArray(headerCounter, repCount) & "", "~_") > 0 Then
                                header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")
                            End If
                            If InStr(recordsArray(headerCounter, repCount) & "", "~|)_") > 0 Then
                                header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")
                            End If
                            If InStr(recordsArray(headerCounter, repCount) & "", "~~)_") > 0 Then
                                header(ticker) = (recordsArray(headerCounter, repCount) & "").Replace("~", "-")
                            End If
                        End If
                    Next



                    If pictureFileField > -1 And fieldByWhichYouWantToNameThePicture > -1 Then
                        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(header(fieldByWhichYouWantToNameThePicture)) & ".jpg") Then
                            header(pictureFileField) = Trim(header(fieldByWhichYouWantToNameThePicture)) & ".jpg"
                        Else ' If the preferred jpg doesn't exist, check for pngs.
                            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(header(fieldByWhichYouWantToNameThePicture)) & ".png") Then
                                header(pictureFileField) = Trim(header(fieldByWhichYouWantToNameThePicture)) & ".png"
                            End If
                        End If
                    End If
                    ' Data lines start at ob(2) because ob(1) holds the type line.
                    ob(repCount + 2) = String.Join("~_", header)
                    If InStr(ob(repCount + 2), Chr(149)) > 0 Then
                        ob(repCount + 2) = ob(repCount + 2).Replace(Chr(149), "")
                    End If
                    If InStr(ob(repCount + 2), Chr(151)) > 0 Then
                        ob(repCount + 2) = ob(repCount + 2).Replace(Chr(151), "")
                    End If
                    If InStr(ob(repCount + 2), Chr(155)) > 0 Then
                        ob(repCount + 2) = ob(repCount + 2).Replace(Chr(155), "")
                    End If
                Next repCount


            End If
            reply = String.Join("~|", ob)
            populateSW.Stop()

            Return reply

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Prefixes references to pbstrans and stktrans with the pbo schema, matching without regard to
    ''' case. The "pbs." forms are replaced first: "from pbs.pbstrans" becomes "from pbo.pbstrans",
    ''' which the later "from pbstrans" pattern no longer matches, so no double prefix appears. Only
    ''' the exact spacings listed are caught. The inserted text is lower case, so "SELECT * FROM
    ''' PBSTrans t" becomes "SELECT * from pbo.pbstrans t".
    ''' </summary>
    Friend Function sql999(sql As String) As String
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, -1, CompareMethod.Text)


        Return sql
    End Function

    ''' <summary>
    ''' Returns True once tbl.Update succeeds. After failures at loopCount 0 to 3 it calls Delay and
    ''' DBEngine.Idle and tries again; the fifth failure stores the message and returns False, so
    ''' there are at most five attempts. The message is cleared first so that a success leaves no
    ''' earlier error behind.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Recordset)
        Dim loopCount As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                If loopCount > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            loopCount += 1
        Loop
    End Function

End Class
