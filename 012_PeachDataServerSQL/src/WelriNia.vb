' Exposes late-bound entry points that each take one Object array, convert its elements by
' position to the expected types and pass them to the matching typed method. Many of them first
' set the thread culture to en-AU, so that dates and numbers in the forwarded call are read
' day-first. It also holds dispatchers that post transaction strings. Each one hands the string,
' database folder and posting ID to an updater object and checks its Status for a leading "!". On
' success it writes a fixed-width line to the posting log and returns the transaction ID. Failures
' of every kind come back as text starting with "!", so callers test the first character.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO.Compression

Partial Public Class WelriNia


    ''' <summary>
    ''' Positional contract: s(0) to s(2) are strings and s(3) an integer. A shorter array throws
    ''' IndexOutOfRangeException, and an element that will not convert throws InvalidCastException.
    ''' Neither is caught in these wrappers.
    ''' </summary>
    Public Function lockDataBaseOBJ(ByVal s() As Object) As String
        Return lockDatabase(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)))
    End Function

    Public Function UnlockDataBaseOBJ(ByVal s() As Object) As String
        Return unlockDatabase(CStr(s(0)))
    End Function

    Public Function InitialiseDatabasesOBJ(ByVal s() As Object) As String
        Return initialiseDatabases(CStr(s(0)), CInt(s(1)))
    End Function


    Public Function RepairDataBaseOBJ(ByVal s() As Object) As String
        Return RepairDatabase(CStr(s(0)), CStr(s(1)))
    End Function

    Public Function getHashArrayOBJ(ByVal s() As Object) As String
        ' Only elements 0, 2 and 3 are forwarded, without casts, so s needs at least four entries
        ' even though s(1) is not read.
        Return getHashArray(s(0), s(2), s(3))
    End Function

    Public Function DecompressByteArrayDataObj(ByVal s() As Object) As Byte()
        ' s(0) must already be a Byte array; CType from Object does not turn other types such as
        ' strings into bytes.
        Return DecompressByteArrayData(CType(s(0), Byte()))
    End Function

    Public Function getBinaryDataOBJ(ByVal s() As Object) As Byte()
        Return getbinarydata(CStr(s(0)), CStr(s(1)), CDbl(s(2)), CDbl(s(3)), CBool(s(4)))
    End Function

    Public Function CreatePBSTablesOBJ(ByVal s() As Object) As String
        ' Setting en-AU on the current thread makes culture-sensitive conversions in the called
        ' method, such as CDate and number parsing, read dates as day/month/year. The setting
        ' stays on this thread after the call returns.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return CreatePBSTables(CStr(s(0)), CStr(s(1)))
    End Function

    Public Function GetPBSDataObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return GetPBSData(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CInt(s(4)), CBool(s(5)), CStr(s(6)), CStr(s(7)), CBool(s(8)), CStr(s(9)))
    End Function

    Public Function createGLOBObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return CreateGLOB(CStr(s(0)), CStr(s(1)))
    End Function

    Public Function GetFileListDXOBJ(ByVal s() As Object) As String
        ' The fourth argument is always False from this entry point, so the array cannot select
        ' the other mode.
        Return GetFileListDX(CStr(s(0)), CStr(s(1)), CBool(s(2)), False)
    End Function

    Public Function GetFileDataOBJ(ByVal s() As Object) As String
        Return getFileData(CStr(s(0)), CStr(s(1)))
    End Function

    Public Function updateGLBalanceObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return UpdateGLBalance(CStr(s(0)), CStr(s(1)))
    End Function

    Public Function updateGLPostObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        ' Only s(0) is read; the remaining two arguments are fixed at an empty string and 0.
        Return UpdateGLPost(CStr(s(0)), "", 0)
    End Function

    Public Function GetDataByMonthObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return GetDataByMonth(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)), CStr(s(5)))
    End Function

    Public Function GetXDSObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        ' s(0) must already be a DataSet instance; the rest are converted to strings.
        Return GetXDS(CType(s(0), DataSet), CStr(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)))
    End Function

    Public Function GetPBSDataDSObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return GetPBSDataDS(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)), CBool(s(4)), CStr(s(5)), CStr(s(6)), CBool(s(7)), CStr(s(8)))
    End Function

    Public Function getSTAFunctionOBJ(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return getSTAFunction(CStr(s(0)))
    End Function

    Public Function GetServerDataObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return getServerData(CStr(s(0)), CStr(s(1)))
    End Function

    Public Function copyfileOBJ(ByVal s() As Object) As String
        Return copyFile(CStr(s(0)), CStr(s(1)), CStr(s(2)), CBool(s(3)), CBool(s(4)))
    End Function

    Public Function copyfileswithfallbackOBJ(ByVal s() As Object) As String
        Return copyFileswithFallback(CStr(s(0)))
    End Function

    Public Function encryptDatabaseObj(ByVal s() As Object) As String
        ' Elements are passed as Object without CStr, so any conversion happens implicitly at the
        ' call.
        Return encryptDatabase(s(0), s(1))
    End Function

    Public Function decryptDatabaseObj(ByVal s() As Object) As String
        Return decryptDatabase(s(0), s(1))
    End Function

    Public Function GetServerDataDXObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return getServerDataDX(CStr(s(0)), CStr(s(1)))
    End Function

    Public Function UpdateSQLObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return UpdateSQL(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CBool(s(4)), CStr(s(5)))
    End Function

    Public Function UpdateRemoteSQLObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return updateRemoteSQL(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CBool(s(4)), CStr(s(5)))
    End Function

    Public Function GetRemotePBSDataDXObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return getRemotePbsDataDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CInt(s(4)), CBool(s(5)), CStr(s(6)), CBool(s(7)), CStr(s(8)))
    End Function

    Public Function CopyRemoteFileObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return CopyRemoteFile(CStr(s(0)), CStr(s(1)), CStr(s(2)))
    End Function

    Public Function GetCustomerPricingDTObj(ByVal s() As Object) As DataTable
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        ' Arrays with ten or more elements supply s(8) and s(9). Arrays with eight or nine
        ' elements still work and get "" and False for those two arguments.
        If s.Length >= 10 Then
            Return GetCustomerPricingDT(CType(s(0), DataTable), CStr(s(1)), CStr(s(2)), CBool(s(3)), CBool(s(4)), CBool(s(5)), CStr(s(6)), CBool(s(7)), CStr(s(8)), CBool(s(9)))
        Else
            Return GetCustomerPricingDT(CType(s(0), DataTable), CStr(s(1)), CStr(s(2)), CBool(s(3)), CBool(s(4)), CBool(s(5)), CStr(s(6)), CBool(s(7)), "", False)
        End If
    End Function
    Public Function GetProductPriceDSObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return GetProductPriceDS(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CInt(s(4)))
    End Function

    Public Function UpdateTransactionDXobj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        ' Only three elements are read; the fourth argument is fixed to an empty string.
        Return UpdateTransactionDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), "")
    End Function

    Public Function prsUpdateReportDXobj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Return prsupdatereportdx(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
    End Function
    ''' <summary>
    ''' Posts a PDX transaction string through UpdatePbsData and returns its TransactionID, or a
    ''' "!"-prefixed status or error text. PostingUID goes both to the updater and into the posting
    ''' log line.
    ''' </summary>
    Friend Function dxUpdatePBSData(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim myUpdateData As New UpdatePbsData
        Dim myStatus As String, myTransactionID As String
        Const Err As String = "ERROR"
        Try
            ' An empty location falls back to C:\pbsvb. An empty transaction is rejected with a
            ' "!" message before the updater runs.
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            myUpdateData.dbLocation = DBLocation
            myUpdateData.dxTransaction = dx
            myUpdateData.PostingUID = PostingUID
            myUpdateData.ProcessTransaction()
            Dim myDelay As String = " "
            ' A leading "!" in Status marks failure. On MySQL or SQL Server the failure is
            ' returned at once. Otherwise the same transaction is processed a second time after
            ' Delay(). If that succeeds, myDelay becomes "*" so the log line shows a retried
            ' posting.
            If Mid(myUpdateData.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return myUpdateData.Status
                End If
                Delay()
                myUpdateData.ProcessTransaction()
                If Mid(myUpdateData.Status, 1, 1) = "!" Then
                    Return myUpdateData.Status
                End If
                myDelay = "*"
            End If
            If Mid(myUpdateData.Status, 1, 1) = "!" Then Return myUpdateData.Status
            '     ?PBS!LF!!LE!!LE!4!LE!!LE!!LF!2!LE!Status!LE!2 

            ' Dim posting
            Dim myUID As String, myTransCode As String, mystatuscode As String

            ' Str$ puts a leading space before non-negative numbers, and RSet$ right-aligns to 10
            ' characters. For example, PostingUID 1234 becomes " 1234", then five spaces plus "
            ' 1234". A longer value keeps only its leftmost ten characters.
            myUID = RSet$(Str$(myUpdateData.PostingUID), 10)
            ' A missing TransactionID is replaced with the placeholder PDX000, which is also what
            ' the method then returns.
            If IsNothing(myUpdateData.TransactionID) Then myUpdateData.TransactionID = "PDX000"
            ' LSet$ left-aligns and pads to 11 columns, so PDX000 gets five trailing spaces. An ID
            ' longer than 11 characters is cut to its first 11.
            myTransCode = LSet$(myUpdateData.TransactionID, 11)


            ' Log line layout: timestamp, the retry marker (space or *), a four-character code,
            ' the ten-column UID, a space, the padded ID, then the transaction text. CR and LF are
            ' stripped from the text so each entry stays on one line.
            Dim myPostLog As String = Now.ToString("dd/MM/yyyy HH:mm") + myDelay + "PDX " + myUID + " " + myTransCode + myUpdateData.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")

            ' The log is written only after a successful status, so failed postings do not reach
            ' it.
            updatePBSPostLog(DBLocation, myPostLog)
            Return myUpdateData.TransactionID
        Catch ex As Exception
            ' Exceptions, including those from the updater or the log write, are logged with class
            ' and method name. They are then turned into a "!"-prefixed reply that matches the
            ' Status convention.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts a goods-in transaction in the same way as dxUpdatePBSData. When the transaction is
    ''' flagged PriorPeriodGI, it may post it a second time into the previous month's database
    ''' folder.
    ''' </summary>
    Private Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim myUpdateData As New UpdateGoodsin()
        Dim myStatus As String, myTransactionID As String
        Const Err As String = "ERROR"
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            myUpdateData.dbLocation = DBLocation
            myUpdateData.dxTransaction = dx
            myUpdateData.PostingUID = PostingUID
            ' The first pass targets the current period; PriorPeriod is set True only for the
            ' optional second pass below.
            myUpdateData.PriorPeriod = False
            myUpdateData.ProcessTransaction()
            Dim myDelay As String = " "
            If Mid(myUpdateData.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return myUpdateData.Status
                End If
                Delay()
                myUpdateData.ProcessTransaction()
                If Mid(myUpdateData.Status, 1, 1) = "!" Then
                    Return myUpdateData.Status
                End If
                myDelay = "*"
            End If

            ' Dim posting
            Dim myUID As String, myTransCode As String, mystatuscode As String

            myUID = RSet$(Str$(myUpdateData.PostingUID), 10)
            ' GI000 is the placeholder when no ID is set. The code "GI  " is padded to four
            ' characters to line up with the PDX, SC, RFC and IE entries.
            If IsNothing(myUpdateData.TransactionID) Then myUpdateData.TransactionID = "GI000"
            myTransCode = LSet$(myUpdateData.TransactionID, 11)


            Dim myPostLog As String = Now.ToString("dd/MM/yyyy HH:mm") + myDelay + "GI  " + myUID + " " + myTransCode + myUpdateData.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, myPostLog)
            ' myreply captures the main posting's ID here, before the prior-period pass reuses the
            ' updater's properties.
            Dim myreply As String = myUpdateData.TransactionID
            Dim doPrior As Boolean = False

            Dim dx1 As String = dx
            ' dx1 is a decoded copy used only to read flags; the updater still receives the
            ' original dx. Replacements run in order: ^ to &, then ~~, ~_ and ~| to the table,
            ' column and row separators. Because ~~ goes first, a run like ~~| becomes a table
            ' separator followed by a plain |.
            dx1 = dx1.Replace("^", "&")
            dx1 = dx1.Replace("~~", splitTables)
            dx1 = dx1.Replace("~_", splitColumns)
            dx1 = dx1.Replace("~|", splitRows)
            Dim tmp As String()
            ' CChar takes only the first character of each separator string for Split. Only the
            ' first table is inspected, and getO reads the flag and dates from its rows with index
            ' 1.
            Dim tables As String() = dx1.Split(CChar(splitTables))
            tmp = tables(0).Split(CChar(splitRows))
            If fnTrue(getO(tmp, 1, "PriorPeriodGI")) Then
                Dim idate As DateTime
                ' Reads the system date and the prior-transactions switch from the first row of
                ' the combined Info, PbsInfo and Businfo query. An empty result throws and comes
                ' back through the catch as a "!" reply, even though the main posting has already
                ' been made.
                Dim ds As DataTable = GetPBSData("Select PbsDate,EnablePriorTransactions from Info,PbsInfo,Businfo", "Info", DBLocation, "", 0, False, "", "", False, "").Tables(0)
                Dim itx As DateTime = CDate(ds.Rows(0)("PbsDate"))
                ' Date choice: DueDate if it parses as a date, else Date, else the system PbsDate.
                ' With the PbsDate fallback the month difference is 0, so no prior pass runs.
                If Not IsDate(getO(tmp, 1, "DueDate")) Then
                    If IsDate(getO(tmp, 1, "Date")) Then
                        idate = CDate(getO(tmp, 1, "Date"))
                    Else
                        idate = itx
                    End If
                Else
                    idate = CDate(getO(tmp, 1, "DueDate"))
                End If

                Dim enablePrior As Boolean = CBool(ds.Rows(0)("EnablePriorTransactions"))

                ' DateDiff by month counts calendar-month boundaries. A date of 28/02 against a
                ' PbsDate of 01/03 gives 1 and qualifies; a date in the same month or two months
                ' back does not. EnablePriorTransactions must also be true.
                If DateDiff(DateInterval.Month, idate, itx) = 1 And enablePrior Then
                    ' The prior pass needs a pbs.mdb inside a subfolder named by getMonthName for
                    ' the transaction's month; without it doPrior stays False.
                    If System.IO.File.Exists(DBLocation & "\" & getMonthName(Month(idate)) & "\pbs.mdb") Then doPrior = True
                    If doPrior Then
                        myUpdateData.dbLocation = DBLocation & "\" & getMonthName(Month(idate))
                        myUpdateData.dxTransaction = dx
                        myUpdateData.PostingUID = PostingUID
                        myUpdateData.PriorPeriod = True
                        ' The original dx is processed again against the month folder without a
                        ' retry. Its status is reported only in the reply suffix.
                        myUpdateData.ProcessTransaction()
                        If Mid(myUpdateData.Status, 1, 1) = "!" Then
                        End If
                    End If
                    ' The suffix is appended whenever the month and switch tests pass, giving
                    ' "ID~PriorPeriodGI:status". If the folder was missing, the status shown is
                    ' still the main posting's.
                    myreply = myreply & "~PriorPeriodGI:" + myUpdateData.Status
                End If
            End If
            Return myreply
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts an SC transaction through UpdateSupplierCsgn with the same validation, single retry
    ''' and posting-log steps as dxUpdatePBSData.
    ''' </summary>
    Private Function dxUpdateSC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim myUpdateData As New UpdateSupplierCsgn()
        Dim myStatus As String, myTransactionID As String
        Const Err As String = "ERROR"
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            myUpdateData.dbLocation = DBLocation
            myUpdateData.dxTransaction = dx
            myUpdateData.PostingUID = PostingUID
            myUpdateData.ProcessTransaction()
            Dim myDelay As String = " "
            If Mid(myUpdateData.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return myUpdateData.Status
                End If
                Delay()
                myUpdateData.ProcessTransaction()
                If Mid(myUpdateData.Status, 1, 1) = "!" Then
                    Return myUpdateData.Status
                End If
                myDelay = "*"
            End If
            If Mid(myUpdateData.Status, 1, 1) = "!" Then Return myUpdateData.Status
            '     ?PBS!LF!!LE!!LE!4!LE!!LE!!LF!2!LE!Status!LE!2 

            ' Dim posting
            Dim myUID As String, myTransCode As String, mystatuscode As String

            myUID = RSet$(Str$(myUpdateData.PostingUID), 10)
            If IsNothing(myUpdateData.TransactionID) Then myUpdateData.TransactionID = "SC000"
            ' The ID column here is 10 characters wide rather than 11. SC000 gets five trailing
            ' spaces, and the transaction text sits one column further left than in PDX, GI and IE
            ' entries.
            myTransCode = LSet$(myUpdateData.TransactionID, 10)


            Dim myPostLog As String = Now.ToString("dd/MM/yyyy HH:mm") + myDelay + "SC  " + myUID + " " + myTransCode + myUpdateData.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, myPostLog)
            Return myUpdateData.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts an RFC transaction through UpdateRFC with the same retry and logging sequence.
    ''' </summary>
    Private Function dxUpdateRFC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim myUpdateData As New UpdateRFC()
        Dim myStatus As String, myTransactionID As String
        Const Err As String = "ERROR"
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            myUpdateData.dbLocation = DBLocation
            myUpdateData.dxTransaction = dx
            myUpdateData.PostingUID = PostingUID
            myUpdateData.ProcessTransaction()
            Dim myDelay As String = " "
            If Mid(myUpdateData.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return myUpdateData.Status
                End If
                Delay()
                myUpdateData.ProcessTransaction()
                If Mid(myUpdateData.Status, 1, 1) = "!" Then
                    Return myUpdateData.Status
                End If
                myDelay = "*"
            End If
            If Mid(myUpdateData.Status, 1, 1) = "!" Then Return myUpdateData.Status
            '     ?PBS!LF!!LE!!LE!4!LE!!LE!!LF!2!LE!Status!LE!2 

            ' Dim posting
            Dim myUID As String, myTransCode As String, mystatuscode As String

            myUID = RSet$(Str$(myUpdateData.PostingUID), 10)
            If IsNothing(myUpdateData.TransactionID) Then myUpdateData.TransactionID = "RFC000"
            ' This is also a 10-character ID column, so RFC000 gets four trailing spaces.
            myTransCode = LSet$(myUpdateData.TransactionID, 10)


            Dim myPostLog As String = Now.ToString("dd/MM/yyyy HH:mm") + myDelay + "RFC " + myUID + " " + myTransCode + myUpdateData.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")

            updatePBSPostLog(DBLocation, myPostLog)
            Return myUpdateData.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts an IE transaction through UpdateInvoice. Unlike the other dispatchers it makes no
    ''' second attempt, so any "!" status is returned directly and nothing is logged.
    ''' </summary>
    Private Function dxUpdateIE(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim myUpdateData As New UpdateInvoice()
        Dim myStatus As String, myTransactionID As String
        Const Err As String = "ERROR"
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            myUpdateData.dbLocation = DBLocation
            myUpdateData.dxTransaction = dx
            myUpdateData.PostingUID = PostingUID

            myUpdateData.ProcessTransaction()
            ' myDelay stays a single space, so IE log lines never carry the retry marker.
            Dim myDelay As String = " "
            'this transaction can nevere timeout. insert into postingtable saved
            If Mid(myUpdateData.Status, 1, 1) = "!" Then
                Return myUpdateData.Status
            End If
            '     ?PBS!LF!!LE!!LE!4!LE!!LE!!LF!2!LE!Status!LE!2 

            ' Dim posting
            Dim myUID As String, myTransCode As String, mystatuscode As String

            myUID = RSet$(Str$(myUpdateData.PostingUID), 10)
            ' The placeholder IE000 pads to 11 columns with six trailing spaces.
            If IsNothing(myUpdateData.TransactionID) Then myUpdateData.TransactionID = "IE000"
            myTransCode = LSet$(myUpdateData.TransactionID, 11)


            Dim myPostLog As String = Now.ToString("dd/MM/yyyy HH:mm") + myDelay + "IE  " + myUID + " " + myTransCode + myUpdateData.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")

            updatePBSPostLog(DBLocation, myPostLog)
            Return myUpdateData.TransactionID

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

End Class
