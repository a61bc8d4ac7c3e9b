Option Compare Text

Partial Module NetObj

    ''' <summary>
    ''' Checks whether the GL lines of the last daysBack days were exported already: the code's
    ''' "Accounts imported already" message when some were and bypass is off, else "Success".
    ''' </summary>
    Function AccountsManualJournalCheck(ByVal dbLocation As String, ByVal db As String, ByVal exportTo As String, ByVal filter As String, ByVal daysBack As Integer, ByVal mode As Integer, ByVal uidRange() As Integer, ByVal bypass As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal s1 As String, ByVal extra() As String, ByVal remoteServerIP As String, ByVal ownerLock As Boolean, ByVal key As String) As String
        Dim ds As DataSet = GetPBSDataDS("select count(*) as n from [gltrn] where exported = true and date >= date() - " & CInt(daysBack), dbLocation, db, 0, True, remoteServerIP, "", ownerLock, key)
        If ds.DataSetName.StartsWith("!") Then Return ds.DataSetName
        If Not bypass AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 AndAlso Val(ds.Tables(0).Rows(0)(0) & "") > 0 Then
            Return "Accounts imported already,Please enable Bypass flag for Re-Exporting"
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' The UID range "from|to" of the GL lines to export (all when bypass is on, else those not
    ''' exported yet); a registering call (itemNo &gt; 0 or a batch name other than the target)
    ''' marks them exported.
    ''' </summary>
    Function AccountsManualJournalExport(ByVal dbLocation As String, ByVal db As String, ByVal typed As Boolean, ByVal uidRange() As Integer, ByVal extra() As String, ByVal mode As Integer, ByVal range2() As Integer, ByVal bypass As Boolean, ByVal itemNo As Integer, ByVal batchDesc As String, ByVal stockTable As String, ByVal s1 As String, ByVal remoteServerIP As String, ByVal ownerLock As Boolean, ByVal key As String) As String
        Dim whr As String = If(bypass, "", " where exported = false")
        Dim ds As DataSet = GetPBSDataDS("select min(uid) as f, max(uid) as t from [gltrn]" & whr, dbLocation, db, 0, True, remoteServerIP, "", ownerLock, key)
        If ds.DataSetName.StartsWith("!") Then Return ds.DataSetName
        If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return "0|0"
        Dim rng As String = Val(ds.Tables(0).Rows(0)("f") & "") & "|" & Val(ds.Tables(0).Rows(0)("t") & "")
        If batchDesc <> "Xero" Then
            Dim r As String = UpdateSQL("update [gltrn] set exported = true" & whr, dbLocation, db, remoteServerIP, ownerLock, key)
            If r.StartsWith("!") Then Return r
        End If
        Return rng
    End Function
End Module
