' Each dx function passes a transaction string, a database folder and a posting UID to its own
' processing object and runs ProcessTransaction on it. It reads Status, where a leading "!" marks
' failure, and retries once after Delay. On success it appends one fixed-width line to the posting
' log unless processingPBSPostLog is set, then returns the object's TransactionID. A failure
' returns the "!" status, and an exception is logged and returned as "!" plus its message.
' dxUpdateCR can also run the same transaction against the prior month's database folder, which it
' locates with getMonthName.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Web
Imports System.Net.Mail
Imports System.IO.Compression
Imports GemBox.Spreadsheet

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the TransactionID on success and a "!"-prefixed text on any failure, so callers test
    ''' only the first character.
    ''' </summary>
    Private Function dxDeleteJC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Try

            Dim imsg As String
            ' An empty folder falls back to the fixed default; the same path is used for
            ' processing and for the posting log.
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            ' Empty input is rejected before any processing object is built.
            If dx = "" Then dxDeleteJC = "! dxTransaction empty ..." : Exit Function
            Dim DescPart As String : DescPart = ""
            ' Text after the first "~" is kept only for the log line and cut from the transaction:
            ' "abc~Note" gives DescPart "  (Note)" and dx "abc". Any text after a second "~" is
            ' dropped.
            If InStr(dx, "~") > 0 Then DescPart = "  (" & dx.Split("~")(1) & ")" : dx = dx.Split("~")(0)
            Dim vm As New DeleteJC
            ' The properties must be set before ProcessTransaction, which reads them and leaves
            ' its outcome in Status and TransactionID.
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.ProcessTransaction()
            ' imsg becomes the log marker after the timestamp: a blank for first-try success and
            ' "*" when the retry succeeded.
            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                ' One retry only: after the pause the same object is run again, and a second "!"
                ' status is returned as-is with nothing logged.
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxDeleteJC = vm.Status : Exit Function
                imsg = "*"
            End If
            If Mid(vm.Status, 1, 1) = "!" Then dxDeleteJC = vm.Status : Exit Function

            If processingPBSPostLog = False Then
                ' Str gives a leading space for non-negative numbers and RSet right-aligns in 10
                ' characters, so UID 42 becomes eight spaces then "42", keeping the log columns
                ' fixed.
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                ' A missing TransactionID gets a placeholder so the log line and the return value
                ' are never Nothing.
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "JCX000"
                ' LSet pads or truncates to exactly 10 characters, so a longer ID is cut in the
                ' log but still returned in full.
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 10)
                ' Carriage returns and line feeds are removed so each posting stays on one log
                ' line. The layout is timestamp, marker, type tag, UID, ID, transaction and then
                ' any description.
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "JCX ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""), DescPart})
                updatePBSPostLog(DBLocation, rMsg)
            End If
            dxDeleteJC = vm.TransactionID : Exit Function

        Catch ex As Exception
            ' The error is logged under the class and method name, and the caller still gets a "!"
            ' result rather than an exception.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same flow as dxDeleteJC, using DeleteRFC, the RFC tag and placeholder, and a 10-character ID
    ''' column.
    ''' </summary>
    Private Function dxDeleteRFC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Try
            Dim imsg As String
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxDeleteRFC = "! dxTransaction empty ..." : Exit Function
            Dim DescPart As String : DescPart = ""
            If InStr(dx, "~") > 0 Then DescPart = "  (" & dx.Split("~")(1) & ")" : dx = dx.Split("~")(0)
            Dim vm As New DeleteRFC
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.ProcessTransaction()
            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxDeleteRFC = vm.Status : Exit Function
                imsg = "*"
            End If
            If Mid(vm.Status, 1, 1) = "!" Then dxDeleteRFC = vm.Status : Exit Function

            If processingPBSPostLog = False Then
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "RFC000"
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 10)
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "RFC ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""), DescPart})
                updatePBSPostLog(DBLocation, rMsg)
            End If
            dxDeleteRFC = vm.TransactionID : Exit Function

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same flow as dxDeleteJC, using DeleteBranchTransfer, the BTX tag and placeholder, and a
    ''' 10-character ID column.
    ''' </summary>
    Private Function dxDeleteBT(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Try
            Dim imsg As String
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxDeleteBT = "! dxTransaction empty ..." : Exit Function
            Dim DescPart As String : DescPart = ""
            If InStr(dx, "~") > 0 Then DescPart = "  (" & dx.Split("~")(1) & ")" : dx = dx.Split("~")(0)
            Dim vm As New DeleteBranchTransfer
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.ProcessTransaction()
            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxDeleteBT = vm.Status : Exit Function
                imsg = "*"
            End If
            If Mid(vm.Status, 1, 1) = "!" Then dxDeleteBT = vm.Status : Exit Function

            If processingPBSPostLog = False Then
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "BTX000"
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 10)
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "BTX ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""), DescPart})
                updatePBSPostLog(DBLocation, rMsg)
            End If
            dxDeleteBT = vm.TransactionID : Exit Function

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same flow without the "~" description split, so any "~" stays in the transaction passed on.
    ''' The ID column here is 11 characters wide.
    ''' </summary>
    Private Function dxUpdateSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Try
            Dim imsg As String
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateSO = "! dxTransaction empty ..." : Exit Function
            Dim vm As New UpdateSupplierOrder
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.ProcessTransaction()
            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                ' The first failure is recorded before deciding whether to retry.
                LogTransactionRetry(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, vm.Status)
                ' When PBS.isMYSQL is true there is no retry, and the first failed status is
                ' returned at once.
                If PBS.isMYSQL = True Then dxUpdateSO = vm.Status : Exit Function
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxUpdateSO = vm.Status : Exit Function
                imsg = "*"
            End If


            If processingPBSPostLog = False Then
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "SO000"
                ' Width 11 here against 10 in the delete functions, so SO lines are one column
                ' wider after the ID.
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 11)
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "SO  ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")})
                updatePBSPostLog(DBLocation, rMsg)
            End If
            dxUpdateSO = vm.TransactionID : Exit Function

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same flow as dxDeleteJC, using DeleteSupplierOrder, the SOX tag and an 11-character ID
    ''' column.
    ''' </summary>
    Private Function dxDeleteSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Try
            Dim imsg As String
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxDeleteSO = "! dxTransaction empty ..." : Exit Function
            Dim DescPart As String : DescPart = ""
            If InStr(dx, "~") > 0 Then DescPart = "  (" & dx.Split("~")(1) & ")" : dx = dx.Split("~")(0)
            Dim vm As New DeleteSupplierOrder
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.ProcessTransaction()
            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxDeleteSO = vm.Status : Exit Function
                imsg = "*"
            End If
            If Mid(vm.Status, 1, 1) = "!" Then dxDeleteSO = vm.Status : Exit Function

            If processingPBSPostLog = False Then
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "SOX000"
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 11)
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "SOX ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""), DescPart})
                updatePBSPostLog(DBLocation, rMsg)
            End If
            dxDeleteSO = vm.TransactionID : Exit Function

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same flow as dxUpdateSO without the retry log or the isMYSQL check. A failed first try
    ''' always gets one retry.
    ''' </summary>
    Private Function dxUpdatePOS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Try
            Dim imsg As String
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdatePOS = "! dxTransaction empty ..." : Exit Function
            Dim vm As New UpdatePOS
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.ProcessTransaction()
            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxUpdatePOS = vm.Status : Exit Function
                imsg = "*"
            End If

            If processingPBSPostLog = False Then
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "POS000"
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 11)
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "POS ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")})
                updatePBSPostLog(DBLocation, rMsg)
            End If
            dxUpdatePOS = vm.TransactionID : Exit Function

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Processes a cash transaction for the current period. If its first row is flagged
    ''' PriorPeriodCR and its date falls in the month before the file date, it reruns the
    ''' transaction against that month's database folder and adds the outcome to the return text.
    ''' </summary>
    Private Function dxUpdateCR(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        ' Created outside the Try so the same object can be reused for the prior-period run; an
        ' exception from its constructor is not caught here.
        Dim vm As New UpdateCashOpen
        Try
            Dim imsg As String
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateCR = "! dxTransaction empty ..." : Exit Function

            ' PriorPeriod is set False for the current-period pass so the object treats this run
            ' as current.
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.PriorPeriod = False : vm.ProcessTransaction()

            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                If PBS.isMYSQL = True Then dxUpdateCR = vm.Status : Exit Function
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxUpdateCR = vm.Status : Exit Function
                imsg = "*"
            End If
            If Mid(vm.Status, 1, 1) = "!" Then dxUpdateCR = vm.Status : Exit Function

            If processingPBSPostLog = False Then
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "CR000"
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 11)
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "CR  ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")})
                updatePBSPostLog(DBLocation, rMsg)
            End If

            ' bOkay becomes True only when the prior month's pbs.mdb file exists.
            Dim bOkay As Boolean = False
            Dim rMsg1 As String
            rMsg1 = vm.TransactionID

            ' check for prior period flag in CR
            Dim dxx As String = dx
            ' The flag is read from a copy, dxx, so dx stays unchanged for the prior-period rerun.
            ' The "~" pairs are turned into the PBS separators, and only the first table is split
            ' into rows.
            dxx = dxx.Replace("^", "&")
            dxx = dxx.Replace("~~", PBS.splitTables) : dxx = dxx.Replace("~_", PBS.splitColumns) : dxx = dxx.Replace("~|", PBS.splitRows)
            Dim oneCR() = dxx.Split(PBS.splitTables) : Dim cols() = oneCR(0).Split(PBS.splitRows)
            If fnTrue(getO(cols, 1, "PriorPeriodCR")) Then
                ' Only the first row of the query result is read, for the file's current date and
                ' the switch allowing prior-period postings.
                Dim dt = GetPBSData("Select PbsDate,EnablePriorTransactions from Info,PbsInfo,Businfo", "Info", DBLocation, "", 0, False, "", "", False, "").Tables(0)
                Dim dttmFileDate As DateTime = dt.Rows(0).Item("PbsDate")
                Dim dttmTransDate As DateTime
                ' Date priority for the transaction: DueDate if it is a valid date, otherwise
                ' Date, otherwise the file date.
                If IsDate(getO(cols, 1, "DueDate")) = False Then
                    If IsDate(getO(cols, 1, "Date")) = True Then
                        dttmTransDate = getO(cols, 1, "Date")
                    Else
                        dttmTransDate = dttmFileDate
                    End If
                Else
                    dttmTransDate = getO(cols, 1, "DueDate")
                End If
                Dim EnablePriorTransactions As Boolean = dt.Rows(0).Item("EnablePriorTransactions")

                ' DateDiff counts month boundaries crossed, so a transaction dated 31 March with a
                ' file date of 1 April gives 1, but 1 March against 30 April gives 2 and is not
                ' treated as prior.
                If DateDiff(DateInterval.Month, dttmTransDate, dttmFileDate) = 1 And EnablePriorTransactions Then
                    ' The prior month's database is a month-named subfolder: DBLocation "C:\pbsvb"
                    ' and month 3 give "C:\pbsvb\March\pbs.mdb". Month always returns 1 to 12, so
                    ' the invalid-month text never appears here.
                    If IO.File.Exists(DBLocation & "\" & getMonthName(Month(dttmTransDate)) & "\pbs.mdb") = True Then bOkay = True
                    If bOkay = True Then
                        ' The same object is pointed at the month subfolder with PriorPeriod True
                        ' and run once, with no retry. Its new Status replaces the current-period
                        ' one.
                        vm.dbLocation = DBLocation & "\" & getMonthName(Month(dttmTransDate)) : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.PriorPeriod = True : vm.ProcessTransaction()
                        If Mid(vm.Status, 1, 1) = "!" Then
                        End If
                    End If
                    ' If the month's pbs.mdb does not exist, a "!" status is reported instead of
                    ' vm.Status, which still holds the current-period result.
                    If bOkay = True Then rMsg1 = rMsg1 & "~" & "PriorPeriodCR:" & vm.Status Else rMsg1 = rMsg1 & "~" & "PriorPeriodCR:" & "! Prior period database not found ..."
                End If

            End If

            ' Without the flag, or when the date is not exactly one month back, this is the plain
            ' TransactionID. Otherwise it looks like "ID~PriorPeriodCR:status".
            dxUpdateCR = rMsg1
            Exit Function

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Maps 1 to 12 to full English month names, so 3 gives "March". Any other number returns a
    ''' "!"-prefixed text in place of a name, following the module's failure convention.
    ''' </summary>
    Private Function getMonthName(ByVal MonthNumber As Integer) As String
        Dim MonthNames As String
        MonthNames = "January,February,March,April,May,June,July,August,September,October,November,December"
        If MonthNumber >= 1 And MonthNumber <= 12 Then
            getMonthName = MonthNames.Split(",")(MonthNumber - 1)
        Else
            getMonthName = "!Invalid Month Number"
        End If
    End Function
    ''' <summary>
    ''' Same as getMonthName but with three-letter names, so 9 gives "Sep".
    ''' </summary>
    Private Function getShortMonthName(ByVal MonthNumber As Integer) As String
        Dim MonthNames As String
        MonthNames = "Jan,Feb,Mar,Apr,May,Jun,Jul,Aug,Sep,Oct,Nov,Dec"
        If MonthNumber >= 1 And MonthNumber <= 12 Then
            getShortMonthName = MonthNames.Split(",")(MonthNumber - 1)
        Else
            getShortMonthName = "!Invalid Month Number"
        End If
    End Function
    ''' <summary>
    ''' Same flow as dxUpdateCR's current-period pass, using UpdatePmtOpen and the SP tag, with no
    ''' retry under PBS.isMYSQL and no prior-period handling.
    ''' </summary>
    Private Function dxUpdateSP(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Try
            Dim imsg As String
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then dxUpdateSP = "! dxTransaction empty ..." : Exit Function
            Dim vm As New UpdatePmtOpen
            vm.dbLocation = DBLocation : vm.dxTransaction = dx : vm.PostingUID = PostingUID : vm.ProcessTransaction()

            imsg = " "
            If Mid(vm.Status, 1, 1) = "!" Then
                If PBS.isMYSQL = True Then dxUpdateSP = vm.Status : Exit Function
                Delay()
                vm.ProcessTransaction()
                If Mid(vm.Status, 1, 1) = "!" Then dxUpdateSP = vm.Status : Exit Function
                imsg = "*"
            End If
            If Mid(vm.Status, 1, 1) = "!" Then dxUpdateSP = vm.Status : Exit Function

            If processingPBSPostLog = False Then
                Dim PostingUIDx As String : PostingUIDx = RSet(Str(vm.PostingUID), 10)
                If IsNothing(vm.TransactionID) Then vm.TransactionID = "SP000"
                Dim TransactionIDx As String : TransactionIDx = LSet(vm.TransactionID, 11)
                Dim rMsg As String : rMsg = String.Join("", New String() {Now.ToString("dd/MM/yyyy HH:mm"), imsg, "SP  ", PostingUIDx, " ", TransactionIDx, vm.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")})
                updatePBSPostLog(DBLocation, rMsg)
            End If
            dxUpdateSP = vm.TransactionID : Exit Function

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
End Class
