' Posts one transaction string from a mobile device through the posting class for its type, then
' records each successful posting as one line in PBSPost.LOG under the database folder. Every
' dxUpdate method follows the same order: default the folder, reject empty input, set dbLocation,
' dxTransaction and PostingUID (plus a type or flag where needed), call ProcessTransaction, and
' read Status. A Status beginning with "!" counts as failure and gets one retry after Delay().
' Callers get TransactionID on success or a string starting with "!" on failure, including caught
' exceptions. The log write is skipped while processingPBSPostLog is True, and updatePBSPostLog
' retries on file contention.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports System.Web.UI
Imports GemBox.Spreadsheet


Partial Public Class JalneRio


#Region "Post local ...."
    '*********************************************************************************
    '*********************************************************************************
    'Post Multiple transactions from the LOCAL Mobile Device ....
    '*********************************************************************************
    '*********************************************************************************
    '
    '
    '


    Private Function dxUpdateSI(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            ' A fresh UpdateSupplierBI is built on every call, so no posting state carries over
            ' between calls; the properties below must all be set before ProcessTransaction runs.
            Dim uSI As New UpdateSupplierBI
            ' The default folder is applied before anything else, so the same resolved folder
            ' feeds both the posting object and the PBSPost.LOG write at the end.
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            ' Empty input is rejected before any posting object is used, and the message starts
            ' with "!" so it follows the same failure convention as a failed posting.
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uSI.dbLocation = DBLocation
            uSI.dxTransaction = dx
            uSI.PostingUID = PostingUID

            ' ProcessTransaction reports its outcome through Status rather than by throwing; only
            ' the first character of Status is tested, and "!" there means failure.
            uSI.ProcessTransaction()

            ' _ts fills one column of the log line: a space for a first-attempt success, replaced
            ' by "*" when the posting only went through on the retry.
            Dim _ts As String = " "
            ' Exactly one retry is made after Delay(). If the second attempt also fails, its
            ' Status is returned unchanged and nothing is written to the log.
            If Mid(uSI.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uSI.ProcessTransaction()
                If Mid(uSI.Status, 1, 1) = "!" Then
                    Return uSI.Status
                End If
                _ts = "*"
            End If
            If Mid(uSI.Status, 1, 1) = "!" Then
                Return uSI.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '

                Dim _PostingUID As String = RSet(Str(uSI.PostingUID), 10)
                ' When logging runs, a missing TransactionID is set to SI000, and that value then
                ' appears both in the log line and in the returned result.
                If IsNothing(uSI.TransactionID) Then uSI.TransactionID = "SI000"
                ' LSet pads the ID on the right to 11 characters or cuts it to 11, so the data
                ' column always starts at the same position.
                Dim _Transaction As String = LSet(uSI.TransactionID, 11)
                ' Columns are fixed: 16-character timestamp, 1-character retry marker, 4-character
                ' type tag, 10-character right-aligned PostingUID, a space, then the 11-character
                ' ID. For example, PostingUID 1234 gives Str " 1234", which RSet pads to "
                ' 1234". The raw transaction follows from position 43 with CR and LF stripped, so
                ' a multi-line transaction stays on one log line.
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "SI  " & _PostingUID & " " & _Transaction &
                     (uSI.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                ' The log line is appended only after Status has passed the "!" check, so failed
                ' postings never reach PBSPost.LOG.
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            ' The caller tells success from failure by the first character of this value, so a
            ' TransactionID beginning with "!" would read as a failure.
            Return uSI.TransactionID

        Catch ex As Exception
            ' Exceptions are logged under the class and method name and turned into a "!" result,
            ' so callers see thrown errors and Status failures in the same form.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Same sequence as dxUpdateSI but with UpdateCustomerCI; its log lines carry the tag "CI  "
    ''' and fall back to CI000 when no TransactionID is set.
    ''' </summary>
    Private Function dxUpdateCI(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uCI As New UpdateCustomerCI
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uCI.dbLocation = DBLocation
            uCI.dxTransaction = dx
            uCI.PostingUID = PostingUID

            ' Status is read right after this call, so ProcessTransaction must leave it set on
            ' both success and failure.
            uCI.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uCI.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uCI.ProcessTransaction()
                If Mid(uCI.Status, 1, 1) = "!" Then
                    Return uCI.Status
                End If
                ' "*" marks this posting in the log as one that needed the retry.
                _ts = "*"
            End If
            If Mid(uCI.Status, 1, 1) = "!" Then
                Return uCI.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '

                Dim _PostingUID As String = RSet(Str(uCI.PostingUID), 10)
                ' The fallback is assigned to the object itself, so the returned value is CI000 as
                ' well whenever the log branch runs.
                If IsNothing(uCI.TransactionID) Then uCI.TransactionID = "CI000"
                Dim _Transaction As String = LSet(uCI.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "CI  " & _PostingUID & " " & _Transaction &
                     (uCI.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uCI.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Stocktake variant of the shared sequence. The optional dxUpdateData only decides the
    ''' UpdateLocations flag and is not otherwise passed to UpdateStocktake.
    ''' </summary>
    Private Function dxUpdateST(dx As String, DBLocation As String, PostingUID As Double, Optional dxUpdateData As String = "") As String
        Try

            Dim uST As New UpdateStocktake
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uST.dbLocation = DBLocation
            uST.dxTransaction = dx
            uST.PostingUID = PostingUID
            ' Any non-empty dxUpdateData turns location updating off; the default empty string
            ' leaves it on. Set before ProcessTransaction so the first attempt and the retry use
            ' the same setting.
            If dxUpdateData > "" Then
                uST.UpdateLocations = False
            Else
                uST.UpdateLocations = True
            End If
            uST.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uST.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                ' The retry reuses the same object, so UpdateLocations and the other inputs stay
                ' as set for the first attempt.
                uST.ProcessTransaction()
                If Mid(uST.Status, 1, 1) = "!" Then
                    Return uST.Status
                End If
                _ts = "*"
            End If
            If Mid(uST.Status, 1, 1) = "!" Then
                Return uST.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '

                Dim _PostingUID As String = RSet(Str(uST.PostingUID), 10)
                ' ST000 is the fallback ID here, and the "ST  " tag keeps the type column four
                ' characters wide.
                If IsNothing(uST.TransactionID) Then uST.TransactionID = "ST000"
                Dim _Transaction As String = LSet(uST.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "ST  " & _PostingUID & " " & _Transaction &
                     (uST.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uST.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Kit manufacturing variant built on UpdateKitMfg, with the "KM  " tag and KM000 as the
    ''' fallback ID in the log.
    ''' </summary>
    Private Function dxUpdateKM(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uKM As New UpdateKitMfg
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uKM.dbLocation = DBLocation
            uKM.dxTransaction = dx
            uKM.PostingUID = PostingUID

            ' Same one-retry rule as the other methods: a leading "!" in Status after this call
            ' triggers Delay() and a second attempt.
            uKM.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uKM.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uKM.ProcessTransaction()
                If Mid(uKM.Status, 1, 1) = "!" Then
                    Return uKM.Status
                End If
                _ts = "*"
            End If
            If Mid(uKM.Status, 1, 1) = "!" Then
                Return uKM.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '

                Dim _PostingUID As String = RSet(Str(uKM.PostingUID), 10)
                ' KM000 becomes both the logged ID and the return value when no TransactionID was
                ' produced.
                If IsNothing(uKM.TransactionID) Then uKM.TransactionID = "KM000"
                Dim _Transaction As String = LSet(uKM.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "KM  " & _PostingUID & " " & _Transaction &
                     (uKM.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uKM.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Goods import variant built on UpdateGoodsImport. Its three-letter tag "GIM " carries one
    ''' trailing space so the column width matches the two-letter tags.
    ''' </summary>
    Private Function dxUpdateGIM(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uGI As New UpdateGoodsImport
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uGI.dbLocation = DBLocation
            uGI.dxTransaction = dx
            uGI.PostingUID = PostingUID

            uGI.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uGI.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uGI.ProcessTransaction()
                If Mid(uGI.Status, 1, 1) = "!" Then
                    Return uGI.Status
                End If
                _ts = "*"
            End If
            If Mid(uGI.Status, 1, 1) = "!" Then
                Return uGI.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '

                Dim _PostingUID As String = RSet(Str(uGI.PostingUID), 10)
                ' The six-character fallback GIM000 still fits inside the 11-character ID column
                ' with five spaces of padding.
                If IsNothing(uGI.TransactionID) Then uGI.TransactionID = "GIM000"
                Dim _Transaction As String = LSet(uGI.TransactionID, 11)
                ' "GIM " is padded to four characters so the PostingUID column starts at the same
                ' position as in the other transaction types.
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "GIM " & _PostingUID & " " & _Transaction &
                     (uGI.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uGI.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Discount variant built on UpdateDiscount. It is the only method here whose retry depends on
    ''' the isMYSQL flag.
    ''' </summary>
    Private Function dxUpdateDIS(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uDIS As New UpdateDiscount
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uDIS.dbLocation = DBLocation
            uDIS.dxTransaction = dx
            uDIS.PostingUID = PostingUID

            uDIS.ProcessTransaction()

            Dim _ts As String = " "
            ' When isMYSQL is True a first failure is returned at once, with no delay and no
            ' second attempt; otherwise the retry runs as in the other methods.
            If Mid(uDIS.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                If isMYSQL = True Then Return uDIS.Status
                Delay()


                uDIS.ProcessTransaction()
                If Mid(uDIS.Status, 1, 1) = "!" Then
                    Return uDIS.Status
                End If
                ' Reaching this line means the retry succeeded, so the log marks the posting with
                ' "*".
                _ts = "*"
            End If
            If Mid(uDIS.Status, 1, 1) = "!" Then
                Return uDIS.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '
                Dim _PostingUID As String = RSet(Str(uDIS.PostingUID), 10)
                ' DIS000 is used as the logged and returned ID when UpdateDiscount leaves
                ' TransactionID unset.
                If IsNothing(uDIS.TransactionID) Then uDIS.TransactionID = "DIS000"
                Dim _Transaction As String = LSet(uDIS.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "DIS " & _PostingUID & " " & _Transaction &
                     (uDIS.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uDIS.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Cash-out variant built on UpdateCashOut. Its log tag is "CRO " and its fallback ID CRO000,
    ''' which differ from the method name.
    ''' </summary>
    Private Function dxUpdateCashOut(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uCO As New UpdateCashOut
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uCO.dbLocation = DBLocation
            uCO.dxTransaction = dx
            uCO.PostingUID = PostingUID

            uCO.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uCO.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uCO.ProcessTransaction()
                If Mid(uCO.Status, 1, 1) = "!" Then
                    Return uCO.Status
                End If
                ' The marker stays a space unless this retry path was taken.
                _ts = "*"
            End If
            If Mid(uCO.Status, 1, 1) = "!" Then
                Return uCO.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '
                Dim _PostingUID As String = RSet(Str(uCO.PostingUID), 10)
                ' CRO000 keeps the log's ID column filled when no TransactionID was produced.
                If IsNothing(uCO.TransactionID) Then uCO.TransactionID = "CRO000"
                Dim _Transaction As String = LSet(uCO.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "CRO " & _PostingUID & " " & _Transaction &
                     (uCO.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uCO.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' General-ledger payments go through the shared UpdateGL class, which is told the kind of
    ''' transaction through transactionType.
    ''' </summary>
    Private Function dxUpdateGLPayments(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uGLP As New UpdateGL
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uGLP.dbLocation = DBLocation
            uGLP.dxTransaction = dx
            uGLP.PostingUID = PostingUID
            ' transactionType must be set before ProcessTransaction. "GLP" here, "GLJ" and "GLR"
            ' in the sibling methods, select which kind of GL posting the same class performs.
            uGLP.transactionType = "GLP"

            uGLP.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uGLP.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uGLP.ProcessTransaction()
                If Mid(uGLP.Status, 1, 1) = "!" Then
                    Return uGLP.Status
                End If
                _ts = "*"
            End If
            If Mid(uGLP.Status, 1, 1) = "!" Then
                Return uGLP.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '
                Dim _PostingUID As String = RSet(Str(uGLP.PostingUID), 10)
                ' The fallback ID and the log tag both use GLP, so ledger payments, journals and
                ' receipts stay separable in PBSPost.LOG.
                If IsNothing(uGLP.TransactionID) Then uGLP.TransactionID = "GLP000"
                Dim _Transaction As String = LSet(uGLP.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "GLP " & _PostingUID & " " & _Transaction &
                     (uGLP.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uGLP.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Journal variant of the UpdateGL posting. It differs from dxUpdateGLPayments only in
    ''' transactionType, tag and fallback ID.
    ''' </summary>
    Private Function dxUpdateGLJournals(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uGLJ As New UpdateGL
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uGLJ.dbLocation = DBLocation
            uGLJ.dxTransaction = dx
            uGLJ.PostingUID = PostingUID
            ' "GLJ" selects journal handling in UpdateGL; it must be assigned before the first
            ' ProcessTransaction call and is reused unchanged on the retry.
            uGLJ.transactionType = "GLJ"

            uGLJ.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uGLJ.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uGLJ.ProcessTransaction()
                If Mid(uGLJ.Status, 1, 1) = "!" Then
                    Return uGLJ.Status
                End If
                _ts = "*"
            End If
            If Mid(uGLJ.Status, 1, 1) = "!" Then
                Return uGLJ.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '
                Dim _PostingUID As String = RSet(Str(uGLJ.PostingUID), 10)
                ' GLJ000 is logged and returned when UpdateGL leaves TransactionID unset.
                If IsNothing(uGLJ.TransactionID) Then uGLJ.TransactionID = "GLJ000"
                Dim _Transaction As String = LSet(uGLJ.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "GLJ " & _PostingUID & " " & _Transaction &
                     (uGLJ.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uGLJ.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Receipt variant of the UpdateGL posting, identical to the payment and journal methods apart
    ''' from the "GLR" type, tag and fallback.
    ''' </summary>
    Private Function dxUpdateGLReceipts(dx As String, DBLocation As String, PostingUID As Double) As String
        Try

            Dim uGLR As New UpdateGL
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If
            uGLR.dbLocation = DBLocation
            uGLR.dxTransaction = dx
            uGLR.PostingUID = PostingUID
            ' "GLR" tells the shared UpdateGL object to post a receipt rather than a payment or
            ' journal.
            uGLR.transactionType = "GLR"

            uGLR.ProcessTransaction()

            Dim _ts As String = " "
            If Mid(uGLR.Status, 1, 1) = "!" Then
                '
                ' Possilble Locking Issue.... Delay and try again ...
                '
                Delay()

                uGLR.ProcessTransaction()
                If Mid(uGLR.Status, 1, 1) = "!" Then
                    Return uGLR.Status
                End If
                _ts = "*"
            End If
            If Mid(uGLR.Status, 1, 1) = "!" Then
                Return uGLR.Status
            End If
            '
            ' Success update the PBSPost.LOG file...
            '
            If processingPBSPostLog = False Then
                '
                ' Successful Posting ...
                '
                Dim _PostingUID As String = RSet(Str(uGLR.PostingUID), 10)
                ' GLR000 fills the ID column and becomes the return value when no TransactionID
                ' was produced.
                If IsNothing(uGLR.TransactionID) Then uGLR.TransactionID = "GLR000"
                Dim _Transaction As String = LSet(uGLR.TransactionID, 11)
                Dim _dxPost As String = Now.ToString("dd/MM/yyyy HH:mm") & _ts & "GLR " & _PostingUID & " " & _Transaction &
                     (uGLR.dxTransaction.Replace(vbCr, "")).Replace(vbLf, "")
                updatePBSPostLog(DBLocation, _dxPost)
            End If

            Return uGLR.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function

    ''' <summary>
    ''' Appends one line to PBSPost.LOG in the given folder. Backslashes in the folder are turned
    ''' into forward slashes before the file name is added, and the file is created on first use
    ''' because it is opened in Append mode.
    ''' </summary>
    Private Function updatePBSPostLog(DBLocation As String, dxData As String) As Boolean


        Dim i As Integer
        ' Up to 20 attempts with a 50 ms pause after each failure, roughly one second of waiting
        ' in total, before the line is given up on.
        For i = 1 To 20
            Try
                '
                ' Attempt to obtain excusive LOCK....
                '
                Using _LOCK As New FileStream(DBLocation.Replace("\", "/") & "/PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.Read)
                    ' The stream is opened with FileShare.Read, so another writer holding the log
                    ' makes the open throw. The catch below turns that into a wait and another
                    ' attempt instead of an error.
                    Dim _File As New StreamWriter(_LOCK)

                    _File.WriteLine(dxData)
                    ' Flushing before Close writes the line to disk while this attempt still holds
                    ' the stream.
                    _File.Flush()
                    _File.Close()
                    ' Leaving the loop from inside Using still disposes the stream, and it stops
                    ' further attempts once one line has been written, so each call adds the line
                    ' at most once.
                    Exit For
                End Using

            Catch ex As Exception
                ' Any exception, including a locked file or a missing folder, is swallowed here;
                ' the loop simply pauses and tries again.
                System.Threading.Thread.Sleep(50)
            End Try

        Next


        Return True

    End Function

#End Region

End Class
