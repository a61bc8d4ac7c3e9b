' Provides the posting entry points for several transaction kinds, each wrapping a processor class
' such as UpdateWorkShop, UpdateCashOpen or DeleteBranchTransfer. Every entry point follows the
' same path: default the database location, reject an empty payload, give the payload, location
' and posting UID to the processor, call ProcessTransaction, and treat a Status beginning with "!"
' as failure. On success a fixed-width line is appended to the post log through updatePBSPostLog
' and the processor's TransactionID is returned. Failures and exceptions come back as strings
' starting with "!". The cash-receipt path can also repeat the posting against a prior month's
' database, whose folder it finds through getMonthName.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.HttpContext
Imports System.Reflection
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Reporting.WebForms
Imports System.Drawing.Printing
Imports GemBox.Spreadsheet

Partial Public Class WelriNia
    ''' <summary>
    ''' Posts one payload through UpdateWorkShop and returns its TransactionID, or a string starting
    ''' with "!" on an empty payload, a failed status or an exception. When neither isMYSQL nor
    ''' isSQLServer is set, a failed first attempt is retried once after Delay(). A retry that
    ''' succeeds is marked with "*" in the log line instead of a space.
    ''' </summary>
    Private Function dxUpdateWI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New UpdateWorkShop
        Try
            ' An empty location falls back to a fixed default folder, which is then used both by
            ' the processor and by updatePBSPostLog.
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            ' An empty payload is rejected before any processor work, so no log line is written.
            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            ' Status is judged by its first character only, and any text after the "!" reaches the
            ' caller unchanged as the error message.
            If Mid(objTrn.Status, 1, 1) = "!" Then
                ' On MySQL or SQL Server the failure is returned at once. Only the other backend
                ' gets a second attempt, on the same object with the same inputs.
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    ' Marks the log line as a posting that needed the retry; after a first-attempt
                    ' success the marker stays a space.
                    NullSpace = "*"
                End If
            End If

            ' Str puts a leading space before a positive number, so 12345 becomes " 12345". RSet
            ' then right-aligns it in 10 characters as five spaces followed by 12345, and a longer
            ' text is cut to 10 characters.
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            ' The default is written back to the processor, so it is also the value this method
            ' returns.
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "WT000"
            ' LSet pads the ID on the right to 11 characters, or cuts it, keeping the payload
            ' column aligned. For example, "WT12" gets seven trailing spaces.
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 11)
            ' Carriage returns and line feeds are stripped so that each posting stays on a single
            ' log line.
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "WT  " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            ' The log line is written only after a successful posting. Its layout is a time stamp
            ' to the minute, the retry marker, a four-character type tag, the padded UID and ID,
            ' and then the payload.
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            ' Errors are logged under the class and method name and returned with a leading "!",
            ' matching the failure convention of Status.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same posting flow as dxUpdateWI, but through UpdateCustomerOrder. A failed Status is
    ''' returned immediately on every backend with no retry, so its log lines always carry a space
    ''' as the marker.
    ''' </summary>
    Private Function dxUpdateCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New UpdateCustomerOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            ' A missing ID defaults to "CO000", which is both logged and returned.
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "CO000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 11)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "CO  " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Posts a branch transfer through UpdateBranchTransfer with the same single-retry rule as
    ''' dxUpdateWI. The log tag is "BT  " and the ID is padded to 11 characters.
    ''' </summary>
    Private Function dxUpdateBT(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New UpdateBranchTransfer
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If

            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "BT000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 11)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "BT  " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Removes a customer order through DeleteCustomerOrder using the shared retry flow. Its
    ''' three-letter tag "COX " fills the four-character tag column, and the ID is padded to 10
    ''' characters rather than 11.
    ''' </summary>
    Private Function dxDeleteCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New DeleteCustomerOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If

            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "COX000"
            ' With the 10-wide ID, the default "COX000" is followed by four spaces before the
            ' payload.
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 10)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "COX " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs DeleteJC through the shared flow. A missing ID defaults to "JCX000", the log tag is
    ''' "JCX " and the ID width is 10.
    ''' </summary>
    Private Function dxDeleteJC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New DeleteJC
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            ' On the non-SQL backend, a "!" status from the first attempt is returned only if the
            ' retry also fails. Otherwise the posting counts as successful and is logged with "*".
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If

            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "JCX000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 10)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "JCX " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs DeleteRFC through the shared flow with default ID "RFC000", tag "RFC " and ID width 10.
    ''' Only the processor class and these labels differ from dxDeleteJC.
    ''' </summary>
    Private Function dxDeleteRFC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New DeleteRFC
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If
            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If

            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "RFC000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 10)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "RFC " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs DeleteBranchTransfer through the shared flow, with default ID "BTX000", tag "BTX " and
    ''' ID width 10.
    ''' </summary>
    Private Function dxDeleteBT(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New DeleteBranchTransfer
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If
            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "BTX000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 10)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "BTX " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Posts through UpdateSupplierOrder with the shared retry rule, using default ID "SO000", tag
    ''' "SO  " and an ID padded to 11 characters.
    ''' </summary>
    Private Function dxUpdateSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New UpdateSupplierOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If

            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "SO000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 11)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "SO  " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs DeleteSupplierOrder through the shared flow. Unlike the other deletion methods it pads
    ''' the ID to 11 characters, so "SOX000" is followed by five spaces.
    ''' </summary>
    Private Function dxDeleteSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New DeleteSupplierOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If
            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "SOX000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 11)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "SOX " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Posts through UpdatePOS with the shared retry rule. A missing ID defaults to "POS000" and
    ''' the tag is "POS ".
    ''' </summary>
    Private Function dxUpdatePOS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New UpdatePOS
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If
            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "POS000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 11)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "POS " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, nd)
            Return objTrn.TransactionID
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Posts a cash receipt to the current database and logs it. When the receipt is flagged for
    ''' the prior period and falls in the previous calendar month, it is also posted to that month's
    ''' database if the file exists and prior transactions are enabled.
    ''' </summary>
    Private Function dxUpdateCR(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim objTrn As New UpdateCashOpen
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            If dx = "" Then
                Return "! dxTransaction empty ..."
            End If

            objTrn.dbLocation = DBLocation
            objTrn.dxTransaction = dx
            objTrn.PostingUID = PostingUID
            ' The first pass always targets the current-period database. The flag is set to True
            ' only for the optional second pass below, which reuses this same object.
            objTrn.PriorPeriod = False
            objTrn.ProcessTransaction()
            Dim NullSpace As String = " "
            ' The current-period posting follows the same single-retry rule as dxUpdateWI,
            ' including the "*" marker on a retried success.
            If Mid(objTrn.Status, 1, 1) = "!" Then
                If isMYSQL Or isSQLServer Then
                    Return objTrn.Status
                Else
                    Delay()
                    objTrn.ProcessTransaction()
                    If Mid(objTrn.Status, 1, 1) = "!" Then
                        Return objTrn.Status
                    End If
                    NullSpace = "*"
                End If
            End If

            If Mid(objTrn.Status, 1, 1) = "!" Then
                Return objTrn.Status
            End If

            Dim iPostingUID As String = RSet(Str(objTrn.PostingUID), 10)
            If IsNothing(objTrn.TransactionID) Then objTrn.TransactionID = "CR000"
            Dim sTransactionID As String = LSet(objTrn.TransactionID, 11)
            Dim nd As String = Now.ToString("dd/MM/yyyy HH:mm") & NullSpace & "CR  " & iPostingUID & " " & sTransactionID & objTrn.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            ' Only the current-period posting is written to the post log; the prior-period pass
            ' below adds no log line.
            updatePBSPostLog(DBLocation, nd)

            'PBS Add on - to log transaction in Prior Period CR table if date matches Prior Period
            '---------------------------------------------------------------------------------------
            Dim PeriodCheck As Boolean = False
            ' returnString starts as the current-period ID, and any prior-period result is
            ' appended to it further down.
            Dim returnString As String = objTrn.TransactionID
            Dim dxTran As String = dx
            ' The raw payload is decoded here, not the processor's copy. "^" becomes "&", and the
            ' two-character markers "~~", "~_" and "~|" become the table, column and row
            ' separators, so a Split on their first character breaks the payload into tables and
            ' rows.
            dxTran = dxTran.Replace("^", "&")
            dxTran = dxTran.Replace("~~", splitTables)
            dxTran = dxTran.Replace("~_", splitColumns)
            dxTran = dxTran.Replace("~|", splitRows)
            Dim rowsColl As String()
            Dim tablesColl As String() = dxTran.Split(CChar(splitTables))
            ' Only the first table is inspected, and getO reads named fields from its row at index
            ' 1.
            rowsColl = tablesColl(0).Split(CChar(splitRows))

            ' If fnTrue does not accept the PriorPeriodCR field, nothing more happens and only the
            ' ID is returned.
            If fnTrue(getO(rowsColl, 1, "PriorPeriodCR")) Then
                ' Only the first row of the query result is read, to get the current PbsDate and
                ' the prior-transaction switch.
                Dim dtInfo As DataTable = GetPBSData("Select PbsDate,EnablePriorTransactions from Info,PbsInfo,Businfo", "Info", DBLocation, "", 0, False, "", "", False, "").Tables(0)
                Dim dtCurrentPbsDate As DateTime = CDate(dtInfo.Rows(0)("PbsDate"))
                Dim dtDueDate As Date
                ' The due date falls back to the row's Date and then to the current PbsDate. That
                ' last case gives a month difference of 0, so no prior-period posting happens.
                If Not IsDate(getO(rowsColl, 1, "DueDate")) Then
                    If IsDate(getO(rowsColl, 1, "Date")) Then
                        dtDueDate = CDate(getO(rowsColl, 1, "Date"))
                    Else
                        dtDueDate = dtCurrentPbsDate
                    End If
                Else
                    dtDueDate = CDate(getO(rowsColl, 1, "DueDate"))
                End If
                Dim EnablePriorTransactions As Boolean = CBool(dtInfo.Rows(0)("EnablePriorTransactions"))
                ' DateDiff by month counts calendar-month boundaries, not elapsed days. A due date
                ' on the last day of one month against a PbsDate on the first of the next gives 1,
                ' and a December due date against a January PbsDate also gives 1. Only a
                ' difference of exactly 1 qualifies.
                Dim iDateDiff As Long = DateDiff(DateInterval.Month, dtDueDate, dtCurrentPbsDate)
                If iDateDiff = 1 And EnablePriorTransactions Then
                    Dim location As String
                    Dim locationFolder As String
                    ' The folder is named after the due date's month, so month 2 gives
                    ' DBLocation\February\pbs.mdb.
                    Dim monthName As String = getMonthName(Month(dtDueDate))
                    locationFolder = DBLocation & "\" & monthName
                    location = locationFolder & "\" & "pbs.mdb"
                    ' A missing prior-month database skips the copy.
                    If System.IO.File.Exists(location) Then PeriodCheck = True
                    If PeriodCheck Then
                        objTrn.dbLocation = DBLocation & "\" & monthName
                        objTrn.dxTransaction = dx
                        objTrn.PostingUID = PostingUID
                        objTrn.PriorPeriod = True
                        ' This second pass overwrites Status. No retry is made here, and its
                        ' result is reported only through the suffix.
                        objTrn.ProcessTransaction()
                    End If
                    ' This is appended whenever the month difference is 1 and prior transactions
                    ' are enabled. If the prior-month file is missing, a "!" status is reported
                    ' instead of Status, which still holds the current-period result. Callers must
                    ' split on "~PriorPeriodCR:" before treating the result as a transaction ID.
                    If PeriodCheck Then returnString = returnString & "~PriorPeriodCR:" & objTrn.Status Else returnString = returnString & "~PriorPeriodCR:" & "! Prior period database not found ..."
                End If
            End If
            ' Without the prior-period suffix this is just the TransactionID, as in the other
            ' methods.
            Return returnString
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Maps a month number to its English name by splitting a comma-separated list and indexing at
    ''' number minus one, so 3 gives "March". Numbers above 12 or below 0 return "!Invalid Month
    ''' Number" instead of throwing.
    ''' </summary>
    Private Function getMonthName(ByVal MonthNumber As Integer) As String
        Dim sMonth As String = "January,February,March,April,May,June," _
            & "July,August,September,October,November,December"
        If MonthNumber >= 0 And MonthNumber <= 12 Then
            getMonthName = sMonth.Split(","c)(MonthNumber - 1)
        Else
            getMonthName = "!Invalid Month Number"
        End If
    End Function
    ''' <summary>
    ''' Short-name counterpart of getMonthName with the same index rule and error text, so 9 gives
    ''' "Sep".
    ''' </summary>
    Private Function getShortMonthName(ByVal MonthNumber As Integer) As String
        Dim sMonth As String = "Jan,Feb,Mar,Apr,May,Jun," _
            & "Jul,Aug,Sep,Oct,Nov,Dec"
        If MonthNumber >= 0 And MonthNumber <= 12 Then
            getShortMonthName = sMonth.Split(","c)(MonthNumber - 1)
        Else
            getShortMonthName = "!Invalid Month Number"
        End If
    End Function
End Class
