' Posts serialized transactions of several kinds (PBS data, goods-in, supplier consignment, RFC,
' invoice, workshop, customer order, branch transfer, customer-order deletion), each through its
' own processor object. Every function fills the processor's dbLocation, dxTransaction and
' PostingUID, calls ProcessTransaction and reads Status, where a leading "!" means failure. A
' failed first attempt gets one more try after Delay, except in the functions that give up at once
' when isMYSQL is set. Unless the shared processingPBSPostLog flag is set, a successful posting is
' written as one fixed-width line through updatePBSPostLog. The transaction ID is returned on
' success, and a "!"-prefixed message on any failure.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml.XPath
Imports QuasaNo.PBS
Imports System.Web
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.IO.Compression

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Synchronized on an instance method locks the instance for the whole call, so two threads
    ''' cannot run dxUpdatePBSData on the same JalneRio at once.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(
    System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Function dxUpdatePBSData(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New UpdatePbsData
        Dim rStr As String
        Try
            ' An empty location falls back to the fixed default folder, and that folder is also
            ' used for the post log below.
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            ' An empty transaction is rejected before a processor runs, using the same "!"
            ' convention that callers test for.
            If dx = "" Then
                dxUpdatePBSData = "! dxTransaction empty ..."
                Exit Function
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            ' The processor reports its outcome only through Status. A first failure is logged as
            ' a retry, and the same object then runs the same transaction once more after Delay.
            stat.ProcessTransaction()
            Dim star As String = " "
            If Mid(stat.Status, 1, 1) = "!" Then
                LogTransactionRetry(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, stat.Status)
                Delay()
                stat.ProcessTransaction()

                If Mid(stat.Status, 1, 1) = "!" Then
                    Return stat.Status
                Else
                    ' The star goes into the post log and marks a posting that only succeeded on
                    ' the second attempt.
                    star = "*"
                End If
            End If

            If Mid(stat.Status, 1, 1) = "!" Then
                dxUpdatePBSData = stat.Status
                Exit Function
            End If

            ' When processingPBSPostLog is True nothing is logged, but the transaction ID is still
            ' returned.
            If processingPBSPostLog = False Then
                ' Str$ gives positive numbers a leading space, and RSet right-aligns to 10
                ' characters and cuts longer text. For example, UID 123 becomes " 123" and then
                ' seven spaces followed by 123.
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "PDX000"
                End If
                ' LSet left-aligns the ID in an 11-character column, so "PDX000" gains five
                ' trailing spaces. The placeholder is used only when the processor left
                ' TransactionID as Nothing.
                Dim tid As String = LSet(stat.TransactionID, 11)
                ' The line layout is timestamp, star or space, type code, UID, ID, then the raw
                ' transaction. CR and LF are removed so that one posting always takes one log
                ' line.
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "PDX " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "")
                updatePBSPostLog(DBLocation, rStr)
            End If
            ' On success the caller gets the processor's ID, which may be the placeholder set
            ' above.
            dxUpdatePBSData = stat.TransactionID
        Catch ex As Exception
            ' Any exception is logged under the class and method name and turned into a "!"
            ' string, so callers see one failure format.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdatePBSData = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts goods-in to the current period, then optionally posts the same transaction again into
    ''' the previous month's database. The extra status is appended to the returned ID after
    ''' "~PriorPeriodGI:".
    ''' </summary>
    Private Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New UpdateGoodsin
        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxUpdateGI = "! dxTransaction empty ..."
                Exit Function
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID
            ' The first pass is explicitly the current period. The same object is switched to the
            ' prior period later.
            stat.PriorPeriod = False
            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                ' With isMYSQL a failure is returned immediately with no retry. Otherwise this
                ' follows the same retry-once pattern as the other functions.
                If isMYSQL Then
                    Return stat.Status
                Else
                    Delay()
                    stat.ProcessTransaction()

                    If Mid(stat.Status, 1, 1) = "!" Then
                        Return stat.Status
                    Else
                        star = "*"
                    End If
                End If
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "GI000"
                End If
                Dim tid As String = LSet(stat.TransactionID, 11)
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "GI  " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "")
                updatePBSPostLog(DBLocation, rStr)
            End If
            Dim ret As String = stat.TransactionID

            ' The original dx is re-parsed here only to read header fields. Its escape pairs are
            ' turned into the shared separators, and the first table is split into rows that getO
            ' reads.
            Dim parsed As Boolean = False
            Dim ng As String = dx
            ng = ng.Replace("^", "&")
            ng = ng.Replace("~~", splitTables)
            ng = ng.Replace("~_", splitColumns)
            ng = ng.Replace("~|", splitRows)
            Dim stb() As String = ng.Split(splitTables)
            Dim strRows() As String = stb(0).Split(splitRows)



            ' The prior-period step runs only when the transaction's PriorPeriodGI value passes
            ' fnTrue. Otherwise ret stays the plain transaction ID.
            If fnTrue(getO(strRows, 1, "PriorPeriodGI")) Then

                ' The current PBS date and the switch that permits prior-period postings are read
                ' from the first row of the queried tables.
                Dim pbDt As DataTable = GetPBSData("Select PbsDate,EnablePriorTransactions from Info,PbsInfo,Businfo", "Info", DBLocation, "", 0, False, "", "", False, "").Tables(0)
                Dim PbsDate As Date = pbDt.Rows(0)("PbsDate")
                Dim GidDate As Date
                ' The goods-in date is taken from DueDate if that is a valid date, else from Date,
                ' else it falls back to PbsDate. With that last fallback the month difference
                ' below is 0, so nothing is reposted.
                If Not IsDate(getO(strRows, 1, "DueDate")) Then
                    If IsDate(getO(strRows, 1, "Date")) Then
                        GidDate = CDate(getO(strRows, 1, "Date"))
                    Else
                        GidDate = PbsDate
                    End If
                Else
                    GidDate = CDate(getO(strRows, 1, "DueDate"))
                End If
                Dim EnablePriorTransactions As Boolean = pbDt.Rows(0)("EnablePriorTransactions")
                ' DateDiff by month counts calendar-month boundaries, not elapsed time. A goods-in
                ' on the last day of one month against a PbsDate on the first of the next gives 1,
                ' while two months back gives 2 and is skipped.
                If DateDiff(DateInterval.Month, GidDate, PbsDate) = 1 And EnablePriorTransactions Then
                    ' The repost happens only if that month's pbs.mdb exists in a subfolder named
                    ' by getMonthName for the goods-in month.
                    If IO.File.Exists(DBLocation & "\" & getMonthName(Month(GidDate)) & "\pbs.mdb") Then parsed = True

                    If parsed Then
                        ' The same processor object is reused with the month folder and
                        ' PriorPeriod True, so its Status and TransactionID are overwritten by
                        ' this second run.
                        stat.dbLocation = DBLocation & "\" & getMonthName(Month(GidDate))
                        stat.dxTransaction = dx
                        stat.PostingUID = PostingUID
                        stat.PriorPeriod = True
                        stat.ProcessTransaction()
                        If Mid(stat.Status, 1, 1) = "!" Then
                        End If

                    End If

                    ' The returned ID is not replaced. When the month file is missing, the
                    ' appended status is the one left from the current-period posting.
                    ret &= "~PriorPeriodGI:" & stat.Status

                End If
            End If


            dxUpdateGI = ret
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdateGI = "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Supplier consignment posting, using the retry-once pattern with no isMYSQL shortcut and no
    ''' retry logging.
    ''' </summary>
    Private Function dxUpdateSC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New UpdateSupplierCsgn
        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxUpdateSC = "! dxTransaction empty ..."
                Exit Function
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                Delay()
                stat.ProcessTransaction()

                If Mid(stat.Status, 1, 1) = "!" Then
                    Return stat.Status
                Else
                    star = "*"
                End If
            End If

            If Mid(stat.Status, 1, 1) = "!" Then
                Return stat.Status
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "SC000"
                End If
                ' The ID column here is 10 characters wide, one narrower than in the PBS, GI, IE,
                ' WT, CO and BT log lines.
                Dim tid As String = LSet(stat.TransactionID, 10)
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "SC  " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "")
                updatePBSPostLog(DBLocation, rStr)
            End If
            dxUpdateSC = stat.TransactionID
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdateSC = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' RFC posting. An "RFX:" transaction may carry a trailing note after "~" that is logged but
    ''' never given to the processor.
    ''' </summary>
    Private Function dxUpdateRFC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New UpdateRFC
        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxUpdateRFC = "! dxTransaction empty ..."
                Exit Function
            End If

            Dim b4 As String = ""
            ' The split applies only to "RFX:" strings that contain "~". For example,
            ' "RFX:abc~note" becomes dx "RFX:abc" with b4 "  (note)". Any text after a second "~"
            ' is dropped.
            If Mid(dx, 1, 4) = "RFX:" Then
                If InStr(dx, "~") > 0 Then
                    b4 = "  (" & dx.Split("~")(1) & ")"
                    dx = dx.Split("~")(0)
                End If
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                Delay()
                stat.ProcessTransaction()

                If Mid(stat.Status, 1, 1) = "!" Then
                    Return stat.Status
                Else
                    star = "*"
                End If
            End If

            If Mid(stat.Status, 1, 1) = "!" Then
                Return stat.Status
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "RFC000"
                End If
                Dim tid As String = LSet(stat.TransactionID, 10)
                ' The note from b4, if any, is added after the transaction text on the same log
                ' line.
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "RFC " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "") & b4
                updatePBSPostLog(DBLocation, rStr)
            End If
            dxUpdateRFC = stat.TransactionID
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdateRFC = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Invoice posting. Like dxUpdatePBSData it logs the first failure as a retry, and like
    ''' dxUpdateGI it skips the retry when isMYSQL is set.
    ''' </summary>
    Private Function dxUpdateIE(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New UpdateInvoice
        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxUpdateIE = "! dxTransaction empty ..."
                Exit Function
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                LogTransactionRetry(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, stat.Status)
                ' The retry is logged before the isMYSQL check, so the log records an entry even
                ' when no second attempt follows.
                If isMYSQL Then
                    Return stat.Status
                Else
                    Delay()
                    stat.ProcessTransaction()
                    If Mid(stat.Status, 1, 1) = "!" Then
                        Return stat.Status
                    Else
                        star = "*"
                    End If
                End If
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "IE000"
                End If
                Dim tid As String = LSet(stat.TransactionID, 11)
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "IE  " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "")
                updatePBSPostLog(DBLocation, rStr)
            End If
            dxUpdateIE = stat.TransactionID
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdateIE = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Workshop posting with the isMYSQL-aware retry. Its log lines and placeholder ID use the code
    ''' "WT".
    ''' </summary>
    Private Function dxUpdateWI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String


        Dim stat As New UpdateWorkShop
        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxUpdateWI = "! dxTransaction empty ..."
                Exit Function
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                If isMYSQL Then
                    Return stat.Status
                Else
                    Delay()
                    stat.ProcessTransaction()
                    If Mid(stat.Status, 1, 1) = "!" Then
                        Return stat.Status
                    Else
                        star = "*"
                    End If
                End If
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "WT000"
                End If
                Dim tid As String = LSet(stat.TransactionID, 11)
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "WT  " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "")
                updatePBSPostLog(DBLocation, rStr)
            End If
            dxUpdateWI = stat.TransactionID
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdateWI = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Customer-order posting. The failure is logged as a retry first, then handled by the
    ''' isMYSQL-aware retry.
    ''' </summary>
    Private Function dxUpdateCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New UpdateCustomerOrder


        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxUpdateCO = "! dxTransaction empty ..."
                Exit Function
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                LogTransactionRetry(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, stat.Status)
                If isMYSQL Then
                    Return stat.Status
                Else
                    Delay()
                    stat.ProcessTransaction()

                    If Mid(stat.Status, 1, 1) = "!" Then
                        Return stat.Status
                    Else
                        star = "*"
                    End If
                End If
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "CO000"
                End If
                Dim tid As String = LSet(stat.TransactionID, 11)
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "CO  " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "")
                updatePBSPostLog(DBLocation, rStr)
            End If
            dxUpdateCO = stat.TransactionID
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdateCO = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Branch-transfer posting, using the plain retry-once pattern without logging the retry.
    ''' </summary>
    Private Function dxUpdateBT(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New UpdateBranchTransfer
        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxUpdateBT = "! dxTransaction empty ..."
                Exit Function
            End If

            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                Delay()
                stat.ProcessTransaction()

                If Mid(stat.Status, 1, 1) = "!" Then
                    Return stat.Status
                Else
                    star = "*"
                End If
            End If

            If Mid(stat.Status, 1, 1) = "!" Then
                Return stat.Status
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "BT000"
                End If
                Dim tid As String = LSet(stat.TransactionID, 11)
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "BT  " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "")
                updatePBSPostLog(DBLocation, rStr)
            End If
            dxUpdateBT = stat.TransactionID
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxUpdateBT = "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Customer-order deletion, logged under the code "COX". Unlike dxUpdateRFC, it splits off a
    ''' trailing "~" note whatever the prefix of dx.
    ''' </summary>
    Private Function dxDeleteCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim stat As New DeleteCustomerOrder

        Dim rStr As String
        Try
            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If

            If dx = "" Then
                dxDeleteCO = "! dxTransaction empty ..."
                Exit Function
            End If

            Dim b4 As String = ""
            ' "ord~reason" is sent as "ord" and logged with "  (reason)". Without a "~" the whole
            ' dx is processed and b4 stays empty.
            If InStr(dx, "~") > 0 Then
                b4 = "  (" & dx.Split("~")(1) & ")"
                dx = dx.Split("~")(0)
            End If
            stat.dbLocation = DBLocation
            stat.dxTransaction = dx
            stat.PostingUID = PostingUID

            stat.ProcessTransaction()
            Dim star As String = " "

            If Mid(stat.Status, 1, 1) = "!" Then
                Delay()
                stat.ProcessTransaction()

                If Mid(stat.Status, 1, 1) = "!" Then
                    Return stat.Status
                Else
                    star = "*"
                End If
            End If

            If Mid(stat.Status, 1, 1) = "!" Then
                Return stat.Status
            End If

            If processingPBSPostLog = False Then
                Dim uid As String = RSet(Str$(stat.PostingUID), 10)
                If IsNothing(stat.TransactionID) Then
                    stat.TransactionID = "COX000"
                End If
                Dim tid As String = LSet(stat.TransactionID, 10)
                ' The deletion note goes at the end of the log line, after the transaction with CR
                ' and LF removed.
                rStr = Date.Now.ToString("dd/MM/yyyy HH:mm") & star & "COX " & uid & " " & tid & " " & stat.dxTransaction.Replace(Chr(13), "").Replace(Chr(10), "") & b4
                updatePBSPostLog(DBLocation, rStr)
            End If
            dxDeleteCO = stat.TransactionID
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            dxDeleteCO = "!" & ex.Message
        End Try
    End Function

End Class
