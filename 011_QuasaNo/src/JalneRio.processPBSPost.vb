' Replays a fixed-column posting log against the pbs.mdb Access database and returns a text
' summary. processPBSPost first reads LastPostingUID from the Businfo table and adds one to get a
' threshold. It then reads PBSPost.LOG line by line and skips every line whose posting UID is
' below that threshold. For each remaining line it works out a transaction type code, hands the
' raw line to the handler for that type and reads back a status string, where a leading "!" marks
' a failure. getDXTrnType supplies the type from the payload when the line's entity column is
' blank.
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio

    ''' <summary>
    ''' Handles at most maxRec matched transactions per call, 100 by default. It returns
    ''' "Processed:&lt;n&gt;:Errors:&lt;n&gt;:&lt;error detail&gt;:&lt;per-line summary&gt;", or "!"
    ''' plus the exception message if anything throws.
    ''' </summary>
    Friend Function processPBSPost(ByVal dbLocation As String,
                                   Optional ByVal maxRec As Double = 100) As String

        Dim db As Database
        Dim rs As Recordset
        Dim lastIdProcessed As Double = 0
        Dim pfx As Double = 0
        ' Incremented for every processed line whose status does not start with "!". That includes
        ' lines whose type matched no Case and so left the status empty.
        Dim processedOK As Integer = 0
        Dim errCount As Integer = 0
        ' Comma-separated error entries, each ending in CRLF. Colons are replaced before it is
        ' returned.
        Dim errDtl As String = ""
        Dim answer As String = ""
        ' Despite its name, this ends up holding the transaction type code that the Select Case
        ' dispatches on.
        Dim pstDate As String = ""
        Dim dxArrayType As String = ""
        Dim trnIsOpen As Boolean = False
        ' Threshold for the posting UID: lines below it are treated as already posted and skipped.
        ' It is set once before the loop and refreshed only after a failed line.
        Dim lastPstUID As Double = 0
        Dim lastPostingUIOK As Double = 0
        ' Counts only lines whose type matched a Case. This is the count compared with maxRec and
        ' reported as "Processed".
        Dim trnCount As Integer = 0
        Dim status As String = ""
        Dim pstEntity As String = ""
        Dim clrString As String = ""
        Dim recordId As String = ""

        ' Set at entry and not cleared anywhere in this function, on either the success or the
        ' error path.
        processingPBSPostLog = True

        Dim streamRead As System.IO.StreamReader
        ' Records whether the log file was opened, so the Catch block closes the reader only when
        ' one exists.
        Dim readingPostLog As Boolean
        readingPostLog = False
        streamRead = Nothing
        Dim entR As String
        Dim pstUIDText As String
        Dim pstUID As Double = 0
        Dim trnDt As DateTime
        Try
            ' Opens the database non-exclusive and writable, using the password in dbPwd, and
            ' reads LastPostingUID from the first Businfo record.
            db = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            rs = db.OpenRecordset("Businfo")
            ' The & "" turns a Null field into an empty string, so Val yields 0 and the threshold
            ' becomes 1. If 250 is stored, Str gives " 250", adding 1 makes 251, and only lines
            ' with UID 251 or above are processed.
            lastPstUID = Trim(Str(Val(rs.Fields("LastPostingUID").Value & "")) + 1)
            rs.Close()
            db.Close()
            ' The database is closed before the log is opened, so each handler is free to open
            ' pbs.mdb itself.
            streamRead = System.IO.File.OpenText(dbLocation & "/PBSPost.LOG")
            readingPostLog = True
            ' Peek returns -1 at end of stream, so the loop runs until the last line or until the
            ' maxRec check exits it.
            While streamRead.Peek >= 0

                entR = streamRead.ReadLine
                trnIsOpen = False
                ' The UID sits in columns 22–31. Val stops at the first non-numeric character, so
                ' a blank field gives 0, which is below any threshold of 1 or more.
                pstUID = Val(Mid(entR, 22, 10))
                If pstUID >= lastPstUID Then

                    ' The stopwatch is started and stopped around each line, but its elapsed time
                    ' is never read here.
                    Dim clock As System.Diagnostics.Stopwatch _
                        = New System.Diagnostics.Stopwatch
                    clock.Start()

                    ' Column layout: 1–16 date and time, 18–20 type code, 22–31 UID, 33–43 entity,
                    ' 44 onward payload. A date that CDate cannot parse throws, and the outer
                    ' Catch then abandons the rest of the log. Lines shorter than 43 characters
                    ' give Mid a negative length and end the run the same way.
                    trnDt = CDate(Trim(Mid(entR, 1, 16)))
                    pstDate = Trim(Mid(entR, 18, 3))
                    pstUIDText = Trim(Mid(entR, 22, 10))
                    pstEntity = Trim(Mid(entR, 33, 11))
                    clrString = Trim(Mid(entR, 44, Len(entR) - 43))
                    recordId = Mid(entR, 1, 43)
                    ' A ":" in the type column means the code is not stored there. Instead the
                    ' first two characters of the entity are used, then refined by the payload
                    ' below. Otherwise the trimmed three-character code, such as "GLJ" or "CRO",
                    ' is used as it stands.
                    If Mid(pstDate, 1, 1) = ":" Then
                        trnIsOpen = True
                        pstDate = Mid(pstEntity, 1, 2)
                        ' An "IE" line whose payload mentions "Deposit" is routed to the
                        ' point-of-sale handler instead of the invoice handler.
                        If pstDate = "IE" Then
                            If InStr(clrString, "Deposit") > 0 Then
                                pstDate = "POS"
                            End If

                        End If
                        ' For "CO", a payload containing "~_Status~_" becomes "POL". The delete
                        ' test runs afterwards, so "Delete~_" within the first 20 payload
                        ' characters wins and gives "COX" even when both match.
                        If pstDate = "CO" Then
                            If InStr(clrString, "~_Status~_") > 0 Then
                                pstDate = "POL"


                            End If
                            If InStr(Mid(clrString, 1, 20), "Delete~_") > 0 Then
                                pstDate = "COX"

                            End If

                        End If
                        ' Quotes share the customer-order delete path: a delete marker turns "QT"
                        ' into "COX".
                        If pstDate = "QT" Then

                            If InStr(Mid(clrString, 1, 20), "Delete~_") > 0 Then
                                pstDate = "COX"

                            End If

                        End If

                        If pstDate = "SO" Then

                            If InStr(Mid(clrString, 1, 20), "Delete~_") > 0 Then
                                pstDate = "SOX"

                            End If

                        End If
                        ' "ExRate" in the payload marks a goods-in line as an import, which is
                        ' dispatched to UpdateGoodsImport.
                        If pstDate = "GI" Then
                            If InStr(clrString, "ExRate") > 0 Then
                                pstDate = "GIM"

                            End If

                        End If
                        If pstDate = "DX" Then
                            pstDate = "PDX"
                        End If

                        ' The code can only be empty here when the trimmed entity is blank. The
                        ' payload's own TrnType or TransactionType field then decides the type.
                        ' "BO" is folded into "CO" afterwards, but the earlier CO refinements do
                        ' not run on it.
                        If pstDate = "" Then
                            If InStr(clrString, "TransactionType") > 0 Then
                                pstDate = getDXTrnType(clrString)
                                If pstDate = "BO" Then pstDate = "CO"
                            End If
                        End If

                    End If


                    ' Reset per line, so a type with no matching Case leaves an empty status. That
                    ' counts as success without raising trnCount.
                    status = ""
                    dxArrayType = pstDate
                    ' Most branches follow one pattern: build the handler, pass the database
                    ' folder, the whole raw line, the numeric UID and usually the entity, call
                    ' ProcessTransaction and copy its Status.
                    Select Case dxArrayType
                        Case "IE"

                            Dim up As UpdateInvoice = New UpdateInvoice
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "WT"

                            Dim wsup As UpdateWorkShop = New UpdateWorkShop
                            trnCount += 1
                            wsup.dbLocation = dbLocation
                            wsup.dxTransaction = entR
                            wsup.PostingUID = Val(pstUIDText)
                            wsup.TransactionID = pstEntity
                            wsup.ProcessTransaction()
                            status = wsup.Status

                        Case "GI"

                            Dim up As UpdateGoodsin = New UpdateGoodsin
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "CO"

                            Dim up As UpdateCustomerOrder = New UpdateCustomerOrder
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        ' Delete lines are reduced to a bare key before dispatch. For
                        ' "…Delete~_CO123 (x)", splitting on "_" takes "CO123 (x)", and cutting at
                        ' "(" leaves "CO123". The split takes only the text between the first and
                        ' second underscores.
                        Case "COX"

                            Dim up As DeleteCustomerOrder = New DeleteCustomerOrder
                            trnCount += 1
                            up.dbLocation = dbLocation
                            If entR.Split("~").Length > 1 Then entR = entR.Split("_")(1)
                            If InStr(entR, "(") > 0 Then entR = entR.Split("(")(0).Trim
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status

                        Case "JCX"

                            Dim up As DeleteJC = New DeleteJC
                            trnCount += 1
                            up.dbLocation = dbLocation
                            If entR.Split("~").Length > 1 Then entR = entR.Split("_")(1)
                            If InStr(entR, "(") > 0 Then entR = entR.Split("(")(0).Trim
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status

                        Case "QT"

                            Dim up As UpdateCustomerOrder = New UpdateCustomerOrder
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "SO"

                            Dim up As UpdateSupplierOrder = New UpdateSupplierOrder
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "SOX"

                            Dim up As DeleteSupplierOrder = New DeleteSupplierOrder
                            trnCount += 1
                            up.dbLocation = dbLocation
                            If entR.Split("~").Length > 1 Then entR = entR.Split("_")(1)
                            If InStr(entR, "(") > 0 Then entR = entR.Split("(")(0).Trim
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status

                        Case "CR"

                            Dim up As UpdateCashOpen = New UpdateCashOpen
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "SP"

                            Dim up As UpdatePmtOpen = New UpdatePmtOpen
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "SI"

                            Dim up As UpdateSupplierBI = New UpdateSupplierBI
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        ' The customer handler is the only one given a PostingUID of 0 rather than
                        ' the UID from the line.
                        Case "CI"
                            Dim up As UpdateCustomerCI = New UpdateCustomerCI
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = 0
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status
                        Case "CRO"
                            Dim up As UpdateCashOut = New UpdateCashOut
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status


                        Case "DIS"
                            Dim up As UpdateDiscount = New UpdateDiscount
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status


                        Case "GIM"

                            Dim up As UpdateGoodsImport = New UpdateGoodsImport
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "RFC"

                            Dim up As UpdateRFC = New UpdateRFC
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        ' Uses the same handler as "RFC" but drops everything from the first "("
                        ' on. It does not apply the "~"/"_" reduction used by the other delete
                        ' types.
                        Case "RFX"

                            Dim up As UpdateRFC = New UpdateRFC
                            trnCount += 1
                            up.dbLocation = dbLocation

                            If InStr(entR, "(") > 0 Then entR = entR.Split("(")(0).Trim
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "ST"

                            Dim up As UpdateStocktake = New UpdateStocktake
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status




                        Case "SC"
                            Dim up As UpdateSupplierCsgn = New UpdateSupplierCsgn
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status

                        Case "POS"

                            Dim up As UpdatePOS = New UpdatePOS
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "BT"

                            Dim up As UpdateBranchTransfer = New UpdateBranchTransfer
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        Case "BTX"

                            Dim up As DeleteBranchTransfer = New DeleteBranchTransfer
                            trnCount += 1
                            up.dbLocation = dbLocation
                            If entR.Split("~").Length > 1 Then entR = entR.Split("_")(1)
                            If InStr(entR, "(") > 0 Then entR = entR.Split("(")(0).Trim
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.ProcessTransaction()
                            status = up.Status

                        ' Two codes share one handler. The entity passed as TransactionID is the
                        ' only per-line difference it receives.
                        Case "KM", "JC"

                            Dim up As UpdateKitMfg = New UpdateKitMfg
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status

                        ' The three GL codes use one handler class and differ only in the
                        ' transactionType property set before ProcessTransaction.
                        Case "GLJ"
                            Dim up As UpdateGL = New UpdateGL
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.transactionType = "GLJ"
                            up.ProcessTransaction()
                            status = up.Status

                        Case "GLP"
                            Dim up As UpdateGL = New UpdateGL
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.transactionType = "GLP"
                            up.ProcessTransaction()
                            status = up.Status
                        Case "GLR"
                            Dim up As UpdateGL = New UpdateGL
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.transactionType = "GLR"
                            up.ProcessTransaction()
                            status = up.Status
                        Case "POL"

                            trnCount += 1
                            Dim reply As String
                            Dim isOnline1 As Boolean = True
                            ' The entity is passed in two argument positions and the online flag
                            ' is always True. The returned string is treated as the status, so a
                            ' leading "!" counts as an error.
                            reply = UpdatePOLOrder(entR, dbLocation, pstEntity, isOnline1, Val(pstUIDText), pstEntity)
                            status = reply
                        Case "OWS"
                            Dim up As UpdateCustomerOrder = New UpdateCustomerOrder
                            trnCount += 1
                            up.dbLocation = dbLocation
                            up.dxTransaction = entR
                            up.PostingUID = Val(pstUIDText)
                            up.TransactionID = pstEntity
                            up.ProcessTransaction()
                            status = up.Status
                        ' The payload is split at the first "||". For "||" at position 60, trans
                        ' is characters 44–59 and Xstr runs from 62 to the end. With no "||" the
                        ' status stays empty, yet trnCount has already been incremented.
                        Case "PDX"

                            Dim up As UpdatePbsData = New UpdatePbsData
                            trnCount += 1

                            Dim pg As Integer = InStr(entR, "||")
                            If pg > 0 Then
                                Dim trans As String = Mid(entR, 44, pg - 44)
                                Dim Xstr As String = Mid(entR, pg + 2, Len(entR) - pg - 1)

                                Dim message As String
                                message = UpdatePBSDataDX(Xstr, trans, dbLocation, "pbs.mdb", "", False, "", True)
                                status = message
                            End If
                        Case "PIX"
                            trnCount += 1
                            Dim messageInfo As String
                            ' The whole raw line goes to updateInfoFields, and its reply becomes
                            ' the status.
                            messageInfo = updateInfoFields(dbLocation, entR, "", True)
                            status = messageInfo

                        Case "FNX"

                            trnCount += 1
                            Dim answerChk As String
                            ' Replacing dbLocation with itself leaves the line unchanged, so the
                            ' raw line is what reaches getSTAFunction.
                            answerChk = getSTAFunction(entR.Replace(dbLocation, dbLocation))
                            status = answerChk

                    End Select
                    ' Counts every line at or above the threshold, whether or not its type
                    ' matched.
                    pfx += 1

                    clock.Stop()
                    ' On failure the threshold is re-read from Businfo, so later lines are
                    ' compared with whatever LastPostingUID holds now. If the re-read throws, the
                    ' old threshold is kept silently. Only the first 50 characters of the status
                    ' go into the error detail.
                    If Mid(status, 1, 1) = "!" Then
                        errCount += 1
                        If errDtl > "" Then errDtl = errDtl & ","

                        errDtl = errDtl & pstUIDText & "-" & pstEntity & " - " & Mid(status, 1, 50) & vbCrLf

                        Try
                            ' Reopens the database just for this read and closes it again, keeping
                            ' the database closed while handlers run.
                            db = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
                            rs = db.OpenRecordset("Businfo")
                            lastPstUID = Trim(Str(Val(rs.Fields("LastPostingUID").Value & "")) + 1)

                            rs.Close()
                            db.Close()
                        Catch ex As Exception
                        End Try
                    Else
                        ' Success path: the threshold is left as it was.
                        processedOK += 1
                    End If
                    ' The status in this summary is cut to 200 characters.
                    answer &= trnDt.ToString("dd/MMM/yy HH.mm") & " - " & pstUIDText & " - " & pstEntity & " - " & Mid(status, 1, 200) & vbCrLf


                    'Lastpbsuidok
                    lastPostingUIOK = Val(Mid(entR, 22, 10))
                    ' Checked after the line is handled, so at most maxRec matched transactions
                    ' run. With maxRec at 0 or below, the first matched line still runs before the
                    ' loop exits.
                    If trnCount >= maxRec Then
                        Exit While
                    End If
                End If
            End While

            streamRead.Close()
            ' Str puts a leading space on non-negative counts, giving for example "Processed:
            ' 3:Errors: 1:". Colons in the detail and summary become "-", and the summary time
            ' uses "HH.mm", so the caller can split the result on ":".
            Return "Processed:" & Str(trnCount) & ":Errors:" & Str(errCount) & ":" & errDtl.Replace(":", "-") & ":" & answer.Replace(":", "-")

        Catch ex As Exception
            ' Any exception discards the counts and summary gathered so far. The reader is closed
            ' only if it was opened, and the caller gets "!" plus the message, matching the error
            ' convention used for handler statuses.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If readingPostLog = True Then
                streamRead.Close()
            End If

            Return "!" & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Derives a type code from a payload that uses escaped separators. "^" becomes "&amp;", and
    ''' "~~", "~_" and "~|" become the PBS table, column and row separators. The TrnType value of
    ''' row 1 in the first table is then read, with TransactionType as a fallback. An empty payload
    ''' returns "".
    ''' </summary>
    Private Function getDXTrnType(ByVal dx As String) As String
        getDXTrnType = ""
        If dx > "" Then
            dx = dx.Replace("^", "&")
            dx = dx.Replace("~~", PBS.splitTables)
            dx = dx.Replace("~_", PBS.splitColumns)
            dx = dx.Replace("~|", PBS.splitRows)

            Dim tables() As String = dx.Split(PBS.splitTables)
            If tables.Length > 0 Then
                Dim rows() As String = tables(0).Split(PBS.splitRows)
                Dim headerRows() As String
                ' headerRows is filled from the second table when one exists, but the type is
                ' worked out from the first table only.
                If tables.Length > 1 Then
                    headerRows = tables(1).Split(PBS.splitRows)
                End If
                getDXTrnType = Trim(PBS.getO(rows, 1, "TrnType"))
                If getDXTrnType = "" Then getDXTrnType = Trim(PBS.getO(rows, 1, "TransactionType"))
                ' Mirrors the refinements in processPBSPost: an ONLINE customer order becomes
                ' "POL", and an "IE" whose first row mentions "Deposit" becomes "POS".
                If getDXTrnType = "CO" And Trim(PBS.getO(rows, 1, "Status")) = "ONLINE" Then getDXTrnType = "POL"
                If getDXTrnType = "IE" And InStr(rows(0), "Deposit") > 0 Then getDXTrnType = "POS"
            End If
        End If
    End Function

End Class
