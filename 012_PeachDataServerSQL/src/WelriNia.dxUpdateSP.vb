' Posts typed transactions through a separate processor object for each type and appends a
' fixed-layout line to a shared text log for each successful posting. Each dx method sets the same
' properties on its processor (database location, raw transaction text, posting uid, and for some
' methods a type or flag), calls ProcessTransaction, then reads back Status and TransactionID. A
' Status beginning with "!" marks failure. When PBS reports neither MySQL nor SQL Server, the
' posting is retried once after Delay(), and a success on retry is flagged with "*" in the log.
' Callers get the TransactionID on success, or a string starting with "!" on failure or exception,
' so they must test its first character.
Imports System.IO

Partial Public Class WelriNia

#Region "dx methods"
    ''' <summary>
    ''' Posts one SP transaction through UpdatePmtOpen and logs it. It returns the processor's
    ''' TransactionID on success, or a string whose first character is "!" for empty input, a failed
    ''' posting or any exception. The dx methods below follow the same contract and the same order
    ''' of steps, differing in processor class, type code and default id.
    ''' </summary>
    Private Function dxUpdateSP(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim sp As New UpdatePmtOpen
        Try
            ' An empty location falls back to the fixed default path. The reassigned variable is
            ' also what later reaches updatePBSPostLog, so the processor and the logging call see
            ' the same value.
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            ' This check runs before any processor property is set, so an empty transaction never
            ' reaches ProcessTransaction and nothing is logged.
            If dx = "" Then Return "! dxTransaction empty ..."
            sp.dbLocation = DBLocation
            sp.dxTransaction = dx
            sp.PostingUID = PostingUID
            ' ProcessTransaction reports its outcome through Status and TransactionID, which are
            ' read back below; only exceptions go to the Catch.
            sp.ProcessTransaction()
            Dim asterisk = " "
            ' Mid(...,1,1) takes just the first character, so any Status beginning with "!" counts
            ' as a failure, whatever follows it.
            If Mid(sp.Status, 1, 1) = "!" Then
                ' Under MySQL or SQL Server a failure is returned at once. For any other backend,
                ' the same processor object, with its properties unchanged, is run a second time
                ' after Delay().
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return sp.Status
                Else
                    Delay()
                    sp.ProcessTransaction()
                    If Mid(sp.Status, 1, 1) = "!" Then Return sp.Status
                    ' This line is reached only when the retry succeeded. The "*" fills the
                    ' one-character flag slot of the log line, so retried postings can be picked
                    ' out.
                    asterisk = "*"
                End If
            End If
            If Mid(sp.Status, 1, 1) = "!" Then Return sp.Status
            ' Str leaves a leading space for non-negative numbers, and RSet right-aligns the text
            ' in 10 characters, cutting longer text. For example, PostingUID 1234 gives Str "
            ' 1234", which is padded to "      1234".
            Dim suid = RSet(Str(sp.PostingUID), 10)
            ' A Nothing TransactionID is replaced on the object itself, so this default also
            ' becomes the method's return value.
            If IsNothing(sp.TransactionID) Then sp.TransactionID = "SP000"
            ' LSet left-aligns and pads with spaces to 11 characters, cutting any longer id, so
            ' the raw transaction always starts at the same column of the log line.
            Dim suuid = LSet(sp.TransactionID, 11)
            ' The log line is a 16-character timestamp, a 1-character retry flag, a 4-character
            ' type code, the 10-character uid, a space, the 11-character id, then the raw
            ' transaction, the time on the 24-hour clock. CR and LF
            ' are removed so each posting stays on a single log line.
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "SP  " + suid + " " + suuid + sp.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            ' The log is written only after a successful posting. Its Boolean result is not
            ' checked, so the return value below is the same whether or not the line was written.
            updatePBSPostLog(DBLocation, postString)
            Return sp.TransactionID
        Catch ex As Exception
            ' Any exception from setting properties, processing or logging lands here. The class
            ' and method name are logged, and the message is returned behind "!", so callers
            ' handle it like any other failure status.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same flow as dxUpdateSP, using UpdateSupplierBI, type code "SI" and default id "SI000".
    ''' </summary>
    Private Function dxUpdateSI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim si As New UpdateSupplierBI
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            si.dbLocation = DBLocation
            si.dxTransaction = dx
            si.PostingUID = PostingUID
            si.ProcessTransaction()
            Dim asterisk = " "
            If Mid(si.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return si.Status
                Else
                    Delay()
                    si.ProcessTransaction()
                    If Mid(si.Status, 1, 1) = "!" Then Return si.Status
                    asterisk = "*"
                End If
            End If
            If Mid(si.Status, 1, 1) = "!" Then Return si.Status.ToString
            Dim suuid = RSet(Str(si.PostingUID), 10)
            If IsNothing(si.TransactionID) Then si.TransactionID = "SI000"
            Dim ssuid = LSet(si.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "SI  " + suuid + " " + ssuid + si.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return si.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same flow as dxUpdateSP, using UpdateCustomerCI, type code "CI" and default id "CI000".
    ''' </summary>
    Private Function dxUpdateCI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim ci As New UpdateCustomerCI
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            ci.dbLocation = DBLocation
            ci.dxTransaction = dx
            ci.PostingUID = PostingUID
            ci.ProcessTransaction()
            Dim asterisk = " "
            If Mid(ci.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return ci.Status
                Else
                    Delay()
                    ci.ProcessTransaction()
                    If Mid(ci.Status, 1, 1) = "!" Then Return ci.Status
                    asterisk = "*"
                End If
            End If
            If Mid(ci.Status, 1, 1) = "!" Then Return ci.Status.ToString
            Dim suuid = RSet(Str(ci.PostingUID), 10)
            If IsNothing(ci.TransactionID) Then ci.TransactionID = "CI000"
            Dim ssuid = LSet(ci.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "CI  " + suuid + " " + ssuid + ci.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return ci.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Stocktake posting through UpdateStocktake. Unlike its siblings it takes an optional
    ''' dxUpdateData, whose only role here is to set UpdateLocations before processing.
    ''' </summary>
    Private Function dxUpdateST(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, Optional ByVal dxUpdateData As String = "") As String
        Dim st As New UpdateStocktake
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            st.dbLocation = DBLocation
            st.dxTransaction = dx
            st.PostingUID = PostingUID
            ' VB string comparison treats any non-empty value as greater than the empty string,
            ' and a Nothing argument compares as empty. So only an empty or omitted dxUpdateData
            ' leaves UpdateLocations True.
            If dxUpdateData > "" Then
                st.UpdateLocations = False      'User Data is updated anyway, so no need to update Location.
            Else
                st.UpdateLocations = True
            End If
            st.ProcessTransaction()
            Dim asterisk = " "
            If Mid(st.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return st.Status
                Else
                    Delay()
                    st.ProcessTransaction()
                    If Mid(st.Status, 1, 1) = "!" Then Return st.Status
                    asterisk = "*"
                End If
            End If
            If Mid(st.Status, 1, 1) = "!" Then Return st.Status.ToString
            Dim suuid = RSet(Str(st.PostingUID), 10)
            If IsNothing(st.TransactionID) Then st.TransactionID = "ST000"
            Dim ssuid = LSet(st.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "ST  " + suuid + " " + ssuid + st.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return st.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    'Supports DBLocation on Kit Assembly.
    Private Function dxUpdateKM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String    ''Kit Assembly' updates.
        ' Kit assembly posting through UpdateKitMfg, with type code "KM" and default id "KM000";
        ' the steps are the same as in dxUpdateSP.
        Dim km As New UpdateKitMfg
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            km.dbLocation = DBLocation
            km.dxTransaction = dx
            km.PostingUID = PostingUID

            km.ProcessTransaction()
            Dim asterisk = " "
            If Mid(km.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return km.Status
                Else
                    Delay()
                    km.ProcessTransaction()
                    If Mid(km.Status, 1, 1) = "!" Then Return km.Status
                    asterisk = "*"
                End If
            End If
            If Mid(km.Status, 1, 1) = "!" Then Return km.Status.ToString
            Dim suuid = RSet(Str(km.PostingUID), 10)
            If IsNothing(km.TransactionID) Then km.TransactionID = "KM000"
            Dim ssuid = LSet(km.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "KM  " + suuid + " " + ssuid + km.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return km.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Goods import posting through UpdateGoodsImport. Its code "GIM" is three letters plus a
    ''' space, which keeps the four-character code field as wide as the two-letter codes with their
    ''' two spaces.
    ''' </summary>
    Private Function dxUpdateGIM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim gim As New UpdateGoodsImport
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            gim.dbLocation = DBLocation
            gim.dxTransaction = dx
            gim.PostingUID = PostingUID

            gim.ProcessTransaction()
            Dim asterisk = " "
            If Mid(gim.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return gim.Status
                Else
                    Delay()
                    gim.ProcessTransaction()
                    If Mid(gim.Status, 1, 1) = "!" Then Return gim.Status
                    asterisk = "*"
                End If
            End If
            If Mid(gim.Status, 1, 1) = "!" Then Return gim.Status.ToString
            Dim suuid = RSet(Str(gim.PostingUID), 10)
            ' The default "GIM000" is six characters, so LSet pads it with five spaces to fill the
            ' 11-character id field.
            If IsNothing(gim.TransactionID) Then gim.TransactionID = "GIM000"
            Dim ssuid = LSet(gim.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "GIM " + suuid + " " + ssuid + gim.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return gim.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Discount posting through UpdateDiscount. Type code "DIS " and default id "DIS000" fill the
    ''' same log fields as the other types.
    ''' </summary>
    Private Function dxUpdateDIS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim dis As New UpdateDiscount
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            dis.dbLocation = DBLocation
            dis.dxTransaction = dx
            dis.PostingUID = PostingUID
            dis.ProcessTransaction()
            Dim asterisk = " "
            If Mid(dis.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return dis.Status
                Else
                    Delay()
                    dis.ProcessTransaction()
                    If Mid(dis.Status, 1, 1) = "!" Then Return dis.Status
                    asterisk = "*"
                End If
            End If
            If Mid(dis.Status, 1, 1) = "!" Then Return dis.Status.ToString
            Dim suuid = RSet(Str(dis.PostingUID), 10)
            If IsNothing(dis.TransactionID) Then dis.TransactionID = "DIS000"
            Dim ssuid = LSet(dis.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "DIS " + suuid + " " + ssuid + dis.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return dis.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Cash-out posting through UpdateCashOut, logged under type code "CRO" with default id
    ''' "CRO000".
    ''' </summary>
    Private Function dxUpdateCashOut(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim cro As New UpdateCashOut
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            cro.dbLocation = DBLocation
            cro.dxTransaction = dx
            cro.PostingUID = PostingUID
            cro.ProcessTransaction()
            Dim asterisk = " "
            If Mid(cro.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return cro.Status
                Else
                    Delay()
                    cro.ProcessTransaction()
                    If Mid(cro.Status, 1, 1) = "!" Then Return cro.Status
                    asterisk = "*"
                End If
            End If
            If Mid(cro.Status, 1, 1) = "!" Then Return cro.Status
            Dim suuid = RSet(Str(cro.PostingUID), 10)
            If IsNothing(cro.TransactionID) Then cro.TransactionID = "CRO000"
            Dim ssuid = LSet(cro.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "CRO " + suuid + " " + ssuid + cro.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return cro.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' This is the first of three methods built on UpdateGL. They differ only in the
    ''' transactionType set on the processor and in the matching log code and default id.
    ''' </summary>
    Private Function dxUpdateGLPayments(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim glp As New UpdateGL
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            glp.dbLocation = DBLocation
            glp.dxTransaction = dx
            glp.PostingUID = PostingUID
            ' transactionType is set before ProcessTransaction, so both the first run and any
            ' retry process with this type.
            glp.transactionType = "GLP"
            glp.ProcessTransaction()
            Dim asterisk = " "
            If Mid(glp.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return glp.Status
                Else
                    Delay()
                    glp.ProcessTransaction()
                    If Mid(glp.Status, 1, 1) = "!" Then Return glp.Status
                    asterisk = "*"
                End If
            End If
            If Mid(glp.Status, 1, 1) = "!" Then Return glp.Status
            Dim suuid = RSet(Str(glp.PostingUID), 10)
            If IsNothing(glp.TransactionID) Then glp.TransactionID = "GLP000"
            Dim ssuid = LSet(glp.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "GLP " + suuid + " " + ssuid + glp.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return glp.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Journal variant of the UpdateGL flow, with transactionType, log code and default id based on
    ''' "GLJ".
    ''' </summary>
    Private Function dxUpdateGLJournals(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim glj As New UpdateGL
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            glj.dbLocation = DBLocation
            glj.dxTransaction = dx
            glj.PostingUID = PostingUID
            glj.transactionType = "GLJ"
            glj.ProcessTransaction()
            Dim asterisk = " "
            If Mid(glj.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return glj.Status
                Else
                    Delay()
                    glj.ProcessTransaction()
                    If Mid(glj.Status, 1, 1) = "!" Then Return glj.Status
                    asterisk = "*"
                End If
            End If
            If Mid(glj.Status, 1, 1) = "!" Then Return glj.Status
            Dim suuid = RSet(Str(glj.PostingUID), 10)
            If IsNothing(glj.TransactionID) Then glj.TransactionID = "GLJ000"
            Dim ssuid = LSet(glj.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "GLJ " + suuid + " " + ssuid + glj.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return glj.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Receipt variant of the UpdateGL flow, with transactionType, log code and default id based on
    ''' "GLR".
    ''' </summary>
    Private Function dxUpdateGLReceipts(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim glr As New UpdateGL
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."
            glr.dbLocation = DBLocation
            glr.dxTransaction = dx
            glr.PostingUID = PostingUID
            glr.transactionType = "GLR"
            glr.ProcessTransaction()
            Dim asterisk = " "
            If Mid(glr.Status, 1, 1) = "!" Then
                If PBS.isMYSQL Or PBS.isSQLServer Then
                    Return glr.Status
                Else
                    Delay()
                    glr.ProcessTransaction()
                    If Mid(glr.Status, 1, 1) = "!" Then Return glr.Status
                    asterisk = "*"
                End If
            End If
            If Mid(glr.Status, 1, 1) = "!" Then Return glr.Status
            Dim suuid = RSet(Str(glr.PostingUID), 10)
            If IsNothing(glr.TransactionID) Then glr.TransactionID = "GLR000"
            Dim ssuid = LSet(glr.TransactionID, 11)
            Dim postString = Now.ToString("dd/MM/yyyy HH:mm") + asterisk + "GLR " + suuid + " " + ssuid + glr.dxTransaction.Replace(vbCr, "").Replace(vbLf, "")
            updatePBSPostLog(DBLocation, postString)
            Return glr.TransactionID
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Appends one line to PBSPost.LOG. The path is built from the application's base directory
    ''' alone, whatever DBLocation holds. Every dx method calls this after a successful posting.
    ''' </summary>
    Private Function updatePBSPostLog(ByVal DBLocation As String, ByVal dxData As String) As Boolean
        Dim spinCounter As Integer
        ' The loop makes up to 20 attempts with a 50 ms sleep after each failed one, which is
        ' about one second of waiting at most.
        While spinCounter < 20
            spinCounter += 1
            Try
                ' FileMode.Append creates the file if it is missing and starts writing at its end.
                ' FileShare.Read lets other readers keep the file open, but if another writer
                ' holds it, this open throws, and the loop catches that and retries.
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory() & "PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As StreamWriter = New StreamWriter(fs)
                    sw.WriteLine(dxData)
                    sw.Flush()
                    sw.Close()
                    ' Leaving the loop from inside Using still disposes the stream. This exit is
                    ' reached only after the line has been written and flushed.
                    Exit While
                End Using
            Catch ex As Exception
                ' Any exception, not only a locked file, leads to a pause and another attempt
                ' until the 20 attempts are used.
                Threading.Thread.Sleep(50)
            End Try
        End While
        ' The result is True after the loop in every case, including when all 20 attempts failed.
        Return True
    End Function

    ''' <summary>
    ''' Uses the same append-and-retry logic as updatePBSPostLog, except that the caller supplies
    ''' the full path of the log file.
    ''' </summary>
    Private Function updatePBSPerfLog(ByVal logFile As String, ByVal dxData As String) As Boolean
        Dim spinCounter As Integer
        While spinCounter < 20
            spinCounter += 1
            Try
                ' The path is used exactly as given, so a relative logFile resolves against the
                ' process's current directory rather than the application's base directory.
                Using fs As New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As StreamWriter = New StreamWriter(fs)
                    sw.WriteLine(dxData)
                    sw.Flush()
                    sw.Close()
                    Exit While
                End Using
            Catch ex As Exception
                Threading.Thread.Sleep(50)
            End Try
        End While
        Return True
    End Function

#End Region


End Class
