' Reads a fixed-width posting log stored beside an Access database and dispatches each new entry
' to a processor chosen by its posting type. It resumes after the LastPostingUID kept in the
' Businfo table and collects counts, error text and a per-line log into one summary string. Most
' processors follow the same sequence: set dbLocation, dxTransaction, PostingUID and usually
' TransactionID, call ProcessTransaction, then read Status. Failures throughout are reported as
' strings starting with "!", including those from getWData and getHashArray. The remaining helpers
' post form data over HTTP, gzip or un-gzip byte arrays, and hash a file chunk by chunk with MD5.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.IO
Imports GemBox.Spreadsheet

Partial Public Class WelriNia

    ''' <summary>
    ''' Returns "Processed:" &amp; Str(PostCount) &amp; ":Errors:" &amp; Str(ErrorCount) &amp; ":"
    ''' followed by the error list and the line log. Str puts a leading space before positive
    ''' numbers, so three postings with no errors start "Processed: 3:Errors: 0:". Any exception
    ''' returns "!" plus its message instead. maxRec caps the number of dispatched postings, not the
    ''' number of log lines read.
    ''' </summary>
    Friend Function processPBSPost(dbLocation As String, Optional maxRec As Double = 100) As String

        ' MaxPostUID holds the UID parsed from the current log line. lastProcessedUID holds the
        ' UID of the last line that went through dispatch.
        Dim MaxPostUID As Double = 0, lastProcessedUID As Double = 0
        Dim TotalCount As Double = 0, PostCount As Integer = 0, ErrorCount As Integer = 0
        Dim printErrors As String = "", printLog As String = ""
        Dim processDate As Date, printErrorLine As String = "", PostingType As String = ""
        Dim transactionType As String = "", Reprocess As Boolean = False, minPostUID As Double = 0, maxInvoicedPostUID As Double = 0
        Dim logCount As Integer = 0, LastPBSprocessed As String = "", TransactionID As String = "", TransactionType25 As String = ""
        Dim tranProcessed As Boolean = False
        Dim lgReader As System.IO.StreamReader = Nothing

        Try


            Dim infoDB As Microsoft.Office.Interop.Access.Dao.Database, oRS As Microsoft.Office.Interop.Access.Dao.Recordset


            ' The database is opened shared and writable. dbPwd supplies the password in the DAO
            ' connect string.
            infoDB = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            oRS = infoDB.OpenRecordset("Businfo")
            ' Processing starts one past the stored UID. A stored 1500 gives Str(1501) = " 1501",
            ' which is trimmed and converted back to 1501. A null or empty field becomes Val("") =
            ' 0, so processing starts at UID 1.
            minPostUID = Trim(Str(Val(oRS.Fields("LastPostingUID").Value & "")) + 1)

            oRS.Close()
            infoDB.Close()
            Dim strRec As String

            ' The log is read line by line from the start. Lines at or below the stored UID are
            ' only skipped, not removed.
            lgReader = File.OpenText(dbLocation & "\PBSPost.log")
            ' This flag is set only after OpenText succeeds. The Catch block relies on it so it
            ' never calls Close on a reader that was never opened.
            tranProcessed = True
            Do While lgReader.Peek() >= 0
                strRec = lgReader.ReadLine()
                Reprocess = False


                ' The record layout is fixed-width: columns 1-16 hold the date, 18-20 the posting
                ' type, 22-31 the UID, 33-43 the transaction ID, and 44 onward the payload. A
                ' non-numeric UID field reads as 0, so that line is always skipped because
                ' minPostUID is at least 1.
                MaxPostUID = Val(Mid(strRec, 22, 10))
                If MaxPostUID >= minPostUID Then

                    Dim transactionStopWatch As New Stopwatch()
                    transactionStopWatch.Start()
                    ' The trimmed text is converted to Date implicitly under Option Strict Off. A
                    ' malformed date throws, and the Catch block then abandons the rest of the
                    ' run.
                    processDate = Trim(Mid(strRec, 1, 16))
                    PostingType = Trim(Mid(strRec, 18, 3))
                    TransactionID = Trim(Mid(strRec, 33, 11))
                    ' The payload takes everything from column 44 onward. On a line shorter than
                    ' 43 characters the length becomes negative, Mid throws, and the run ends
                    ' through the Catch block.
                    TransactionType25 = Trim(Mid(strRec, 44, Len(strRec) - 43))
                    Dim lastPostingUID As String = Trim(Mid(strRec, 22, 10))
                    LastPBSprocessed = Mid(strRec, 1, 43)


                    ' A ":" in the type column marks a reprocessed entry. Its real type is then
                    ' rebuilt from the first two characters of the transaction ID, refined by
                    ' markers found in the payload.
                    If Mid(PostingType, 1, 1) = ":" Then
                        Reprocess = True
                        PostingType = Mid(TransactionID, 1, 2)
                        If PostingType = "IE" Then
                            If InStr(TransactionType25, "Deposit") > 0 Then PostingType = "POS"

                        End If

                        ' For a CO entry, a "~_Status~_" marker gives POL. "Delete~_" within the
                        ' first 20 payload characters gives COX. The delete test runs second, so
                        ' it overrides POL when both markers are present.
                        If PostingType = "CO" Then
                            If InStr(TransactionType25, "~_Status~_") > 0 Then PostingType = "POL"
                            If InStr(Mid(TransactionType25, 1, 20), "Delete~_") > 0 Then PostingType = "COX"

                        End If
                        ' QT deletions are sent through COX as well, so they reach the same
                        ' DeleteCustomerOrder processor as customer orders.
                        If PostingType = "QT" Then
                            If InStr(Mid(TransactionType25, 1, 20), "Delete~_") > 0 Then PostingType = "COX"

                        End If
                        If PostingType = "SO" Then
                            If InStr(Mid(TransactionType25, 1, 20), "Delete~_") > 0 Then PostingType = "SOX"
                        End If
                        If PostingType = "GI" Then
                            If InStr(TransactionType25, "ExRate") > 0 Then PostingType = "GIM"
                        End If
                        If PostingType = "DX" Then PostingType = "PDX"
                        ' This applies when the transaction ID is empty. The type is then read
                        ' from the encoded payload, which can also yield POL or POS. BO is treated
                        ' as CO.
                        If PostingType = "" Then
                            If InStr(TransactionType25, "TransactionType") > 0 Then

                                PostingType = getDXTrnType(TransactionType25)
                                If PostingType = "BO" Then PostingType = "CO"

                            End If

                        End If
                    End If

                    ' printLog is cleared for each line. A type matching no branch below leaves it
                    ' empty. That line is then logged as a success but does not increase
                    ' PostCount, so it does not count toward maxRec.
                    printLog = ""
                    transactionType = PostingType
                    ' Each branch compares against a different literal, so at most one processor
                    ' runs per line. Every branch increments PostCount before calling its
                    ' processor.
                    If transactionType = "IE" Then
                        Dim processInvoice As New UpdateInvoice()
                        PostCount += 1
                        processInvoice.dbLocation = dbLocation
                        processInvoice.dxTransaction = strRec
                        ' PostingUID is taken from the UID column, read again from the text
                        ' captured before any branch reshapes strRec.
                        processInvoice.PostingUID = Val(lastPostingUID)
                        processInvoice.TransactionID = TransactionID
                        processInvoice.ProcessTransaction()
                        printLog = processInvoice.Status


                    End If

                    If transactionType = "WT" Then
                        Dim processWorkShop As New UpdateWorkShop()
                        PostCount += 1
                        processWorkShop.dbLocation = dbLocation
                        processWorkShop.dxTransaction = strRec
                        processWorkShop.PostingUID = Val(lastPostingUID)
                        processWorkShop.TransactionID = TransactionID
                        processWorkShop.ProcessTransaction()
                        printLog = processWorkShop.Status

                    End If

                    If transactionType = "GI" Then
                        Dim processGoodsin As New UpdateGoodsin()
                        PostCount += 1
                        processGoodsin.dbLocation = dbLocation
                        processGoodsin.dxTransaction = strRec
                        processGoodsin.PostingUID = Val(lastPostingUID)
                        processGoodsin.TransactionID = TransactionID
                        processGoodsin.ProcessTransaction()
                        printLog = processGoodsin.Status


                    End If

                    If transactionType = "CO" Then
                        Dim processCO As New UpdateCustomerOrder()
                        PostCount += 1
                        processCO.dbLocation = dbLocation
                        processCO.dxTransaction = strRec
                        processCO.PostingUID = Val(lastPostingUID)
                        processCO.TransactionID = TransactionID
                        processCO.ProcessTransaction()
                        printLog = processCO.Status

                    End If

                    If transactionType = "COX" Then
                        Dim processCO As New DeleteCustomerOrder()
                        PostCount += 1
                        processCO.dbLocation = dbLocation
                        ' If the line contains "~", strRec is replaced by the text between its
                        ' first and second "_". Because strRec itself is overwritten, everything
                        ' later in this iteration, including the UID read near the end of the
                        ' loop, sees the shortened text.
                        If strRec.Split("~").Length > 1 Then strRec = strRec.Split("_")(1)
                        processCO.dxTransaction = strRec
                        processCO.PostingUID = Val(lastPostingUID)
                        processCO.ProcessTransaction()
                        printLog = processCO.Status

                    End If


                    ' JCX is never produced by the reprocess mapping above. It is reached only
                    ' when the type column itself reads JCX.
                    If transactionType = "JCX" Then
                        Dim processJC As New DeleteJC()
                        PostCount += 1
                        processJC.dbLocation = dbLocation
                        If strRec.Split("~").Length > 1 Then strRec = strRec.Split("_")(1)
                        processJC.dxTransaction = strRec
                        processJC.PostingUID = Val(lastPostingUID)
                        processJC.ProcessTransaction()
                        printLog = processJC.Status

                    End If


                    ' Quotations go to the same UpdateCustomerOrder processor as customer orders,
                    ' with identical inputs.
                    If transactionType = "QT" Then
                        Dim processQT As New UpdateCustomerOrder()
                        PostCount += 1
                        processQT.dbLocation = dbLocation
                        processQT.dxTransaction = strRec
                        processQT.PostingUID = Val(lastPostingUID)
                        processQT.TransactionID = TransactionID
                        processQT.ProcessTransaction()
                        printLog = processQT.Status

                    End If


                    If transactionType = "SO" Then
                        Dim processSO As New UpdateSupplierOrder()
                        PostCount += 1
                        processSO.dbLocation = dbLocation
                        processSO.dxTransaction = strRec
                        processSO.PostingUID = Val(lastPostingUID)
                        processSO.TransactionID = TransactionID
                        processSO.ProcessTransaction()
                        printLog = processSO.Status

                    End If
                    If transactionType = "SOX" Then
                        Dim processCO As New DeleteSupplierOrder()
                        PostCount += 1
                        processCO.dbLocation = dbLocation
                        If strRec.Split("~").Length > 1 Then strRec = strRec.Split("_")(1)
                        processCO.dxTransaction = strRec
                        processCO.PostingUID = Val(lastPostingUID)
                        processCO.ProcessTransaction()
                        printLog = processCO.Status

                    End If

                    If transactionType = "CR" Then
                        Dim processCR As New UpdateCashOpen()
                        PostCount += 1
                        processCR.dbLocation = dbLocation
                        processCR.dxTransaction = strRec
                        processCR.PostingUID = Val(lastPostingUID)
                        processCR.TransactionID = TransactionID
                        processCR.ProcessTransaction()
                        printLog = processCR.Status

                    End If

                    If transactionType = "SP" Then
                        Dim processSP As New UpdatePmtOpen()
                        PostCount += 1
                        processSP.dbLocation = dbLocation
                        processSP.dxTransaction = strRec
                        processSP.PostingUID = Val(lastPostingUID)
                        processSP.TransactionID = TransactionID
                        processSP.ProcessTransaction()
                        printLog = processSP.Status

                    End If


                    If transactionType = "SI" Then
                        Dim processSI As New UpdateSupplierBI()
                        PostCount += 1
                        processSI.dbLocation = dbLocation
                        processSI.dxTransaction = strRec
                        processSI.PostingUID = Val(lastPostingUID)
                        processSI.TransactionID = TransactionID
                        processSI.ProcessTransaction()
                        printLog = processSI.Status

                    End If
                    If transactionType = "CI" Then
                        Dim processSI As New UpdateCustomerCI()
                        PostCount += 1
                        processSI.dbLocation = dbLocation
                        processSI.dxTransaction = strRec
                        ' Unlike the other branches, CI passes PostingUID 0 instead of the UID
                        ' column.
                        processSI.PostingUID = 0
                        processSI.TransactionID = TransactionID
                        processSI.ProcessTransaction()
                        printLog = processSI.Status

                    End If


                    ' The CRO, DIS, ST, SC, COX, JCX, SOX and BTX branches do not set
                    ' TransactionID on their processor.
                    If transactionType = "CRO" Then
                        Dim processSP As New UpdateCashOut()
                        PostCount += 1
                        processSP.dbLocation = dbLocation
                        processSP.dxTransaction = strRec
                        processSP.PostingUID = Val(lastPostingUID)
                        processSP.ProcessTransaction()
                        printLog = processSP.Status

                    End If

                    If transactionType = "DIS" Then
                        Dim processDiscount As New UpdateDiscount()
                        PostCount += 1
                        processDiscount.dbLocation = dbLocation
                        processDiscount.dxTransaction = strRec
                        processDiscount.PostingUID = Val(lastPostingUID)
                        processDiscount.ProcessTransaction()
                        printLog = processDiscount.Status

                    End If

                    If transactionType = "GIM" Then
                        Dim processGI As New UpdateGoodsImport()
                        PostCount += 1
                        processGI.dbLocation = dbLocation
                        processGI.dxTransaction = strRec
                        processGI.PostingUID = Val(lastPostingUID)
                        processGI.TransactionID = TransactionID
                        processGI.ProcessTransaction()
                        printLog = processGI.Status

                    End If

                    If transactionType = "RFC" Then
                        Dim processRFC As New UpdateRFC()
                        PostCount += 1
                        processRFC.dbLocation = dbLocation
                        processRFC.dxTransaction = strRec
                        processRFC.PostingUID = Val(lastPostingUID)
                        processRFC.TransactionID = TransactionID
                        processRFC.ProcessTransaction()
                        printLog = processRFC.Status

                    End If

                    ' RFX is handled exactly like RFC, with the same processor and the same
                    ' inputs.
                    If transactionType = "RFX" Then
                        Dim processRFC As New UpdateRFC()
                        PostCount += 1
                        processRFC.dbLocation = dbLocation
                        processRFC.dxTransaction = strRec
                        processRFC.PostingUID = Val(lastPostingUID)
                        processRFC.TransactionID = TransactionID
                        processRFC.ProcessTransaction()
                        printLog = processRFC.Status

                    End If
                    If transactionType = "ST" Then
                        Dim processST As New UpdateStocktake()
                        PostCount += 1
                        processST.dbLocation = dbLocation
                        processST.dxTransaction = strRec
                        processST.PostingUID = Val(lastPostingUID)
                        processST.ProcessTransaction()
                        printLog = processST.Status

                    End If
                    If transactionType = "SC" Then
                        Dim processSC As New UpdateSupplierCsgn()
                        PostCount += 1
                        processSC.dbLocation = dbLocation
                        processSC.dxTransaction = strRec
                        processSC.PostingUID = Val(lastPostingUID)
                        processSC.ProcessTransaction()
                        printLog = processSC.Status

                    End If
                    If transactionType = "POS" Then
                        Dim processPOS As New UpdatePOS()
                        PostCount += 1
                        processPOS.dbLocation = dbLocation
                        processPOS.dxTransaction = strRec
                        processPOS.PostingUID = Val(lastPostingUID)
                        processPOS.TransactionID = TransactionID
                        processPOS.ProcessTransaction()
                        printLog = processPOS.Status

                    End If
                    If transactionType = "BT" Then
                        Dim processBTI As New UpdateBranchTransfer()
                        PostCount += 1
                        processBTI.dbLocation = dbLocation
                        processBTI.dxTransaction = strRec
                        processBTI.PostingUID = Val(lastPostingUID)
                        processBTI.TransactionID = TransactionID
                        processBTI.ProcessTransaction()
                        printLog = processBTI.Status

                    End If
                    If transactionType = "BTX" Then
                        Dim processBTI As New DeleteBranchTransfer()
                        PostCount += 1
                        processBTI.dbLocation = dbLocation
                        If strRec.Split("~").Length > 1 Then strRec = strRec.Split("_")(1)
                        processBTI.dxTransaction = strRec
                        processBTI.PostingUID = Val(lastPostingUID)
                        processBTI.ProcessTransaction()
                        printLog = processBTI.Status


                    End If
                    If transactionType = "KM" Or transactionType = "JC" Then
                        Dim processJC As New UpdateKitMfg()
                        PostCount += 1
                        processJC.dbLocation = dbLocation
                        processJC.dxTransaction = strRec
                        processJC.PostingUID = Val(lastPostingUID)
                        processJC.TransactionID = TransactionID
                        processJC.ProcessTransaction()
                        printLog = processJC.Status



                    End If
                    ' The GLJ and GLP branches both pass "GLJ" as the processor's transactionType.
                    ' Only GLR passes a different value.
                    If transactionType = "GLJ" Then
                        Dim processJC As New UpdateGL()
                        PostCount += 1
                        processJC.dbLocation = dbLocation
                        processJC.dxTransaction = strRec
                        processJC.PostingUID = Val(lastPostingUID)
                        processJC.TransactionID = TransactionID
                        processJC.transactionType = "GLJ"
                        processJC.ProcessTransaction()
                        printLog = processJC.Status

                    End If


                    If transactionType = "GLP" Then
                        Dim processJC As New UpdateGL
                        PostCount += 1
                        processJC.dbLocation = dbLocation
                        processJC.dxTransaction = strRec
                        processJC.PostingUID = Val(lastPostingUID)
                        processJC.TransactionID = TransactionID
                        processJC.transactionType = "GLJ"
                        processJC.ProcessTransaction()
                        printLog = processJC.Status

                    End If

                    If transactionType = "GLR" Then
                        Dim processJC As New UpdateGL()
                        PostCount += 1
                        processJC.dbLocation = dbLocation
                        processJC.dxTransaction = strRec
                        processJC.PostingUID = Val(lastPostingUID)
                        processJC.TransactionID = TransactionID
                        processJC.transactionType = "GLR"
                        processJC.ProcessTransaction()
                        printLog = processJC.Status

                    End If

                    If transactionType = "POL" Then
                        PostCount += 1
                        Dim updateInvoices As Boolean = True

                        ' This branch calls UpdatePOLOrder directly instead of using a processor
                        ' object, passing TransactionID twice and updateInvoices as True. Its
                        ' return string serves as the status.
                        printLog = UpdatePOLOrder(strRec, dbLocation, TransactionID, updateInvoices, Val(lastPostingUID), TransactionID)

                    End If

                    If transactionType = "OWS" Then
                        Dim processSO As New UpdateCustomerOrder()
                        PostCount += 1
                        processSO.dbLocation = dbLocation
                        processSO.dxTransaction = strRec
                        processSO.PostingUID = Val(lastPostingUID)
                        processSO.TransactionID = TransactionID
                        processSO.ProcessTransaction()
                        printLog = processSO.Status


                    End If
                    ' The payload is split at the first "||". For example, with "||" at position
                    ' 60, the key fields are columns 44-59 and the data runs from column 62 to the
                    ' end of the line. Without "||" the status stays empty and the line is counted
                    ' as a success.
                    If transactionType = "PDX" Then
                        Dim processGoodsin As New UpdatePbsData()
                        PostCount += 1

                        Dim deLM As Integer = InStr(strRec, "||", CompareMethod.Binary)
                        If deLM > 0 Then
                            Dim keyFields As String = Mid(strRec, 44, deLM - 44)
                            Dim extractData As String = Mid(strRec, deLM + 2, Len(strRec) - deLM - 1)
                            Dim processData As String = UpdatePBSDataSQLDX(extractData, keyFields, dbLocation)
                            printLog = processData

                        End If
                    End If

                    If transactionType = "PIX" Then
                        PostCount += 1
                        Dim processData As String = ""
                        ' PIX hands the whole log line to updateInfoFields, with an empty third
                        ' argument and True.
                        processData = updateInfoFields(dbLocation, strRec, "", True)
                        printLog = processData

                    End If
                    TotalCount += 1
                    transactionStopWatch.Stop()
                    ' A status starting with "!" counts as an error. Any other status, including
                    ' an empty one, counts toward logCount.
                    If Mid(printLog, 1, 1) = "!" Then

                        ErrorCount += 1
                        ' Entries are joined with commas, and a CRLF is placed in front of the
                        ' whole accumulated text each time. A first error gives CRLF + "1501-CO12
                        ' - !msg", and a second gives CRLF + CRLF + "1501-CO12 - !msg,1502-…".
                        ' Each status is cut to 50 characters.
                        If printErrors > "" Then printErrors = printErrors & ","
                        printErrors = vbCrLf + printErrors + lastPostingUID + "-" + TransactionID + " - " + Mid(printLog, 1, 50)
                    Else
                        logCount += 1

                    End If
                    ' Every eligible line, successful or not, adds one CRLF-terminated log line
                    ' with up to 200 characters of its status.
                    printErrorLine = printErrorLine + processDate.ToString("dd/MMM/yy HH.mm") + " - " + lastPostingUID + " - " + TransactionID + " - " + Mid(printLog, 1, 200) + vbCrLf
                    lastProcessedUID = Val(Mid(strRec, 22, 10))

                    ' The check runs after dispatch. With maxRec 100 and 150 eligible lines, the
                    ' loop stops after the 100th posting, and the rest wait for the next call. Any
                    ' maxRec of 1 or less stops after the first posting.
                    If PostCount >= maxRec Then Exit Do
                End If


            Loop
            lgReader.Close()
            processPBSPost = "Processed:" + Str(PostCount) + ":Errors:" + Str(ErrorCount) + ":" + printErrors + ":" + printErrorLine


        Catch ex As Exception
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The reader is closed here only if it was opened, because the normal Close call above
            ' is skipped when an exception occurs.
            If tranProcessed Then lgReader.Close()
            processPBSPost = "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Decodes the encoded payload to find its transaction type. "^" becomes "&amp;", and "~~",
    ''' "~_" and "~|" become the splitTables, splitColumns and splitRows separators. The first table
    ''' is then split into rows. An empty input returns "".
    ''' </summary>
    Private Function getDXTrnType(dx As String) As String
        Dim dxRecs() As String
        Dim dxFields(), dxNames() As String
        Dim returnCommand As String = ""
        If dx > "" Then

            dx = dx.Replace("^", "&")
            dx = dx.Replace("~~", splitTables)
            dx = dx.Replace("~_", splitColumns)
            dx = dx.Replace("~|", splitRows)

            dxRecs = dx.Split(splitTables)
            If dxRecs.Length > 0 Then
                dxFields = dxRecs(0).Split(splitRows)
                If dxRecs.Length > 1 Then dxNames = dxRecs(1).Split(splitRows)

                ' The value getO returns for "TrnType" is used first, with "TransactionType" as
                ' the fallback.
                returnCommand = Trim(getO(dxFields, 1, "TrnType"))
                If returnCommand = "" Then returnCommand = Trim(getO(dxFields, 1, "TransactionType"))
                ' These two rules repeat the reprocess mapping in processPBSPost. An ONLINE
                ' customer order becomes POL, and an invoice whose first row mentions "Deposit"
                ' becomes POS.
                If returnCommand = "CO" And Trim(getO(dxFields, 1, "Status")) = "ONLINE" Then returnCommand = "POL"
                If returnCommand = "IE" And InStr(dxFields(0), "Deposit") > 0 Then returnCommand = "POS"


            End If

        End If
        Return returnCommand
    End Function
    ''' <summary>
    ''' POSTs wParam as a form-encoded body, with no proxy, and returns the raw response bytes.
    ''' ASCII encoding turns any non-ASCII character into "?", so wParam must already be URL-encoded
    ''' text.
    ''' </summary>
    Public Function getWData(ByVal wParam As String, ByVal wUploadUrlUrl As String) As Byte()
        Try
            Using webClient As New System.Net.WebClient()
                webClient.Proxy = Nothing
                webClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim byteArray As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(wParam)
                Dim result As Byte() = webClient.UploadData(New System.Uri(wUploadUrlUrl), "POST", byteArray)
                Return result
            End Using
        Catch ex As Exception
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            ' On failure the error comes back as ASCII bytes starting with "!", so callers must
            ' check the first byte before treating the result as response data.
            Return System.Text.ASCIIEncoding.ASCII.GetBytes("!" + ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The GZip stream is created with leaveOpen set to True, so closing it flushes the final block
    ''' and gzip trailer while outStream stays readable. ToArray must come after that Close, or the
    ''' output is truncated.
    ''' </summary>
    Friend Function CompressByteArrayData(ByVal data As Byte()) As Byte()

        ' Create a new MemoryStream.
        Dim outStream As New MemoryStream()

        ' Create a new GzipStream object.
        Dim zipStream As New System.IO.Compression.GZipStream(
            outStream, System.IO.Compression.CompressionMode.Compress, True)

        zipStream.Write(data, 0, data.Length)
        zipStream.Close()

        ' A MemoryStream object provides a ToArray method to output 
        ' the internal buffer as a byte[]
        Return outStream.ToArray()
    End Function

    ''' <summary>
    ''' Reverses CompressByteArrayData. Data that is not valid gzip raises an exception to the
    ''' caller, because this method has no Try block.
    ''' </summary>
    Friend Function DecompressByteArrayData(data As Byte()) As Byte()
        Dim objMemStream As New MemoryStream()
        objMemStream.Write(data, 0, data.Length)
        ' Rewinding is required because Write leaves the position at the end. Without it the first
        ' Read returns 0 and the result is empty.
        objMemStream.Position = 0

        Dim zipStream As New System.IO.Compression.GZipStream(objMemStream,
                                System.IO.Compression.CompressionMode.Decompress, True)
        Dim objMSScrap As New MemoryStream()
        Dim buffer(63) As Byte
        Dim read As Integer = -1
        ' The data is read in 64-byte pieces until Read returns 0, so output of any length is
        ' rebuilt whole.
        read = zipStream.Read(buffer, 0, buffer.Length)
        Do While (read > 0)
            objMSScrap.Write(buffer, 0, read)
            read = zipStream.Read(buffer, 0, buffer.Length)
        Loop

        zipStream.Close()

        Return objMSScrap.ToArray()
    End Function

    ''' <summary>
    ''' Returns the comma-separated lowercase MD5 hex of each bufferLen-sized chunk of the file. A
    ''' 10-byte file with bufferLen 4 yields three hashes, for chunks of 4, 4 and 2 bytes. A missing
    ''' or empty file returns "". A leading "./" in the folder is replaced by the application base
    ''' directory.
    ''' </summary>
    Friend Function getHashArray(foldername, filename, bufferLen) As String

        foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

        Dim objStream As FileStream
        Dim pos As Double = 0
        Dim md5Data As String = ""
        Dim objData() As Byte
        Dim byteCount As Double = 0
        If File.Exists(foldername & "\" & filename) = True Then

            ' FileShare.ReadWrite lets hashing proceed while another process still has the file
            ' open for writing.
            objStream = New FileStream(foldername & "\" & filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using objStream

                Do
                    Try

                        ReDim objData(bufferLen - 1)
                        ' Seeking to pos on each pass keeps chunk boundaries at the running total
                        ' of bytes already hashed.
                        objStream.Seek(pos, SeekOrigin.Begin)
                        byteCount = objStream.Read(objData, 0, bufferLen)

                        If byteCount > 0 Then

                            ' The buffer is shrunk to the bytes actually read, so a short last
                            ' chunk is hashed without its unused zero bytes.
                            ReDim Preserve objData(byteCount - 1)
                        Else
                            Exit Do
                        End If
                        If md5Data = "" Then

                            md5Data = GetMd5Hash(objData)
                        Else
                            md5Data = md5Data + "," + GetMd5Hash(objData)

                        End If
                        pos = pos + byteCount

                    Catch ex As Exception

                        ' A read error discards the hashes gathered so far and returns only "!"
                        ' plus the message.
                        md5Data = "!" + ex.Message
                        Exit Do
                    End Try

                Loop
                objStream.Close()
                objStream.Dispose()
            End Using
        End If
        Return md5Data


    End Function

    ''' <summary>
    ''' Returns the 16-byte MD5 digest as 32 lowercase hex characters. The "x2" format writes byte
    ''' 10 as "0a", so every byte takes exactly two characters.
    ''' </summary>
    Friend Function GetMd5Hash(retBytes As Byte()) As String
        Using md5Hash As MD5 = MD5.Create()
            ' Compute the hash of the byte array. 
            Dim data As Byte() = md5Hash.ComputeHash(retBytes)

            ' Create a new Stringbuilder to collect the bytes 
            ' and create a string.
            Dim sBuilder As New System.Text.StringBuilder()

            ' Loop through each byte of the hashed data  
            ' and format each one as a hexadecimal string. 
            Dim i As Integer
            For i = 0 To data.Length - 1
                sBuilder.Append(data(i).ToString("x2"))
            Next i

            ' Return the hexadecimal string. 
            Return sBuilder.ToString()
        End Using


    End Function

End Class
