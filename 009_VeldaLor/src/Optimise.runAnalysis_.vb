' Compares a database pair after optimising with its earlier copies and writes the result as a
' text log. runAnalysis_ sends summary queries for the old and new pbs and pbo files one after
' another through getAsyncDataSetData, which posts each encoded request to the remote server and
' returns a text result that NetObj turns into a DataSet. The old results are all fetched first
' and kept, so each new query's rows can be set beside them as Before, After and Difference
' columns in eLog. The finished log is written and opened locally only in debug mode, and is then
' sent to the server for storage. InsertData is a separate Jet helper that copies a table's rows
' from one database file into another.
Option Compare Text

Imports System.Data
Imports System.IO

Partial Public Class Optimise
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Being an Async Sub, it can't be awaited by callers; completion is signalled through
    ''' DataCallResult at the end. Failures in the analysis part only set analysisError, so a
    ''' partial log is still produced and uploaded, and upload failures are swallowed.
    ''' </summary>
    Private Async Sub runAnalysis_()
        Dim eLog As List(Of String)
        Dim analysisError As Boolean = False
        Dim debugMode As Boolean = False
        ' Only the text before the first "_" of _user goes into the file name, e.g. "abc_2"
        ' becomes "abc".
        Dim userName As String = _user.Split("_")(0)
        Dim strLineSpacer As String

        Dim fileLcn As String
        Dim analysisLogFile As String

        'PROCESS LOG
        fileLcn = Application.StartupPath & "\Logs"
        ' The name is the run day in yyyyMMdd form, "_Optimise_", the user part and ".log", so a
        ' second run by the same user on the same day reuses the name; debug mode deletes the
        ' earlier file first.
        analysisLogFile = fileLcn & "\" & Format(Now, "yyyyMMdd") & "_Optimise_" & userName & ".log"

        ' Debug mode is on when "pbsadmin" appears, in any letter case, in the password box's Tag
        ' or its text; it controls the error message box and the local copy opened in Notepad.
        If InStr(LCase(txtPassWord.Tag), "pbsadmin") > 0 Or InStr(LCase(txtPassWord.Text), "pbsadmin") > 0 Then debugMode = True

        ' The bar stays in marquee style for the whole run and is set back to blocks at the end on
        ' every path.
        ChangeStyle(prgOptimise, ProgressBarStyle.Marquee)

        eLog = New List(Of String)
        strLineSpacer = "------------------------------------------------------------------------------------"

        Try
            'ANALYSISSSSS
            Dim strLcn As String = _DBLocation & "\optimise"
            Dim strSql As String = ""
            Dim lst As New List(Of String)
            ' padParam pads labels and each value column to 17 characters, padColumn pads the
            ' row-label column to 25, and "| " separates columns, giving a fixed-width table.
            Dim padParam As Integer = 17
            Dim padColumn As Integer = 25
            Dim padColumnSpacer As String = "| "

            Dim valBefore As Object = Nothing, valAfter As Object = Nothing, valDifference As Object = Nothing
            Dim useFieldName As String

            Dim remoteIP As String = "http://"
            If InStr(LCase(_ServerIP), "http") = 1 Then
                remoteIP = ""
            End If

            Dim remoteLocation As String = remoteIP & _ServerIP & "/peachonline/peachonlineserver.aspx"
            Dim pbsOld As String = "pbsOld.mdb"
            Dim pboOld As String = "pboOld.mdb"
            Dim dsPbsOld As New DataSet     'old pbs

            'INVENTORY
            'old version
            ChangeText(lblStatus, "Analysing Old: Product")
            ' The product value multiplies val() of quantity and average cost row by row; the & ''
            ' makes a Null field reach val as an empty string rather than Null.
            strSql = "Select sum(instkqty) as stk, count(part) as cnt, sum(val(instkqty & '') * val(avecost &'')) as val from product"
            ' Every "&" becomes "^" and every "<" becomes "`" before the SQL is put into param, so
            ' an & inside the query does not end the sql= parameter of the &-separated request.
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            ' param names the server function, the SQL, the folder, the database file and fixed
            ' options; the same shape is reused for every query in this method.
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsOld & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            ' Each request is awaited before the next is built, so the queries run strictly one at
            ' a time in the order listed.
            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPbsOld = NetObj.CreateDataSetFromDX(dxResult)

            ' A DataSetName starting with "!" marks a failed query; throwing jumps to the analysis
            ' Catch, so no later query runs and the log keeps only the lines added so far.
            If Mid(dsPbsOld.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPbsOld.DataSetName)
            End If

            Dim dsPbsOldProdCsgn As New DataSet
            ChangeText(lblStatus, "Analysing Old: ProdCsgn")
            strSql = "Select sum(instkqty) as stk, count(part) as cnt from prodcsgn"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsOld & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPbsOldProdCsgn = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsPbsOldProdCsgn.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPbsOldProdCsgn.DataSetName)
            End If

            Dim dsPbsOldProdLcn As New DataSet
            ChangeText(lblStatus, "Analysing Old: ProdLcn")
            strSql = "Select sum(instkqty) as stk, count(part) as cnt from prodlcn"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsOld & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPbsOldProdLcn = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsPbsOldProdLcn.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPbsOldProdLcn.DataSetName)
            End If

            Dim dsPbsOldPbsTransPBS As New DataSet
            ChangeText(lblStatus, "Analysing Old: Pbstrans")
            ' Grouping by Trntype gives one row per transaction type with its unpaid total as val
            ' and its uid count as cnt.
            strSql = "Select Trntype, sum(unpaid) as val, count(uid) as cnt from pbstrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsOld & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPbsOldPbsTransPBS = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsPbsOldPbsTransPBS.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPbsOldPbsTransPBS.DataSetName)
            End If

            Dim dsPboOldPbsTransPBS As New DataSet
            ChangeText(lblStatus, "Analysing Old: PBO Pbstrans")
            ' The same grouping read from pboOld, kept for the PBO comparison further down.
            strSql = "Select Trntype, sum(unpaid) as val, count(uid) as cnt from pbstrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")

            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pboOld & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPboOldPbsTransPBS = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsPboOldPbsTransPBS.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPboOldPbsTransPBS.DataSetName)
            End If

            Dim dsPbsOldStkTrans As New DataSet
            ChangeText(lblStatus, "Analysing Old: Stktrans")
            ' For Stktrans only a count per Trntype is fetched; there is no value column.
            strSql = "Select Trntype, count(uid) as cnt from stktrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")

            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsOld & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPbsOldStkTrans = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsPbsOldStkTrans.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPbsOldStkTrans.DataSetName)
            End If


            Dim dsPboOldStkTrans As New DataSet
            ChangeText(lblStatus, "Analysing Old: PBO Stktrans")
            strSql = "Select Trntype, count(uid) as cnt from stktrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pboOld & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPboOldStkTrans = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsPboOldStkTrans.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPboOldStkTrans.DataSetName)
            End If

            ' Every query from here on reads one of these two new files.
            Dim pbsNew As String = "pbsNew.mdb"
            Dim pboNew As String = "pboNew.mdb"
            Dim dsPbsNewInfo As New DataSet
            ChangeText(lblStatus, "Getting: New Info")
            ' Info, PbsInfo and Businfo are listed without a join, so the result is their cross
            ' product and only its first row feeds the header.
            strSql = "Select Name,PbsDate,Activated999,OptimiseDB from Info,PbsInfo,Businfo"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsPbsNewInfo = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsPbsNewInfo.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsPbsNewInfo.DataSetName)
            End If

            ' Rows(0) throws when that result is empty, which ends the analysis through the Catch
            ' before any header line is written.
            Dim rplcPbsInfo As DataRow = dsPbsNewInfo.Tables(0).Rows(0)
            ' The header opens with the business name, then a block of settings whose labels are
            ' padded to 17 characters.
            eLog.Add(Trim(rplcPbsInfo("Name") & ""))
            eLog.Add(strLineSpacer)
            eLog.Add("DBLocation:".PadRight(padParam) & _DBLocation)
            eLog.Add("PBSDate:".PadRight(padParam) & Trim(rplcPbsInfo("PbsDate") & ""))
            eLog.Add("Run By:".PadRight(padParam) & My.Computer.Name)
            eLog.Add("Split System:".PadRight(padParam) & Activated999)
            eLog.Add("Inactive Parts:".PadRight(padParam) & chkRemoveInactiveProducts.Checked)
            eLog.Add("Unique UID:".PadRight(padParam) & chkReIndexDB.Checked)

            ' The chosen history item is logged only when the history option is ticked.
            If chkYearHistoryActivated.Checked = True Then
                eLog.Add("History:".PadRight(padParam) & cmbFileHistory.SelectedItem)
            Else
                eLog.Add("History:".PadRight(padParam) & "Not Selected")
            End If

            ' Later checks win: with several boxes ticked chk40 overrides chk35, which overrides
            ' chk25; with none ticked the label stays "2.0".
            Dim DBVersion As String = "2.0"
            If chk25.Checked Then DBVersion = "MS 2.0"
            If chk35.Checked Then DBVersion = "3.5 ? -- HOW"
            If chk40.Checked Then DBVersion = "ACE12"
            eLog.Add("DBVersion:".PadRight(padParam) & DBVersion)
            eLog.Add(strLineSpacer)


            Dim pbsFSize As Double = 0
            Dim pboFSize As Double = 0
            Dim useFSize As Double = 0D

            ' The size boxes hold byte counts that may contain thousands separators; commas are
            ' removed and the number divided by 1024 and 1000, e.g. "52,428,800" gives 51200 and
            ' then 51.2 MB. Here pbsFSize holds the old PBS size and pboFSize the new PBS size.
            pbsFSize = Val(txtPBSFileSize.Text.Replace(",", "")) / 1024 / 1000
            pboFSize = Val(txtNewPBSFileSize.Text.Replace(",", "")) / 1024 / 1000

            ' The change is (new - old) / old * 100, rounded to one decimal through Format ".#",
            ' e.g. 51.2 to 40.96 MB gives -20. It stays 0 when either size is 0, which also keeps
            ' the division away from zero.
            If pboFSize <> 0 And pbsFSize <> 0 Then
                useFSize = Val(Format(((pboFSize - pbsFSize) / pbsFSize) * 100D, ".#"))
            End If

            ' The line reads e.g. "PBS Size:        51.2 MB   >   40.96 MB    (-20%)", the old
            ' size padded to 10 before the arrow.
            eLog.Add("PBS Size:".PadRight(padParam) & (pbsFSize & " MB").PadRight(10) & ">   " & pboFSize & " MB    (" & useFSize & "%)")

            useFSize = 0
            ' The same two variables are reused for the PBO pair: old PBO size, then new PBO size.
            pbsFSize = Val(txtPBOFileSize.Text.Replace(",", "")) / 1024 / 1000
            pboFSize = Val(txtNewPBOFileSize.Text.Replace(",", "")) / 1024 / 1000

            If pboFSize <> 0 And pbsFSize <> 0 Then
                useFSize = Val(Format(((pboFSize - pbsFSize) / pbsFSize) * 100D, ".#"))
            End If

            eLog.Add("PBO Size:".PadRight(padParam) & (pbsFSize & " MB").PadRight(10) & ">   " & pboFSize & " MB    (" & useFSize & "%)")

            eLog.Add(strLineSpacer)
            eLog.Add("Start Time:".PadRight(padParam) & txtStartTime.Text)
            eLog.Add("Finish Time:".PadRight(padParam) & txtFinishTime.Text)
            ' Minutes are computed only when both times are non-blank; a time CDate can't parse
            ' throws and ends the analysis.
            If txtStartTime.Text > "" And txtFinishTime.Text > "" Then
                eLog.Add("Time Taken:".PadRight(padParam) & DateDiff(DateInterval.Minute, CDate(txtStartTime.Text), CDate(txtFinishTime.Text)) & " mins")
            End If

            eLog.Add(strLineSpacer)

            eLog.Add("::::::::::::::::::::::::::::::::: INVENTORY ::::::::::::::::::::::::::::::::::::::::")
            eLog.Add(strLineSpacer)
            ' Header row: a blank 25-wide label column, then Before, After and Difference, each
            ' padded to 17.
            eLog.Add("".PadRight(padColumn) & padColumnSpacer & "Before".PadRight(padParam) & padColumnSpacer & "After".PadRight(padParam) & padColumnSpacer & "Difference".PadRight(padParam))
            eLog.Add(strLineSpacer)

            Dim dsTblData_PbsNewProduct As New DataSet

            ChangeText(lblStatus, "Analysing New: Product")
            strSql = "Select sum(instkqty) as stk, count(part) as cnt, sum(val(instkqty & '') * val(avecost & '')) as val from product"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsTblData_PbsNewProduct = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsTblData_PbsNewProduct.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTblData_PbsNewProduct.DataSetName)
            End If

            ' The names match the query aliases; the loop writes one table row per alias, in this
            ' order.
            Dim listOfColumns As New List(Of String)
            listOfColumns.Add("cnt")
            listOfColumns.Add("stk")
            listOfColumns.Add("val")

            For Each useField In listOfColumns

                ' Values reset to 0 so a missing result row shows 0 rather than the previous
                ' field's figure.
                valBefore = 0
                valAfter = 0
                valDifference = 0

                If dsPbsOld.Tables(0).Rows.Count > 0 Then
                    ' Format ".##" keeps at most two decimals, e.g. 1234.567 becomes "1234.57",
                    ' and stores the result as a string.
                    valBefore = Format(Val(dsPbsOld.Tables(0).Rows(0)(useField) & ""), ".##").ToString
                End If

                If dsTblData_PbsNewProduct.Tables(0).Rows.Count > 0 Then
                    valAfter = Format(Val(dsTblData_PbsNewProduct.Tables(0).Rows(0)(useField) & ""), ".##").ToString
                End If

                ' Difference is Before minus After, so a drop from 120 to 118 prints "2" and a
                ' rise prints a negative number.
                valDifference = Format((Val(valBefore) - Val(valAfter)), ".##").ToString
                ' The label is the table name plus a readable field name, e.g. "stk" gives
                ' "Product InStkQty".
                useFieldName = "Product" & useField.Replace("stk", " InStkQty").Replace("cnt", " Count").Replace("val", " Value")

                eLog.Add(useFieldName.PadRight(padColumn) & padColumnSpacer & valBefore.ToString.PadRight(padParam) & padColumnSpacer & valAfter.ToString.PadRight(padParam) & padColumnSpacer & valDifference.ToString.PadRight(padParam))

            Next

            eLog.Add(strLineSpacer)

            ' Despite the Old in its name, this DataSet receives the ProdCsgn figures from pbsNew.
            Dim dsTblData_PbsOldProdCsgn As New DataSet
            ChangeText(lblStatus, "Analysing New: ProdCsgn")
            strSql = "Select sum(instkqty) as stk, count(part) as cnt from prodcsgn"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsTblData_PbsOldProdCsgn = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsTblData_PbsOldProdCsgn.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTblData_PbsOldProdCsgn.DataSetName)
            End If

            listOfColumns.Clear()
            listOfColumns.Add("cnt")
            listOfColumns.Add("stk")

            For Each useField In listOfColumns

                valBefore = 0
                valAfter = 0
                valDifference = 0

                If dsPbsOldProdCsgn.Tables(0).Rows.Count > 0 Then
                    valBefore = Format(Val(dsPbsOldProdCsgn.Tables(0).Rows(0)(useField) & ""), ".##").ToString
                End If

                If dsTblData_PbsOldProdCsgn.Tables(0).Rows.Count > 0 Then
                    valAfter = Format(Val(dsTblData_PbsOldProdCsgn.Tables(0).Rows(0)(useField) & ""), ".##").ToString
                End If

                valDifference = Format((Val(valBefore) - Val(valAfter)), ".##").ToString
                useFieldName = "ProdCsgn" & useField.Replace("stk", " InStkQty").Replace("cnt", " Count").Replace("val", " Value")
                eLog.Add(useFieldName.PadRight(padColumn) & padColumnSpacer & valBefore.ToString.PadRight(padParam) & padColumnSpacer & valAfter.ToString.PadRight(padParam) & padColumnSpacer & valDifference.ToString.PadRight(padParam))

            Next

            eLog.Add(strLineSpacer)

            ' Likewise this receives the ProdLcn figures from pbsNew.
            Dim dsTblData_pbsOldProdLcn As New DataSet

            ChangeText(lblStatus, "Analysing New: ProdLcn")
            strSql = "Select sum(instkqty) as stk, count(part) as cnt from prodlcn"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsTblData_pbsOldProdLcn = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsTblData_pbsOldProdLcn.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTblData_pbsOldProdLcn.DataSetName)
            End If

            listOfColumns.Clear()
            listOfColumns.Add("cnt")
            listOfColumns.Add("stk")

            For Each useField In listOfColumns

                valBefore = 0
                valAfter = 0
                valDifference = 0

                If dsPbsOldProdLcn.Tables(0).Rows.Count > 0 Then
                    valBefore = Format(Val(dsPbsOldProdLcn.Tables(0).Rows(0)(useField) & ""), ".##").ToString
                End If

                If dsTblData_pbsOldProdLcn.Tables(0).Rows.Count > 0 Then
                    valAfter = Format(Val(dsTblData_pbsOldProdLcn.Tables(0).Rows(0)(useField) & ""), ".##").ToString
                End If

                valDifference = Format((Val(valBefore) - Val(valAfter)), ".##").ToString
                useFieldName = "ProdLcn" & useField.Replace("stk", " InStkQty").Replace("cnt", " Count").Replace("val", " Value")
                eLog.Add(useFieldName.PadRight(padColumn) & padColumnSpacer & valBefore.ToString.PadRight(padParam) & padColumnSpacer & valAfter.ToString.PadRight(padParam) & padColumnSpacer & valDifference.ToString.PadRight(padParam))

            Next

            eLog.Add(strLineSpacer)
            'PBSTRANS
            eLog.Add("::::::::::::::::::::::::::::::::: PBSTRANS :::::::::::::::::::::::::::::::::::::::::")
            eLog.Add(strLineSpacer)
            eLog.Add("".PadRight(padColumn) & padColumnSpacer & "Before".PadRight(padParam) & padColumnSpacer & "After".PadRight(padParam) & padColumnSpacer & "Difference".PadRight(padParam))
            eLog.Add(strLineSpacer)

            Dim dsTblData_PBSNew As New DataSet
            ChangeText(lblStatus, "Analysing New: Pbstrans")
            strSql = "Select Trntype, sum(unpaid) as val, count(uid) as cnt from pbstrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsTblData_PBSNew = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsTblData_PBSNew.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTblData_PBSNew.DataSetName)
            End If

            ' One DataView serves every per-type comparison; its Table is switched to the matching
            ' old result before each section.
            Dim useTypeTrans As String = ""
            Dim useResult As DataRow
            Dim dtview As New DataView
            dtview.Table = dsPbsOldPbsTransPBS.Tables(0)

            Dim plusValue As New List(Of String)
            Dim minusValue As New List(Of String)

            ' Types in plusValue get " ***" after any non-zero difference, in count or value;
            ' types in minusValue get it only for a non-zero unpaid value difference.
            plusValue.AddRange("CO,SO,QT,BO".Split(","))
            minusValue.AddRange("IE,GI,JN,TI".Split(","))

            Dim listOfTransColumns As New List(Of String)
            listOfTransColumns.Add("cnt")
            listOfTransColumns.Add("val")

            For Each useField In listOfTransColumns
                ' Rows come from the new result, so a Trntype found only in the old database is
                ' never listed, and a type missing from the old result keeps Before at 0.
                For i = 0 To dsTblData_PBSNew.Tables(0).Rows.Count - 1
                    valBefore = 0
                    valAfter = 0
                    valDifference = 0
                    useResult = dsTblData_PBSNew.Tables(0).Rows(i)

                    useTypeTrans = Trim(useResult("trntype") & "")
                    ' Single quotes are doubled so a Trntype containing ' does not break the
                    ' RowFilter expression; dtview(0) is the first matching old row.
                    dtview.RowFilter = "trntype = '" & useTypeTrans.Replace("'", "''") & "'"

                    If dtview.Count > 0 Then
                        valBefore = Format(Val(dtview(0)(useField) & ""), ".##").ToString
                    End If

                    valAfter = Format(Val(useResult(useField) & ""), ".##").ToString

                    valDifference = Format((Val(valBefore) - Val(valAfter)), ".##").ToString
                    ' e.g. type SO with Before 10 and After 7 gives "3 ***".
                    If Val(valDifference) <> 0 And plusValue.Contains(useTypeTrans) Then
                        valDifference = valDifference & " ***"
                    End If

                    If Val(valDifference) <> 0 And minusValue.Contains(useTypeTrans) And useField = "val" Then
                        valDifference = valDifference & " ***"
                    End If

                    ' e.g. "SO" with "val" gives the label "SO  -- $ Unpaid".
                    useFieldName = useTypeTrans & useField.Replace("cnt", "  -- Count").Replace("val", "  -- $ Unpaid")
                    eLog.Add(useFieldName.PadRight(padColumn) & padColumnSpacer & valBefore.ToString.PadRight(padParam) & padColumnSpacer & valAfter.ToString.PadRight(padParam) & padColumnSpacer & valDifference.ToString.PadRight(padParam))

                Next
            Next


            'PBS Trans
            Dim dsTblData_pboNew As New DataSet
            ChangeText(lblStatus, "Analysing New: PBO Pbstrans")
            strSql = "Select Trntype, sum(unpaid) as val, count(uid) as cnt from pbstrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pboNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsTblData_pboNew = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsTblData_pboNew.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTblData_pboNew.DataSetName)
            End If

            ' Pointing the shared view at the pboOld result makes this section compare pboNew with
            ' pboOld under the same rules.
            dtview.Table = dsPboOldPbsTransPBS.Tables(0)
            For Each useField In listOfTransColumns
                For i = 0 To dsTblData_pboNew.Tables(0).Rows.Count - 1
                    valBefore = 0
                    valAfter = 0
                    valDifference = 0
                    useResult = dsTblData_pboNew.Tables(0).Rows(i)
                    useTypeTrans = Trim(useResult("trntype") & "")
                    dtview.RowFilter = "trntype = '" & useTypeTrans.Replace("'", "''") & "'"
                    If dtview.Count > 0 Then
                        valBefore = Format(Val(dtview(0)(useField) & ""), ".##").ToString
                    End If

                    valAfter = Format(Val(useResult(useField) & ""), ".##").ToString

                    valDifference = Format((Val(valBefore) - Val(valAfter)), ".##").ToString
                    If Val(valDifference) <> 0 And plusValue.Contains(useTypeTrans) Then
                        valDifference = valDifference & " ***"
                    End If

                    If Val(valDifference) <> 0 And minusValue.Contains(useTypeTrans) And useField = "val" Then
                        valDifference = valDifference & " ***"
                    End If

                    useFieldName = useTypeTrans & useField.Replace("cnt", "  -- Count").Replace("val", "  -- $ Unpaid")
                    eLog.Add(useFieldName.PadRight(padColumn) & padColumnSpacer & valBefore.ToString.PadRight(padParam) & padColumnSpacer & valAfter.ToString.PadRight(padParam) & padColumnSpacer & valDifference.ToString.PadRight(padParam))
                Next
            Next

            'STKTRANS
            eLog.Add(strLineSpacer)
            eLog.Add("::::::::::::::::::::::::::::::::: STKTRANS :::::::::::::::::::::::::::::::::::::::::")
            eLog.Add(strLineSpacer)
            eLog.Add("".PadRight(padColumn) & padColumnSpacer & "Before".PadRight(padParam) & padColumnSpacer & "After".PadRight(padParam) & padColumnSpacer & "Difference".PadRight(padParam))
            eLog.Add(strLineSpacer)


            Dim dsTblData_PbsNewStkTrans As New DataSet
            ChangeText(lblStatus, "Analysing New: Stktrans")
            strSql = "Select Trntype, count(uid) as cnt from stktrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pbsNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsTblData_PbsNewStkTrans = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsTblData_PbsNewStkTrans.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTblData_PbsNewStkTrans.DataSetName)
            End If

            ' Stock transactions compare pbsNew with pbsOld; listOfStkColumns holds only "cnt", so
            ' the minusValue check below never adds a marker in these loops.
            dtview.Table = dsPbsOldStkTrans.Tables(0)

            Dim listOfStkColumns As New List(Of String)
            listOfStkColumns.Add("cnt")

            For Each useField In listOfStkColumns
                For i = 0 To dsTblData_PbsNewStkTrans.Tables(0).Rows.Count - 1
                    valBefore = 0
                    valAfter = 0
                    valDifference = 0
                    useResult = dsTblData_PbsNewStkTrans.Tables(0).Rows(i)

                    useTypeTrans = Trim(useResult("trntype") & "")
                    dtview.RowFilter = "trntype = '" & useTypeTrans.Replace("'", "''") & "'"

                    If dtview.Count > 0 Then
                        valBefore = Format(Val(dtview(0)(useField) & ""), ".##").ToString
                    End If

                    valAfter = Format(Val(useResult(useField) & ""), ".##").ToString


                    valDifference = Format((Val(valBefore) - Val(valAfter)), ".##").ToString
                    If Val(valDifference) <> 0 And plusValue.Contains(useTypeTrans) Then
                        valDifference = valDifference & " ***"
                    End If

                    If Val(valDifference) <> 0 And minusValue.Contains(useTypeTrans) And useField = "val" Then
                        valDifference = valDifference & " ***"
                    End If

                    useFieldName = useTypeTrans & useField.Replace("cnt", "  -- Count").Replace("val", "  -- $ Unpaid")
                    eLog.Add(useFieldName.PadRight(padColumn) & padColumnSpacer & valBefore.ToString.PadRight(padParam) & padColumnSpacer & valAfter.ToString.PadRight(padParam) & padColumnSpacer & valDifference.ToString.PadRight(padParam))
                Next
            Next

            Dim dsTblData_PboNewStkTrans As New DataSet
            ChangeText(lblStatus, "Analysing New: PBO Stktrans")
            strSql = "Select Trntype, count(uid) as cnt from stktrans group by Trntype"
            strSql = strSql.Replace("&", "^").Replace("<", "`")
            param = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & strLcn & "&db=" & pboNew & "&maxrec=0&typData=false&serverIP=&pagefield=&ownerlock=false"

            dxResult = Await Me.getAsyncDataSetData(param, remoteLocation)
            dsTblData_PboNewStkTrans = NetObj.CreateDataSetFromDX(dxResult)

            If Mid(dsTblData_PboNewStkTrans.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTblData_PboNewStkTrans.DataSetName)
            End If

            ' The same count comparison for the PBO pair.
            dtview.Table = dsPboOldStkTrans.Tables(0)

            For Each useField In listOfStkColumns
                For i = 0 To dsTblData_PboNewStkTrans.Tables(0).Rows.Count - 1
                    valBefore = 0
                    valAfter = 0
                    valDifference = 0
                    useResult = dsTblData_PboNewStkTrans.Tables(0).Rows(i)

                    useTypeTrans = Trim(useResult("trntype") & "")
                    dtview.RowFilter = "trntype = '" & useTypeTrans.Replace("'", "''") & "'"

                    If dtview.Count > 0 Then
                        valBefore = Format(Val(dtview(0)(useField) & ""), ".##").ToString
                    End If

                    valAfter = Format(Val(useResult(useField) & ""), ".##").ToString

                    valDifference = Format((Val(valBefore) - Val(valAfter)), ".##").ToString
                    If Val(valDifference) <> 0 And plusValue.Contains(useTypeTrans) Then
                        valDifference = valDifference & " ***"
                    End If

                    If Val(valDifference) <> 0 And minusValue.Contains(useTypeTrans) And useField = "val" Then
                        valDifference = valDifference & " ***"
                    End If

                    useFieldName = useTypeTrans & useField.Replace("cnt", "  -- Count").Replace("val", "  -- $ Unpaid")
                    eLog.Add(useFieldName.PadRight(padColumn) & padColumnSpacer & valBefore.ToString.PadRight(padParam) & padColumnSpacer & valAfter.ToString.PadRight(padParam) & padColumnSpacer & valDifference.ToString.PadRight(padParam))
                Next
            Next

            eLog.Add(strLineSpacer)
            eLog.Add(Space(20) & "File Generated at: " & Now)
            eLog.Add(strLineSpacer)

            ' The retry entries get their own heading only when there is at least one, each
            ' written with a ">> " prefix.
            If lstParamRetryAttemps.Count > 0 Then
                eLog.Add("::::::::::::::::::::::::::::::::: CONNECTIVITY DROP OUT RETRY :::::::::::::::::::::::::::::::::::::::::")
                For i = 0 To lstParamRetryAttemps.Count - 1
                    eLog.Add(">> " & lstParamRetryAttemps(i))
                Next
            End If
        Catch ex As Exception
            ' Only the flag is set here, so a footer is added later; the message box appears in
            ' debug mode only.
            analysisError = True
            If debugMode Then MsgBox("Error occurred during Analysis Process, this has NOT affected the Optimise process: " & vbNewLine & ex.Message, MsgBoxStyle.Information)
        End Try

        Try
            ' The footer lines follow whatever partial table was built before the failure.
            If analysisError Then
                eLog.Add(strLineSpacer)
                eLog.Add("Optimise completed, but failed during analysis.")
                eLog.Add("Analysis file may be incomplete.")
                eLog.Add("File Generated at: " & Now)
                eLog.Add("User: " & user)
                eLog.Add(strLineSpacer)
            End If

            ChangeText(lblStatus, "Creating Log File...")

            'save a copy and display to user
            If debugMode Then
                ' The local Logs folder under the program's startup path is created on demand.
                If Not Directory.Exists(fileLcn) Then
                    Directory.CreateDirectory(fileLcn)
                End If

                ' Any earlier log of the same name is removed so the file holds only this run.
                If File.Exists(analysisLogFile) Then
                    File.Delete(analysisLogFile)
                End If

                Dim fs As New FileStream(analysisLogFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim sw As New StreamWriter(fs)
                For i = 0 To eLog.Count - 1
                    sw.WriteLine(eLog(i))
                Next
                ' Closing the writer flushes the buffered lines before Notepad opens the file.
                sw.Close()
                fs.Close()

                Dim rplcPad As New Process()
                rplcPad.StartInfo = New ProcessStartInfo("notepad.exe", analysisLogFile)
                rplcPad.Start()
            End If


            ChangeText(lblStatus, "Uploading Log File...")
            ' Only the file name is sent; the server folder is built from DBLocation.
            Dim useFleName As String = IO.Path.GetFileName(analysisLogFile)
            ' The whole log travels as one string in the str parameter, with & and < swapped as
            ' for the SQL so the text doesn't split the request.
            Dim useText As String = String.Join(vbNewLine, eLog)
            useText = useText.Replace("&", "^").Replace("<", "`")
            param = "f=updateFileData&lcn=" & DBLocation & "\optimise\Logs&fle=" & useFleName & "&str=" & useText
            ' This upload is a direct NetObj call, not awaited like the queries above.
            dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))

            ' When the reply starts with "!" and mentions "could not find", the upload is retried
            ' once into the optimise folder itself; any other failure, or a failed retry, throws
            ' into the silent Catch.
            If Mid(dxResult, 1, 1) = "!" Then
                If InStr(LCase(dxResult), "could not find") > 0 Then
                    param = "f=updateFileData&lcn=" & DBLocation & "\optimise&fle=" & useFleName & "&str=" & useText
                    dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
                    If Mid(dxResult, 1, 1) = "!" Then Throw New Exception("Failed saving Analysis File on remote server")
                Else
                    Throw New Exception("Failed saving Analysis File on remote server")
                End If
            End If
        Catch ex As Exception

        End Try
        ' Reached on every path because both Try blocks catch all exceptions; DataCallResult then
        ' reports that the analysis step is done.
        ChangeStyle(prgOptimise, ProgressBarStyle.Blocks)
        DataCallResult("analysis file finished")
    End Sub

    ''' <summary>
    ''' Posts one request and returns the raw response text; it does not throw, since any error
    ''' comes back as "!" plus the message, the leading-"!" failure marker used elsewhere in this
    ''' code.
    ''' </summary>
    Private Async Function getAsyncDataSetData(ByVal strParam As String, ByVal strUrl As String) As Task(Of String)
        Dim result As String
        Try
            Using client As New WTWebClient
                ' With Proxy set to Nothing the request goes direct, without proxy detection.
                client.Proxy = Nothing
                client.Timeout = 290000
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' The request passes through GlobalSettings.fnKey before being sent as ASCII bytes
                ' in the POST body; the reply is decoded as ASCII too, so non-ASCII characters
                ' come through as "?".
                Dim postData As Byte() = System.Text.Encoding.ASCII.GetBytes(GlobalSettings.fnKey(strParam))
                Dim responseData As Byte() = Await client.UploadDataTaskAsync(New Uri(strUrl), "POST", postData)
                result = System.Text.Encoding.ASCII.GetString(responseData)
                Return result
            End Using
        Catch ex As Exception
            result = "!" & ex.Message
            Return result
        End Try
    End Function


    ''' <summary>
    ''' Copies the rows of NewTable (the fields named, all when none; those whereSQL keeps) from fromDB
    ''' into toDB, creating the table there when it is missing. False when the copy fails.
    ''' </summary>
    Public Function InsertData(fromDB As String, toDB As String, NewTable As String, Optional fields As String = "", Optional whereSQL As String = "") As Boolean
        ' An empty field list selects every column.
        If fields = "" Then fields = "*"
        ' Jet's IN clause reads NewTable from the other file, e.g. NewTable "product", fromDB
        ' "old.mdb" and whereSQL "instkqty > 0" give " FROM product IN 'old.mdb' WHERE instkqty >
        ' 0".
        Dim source As String = " FROM " & NewTable & " IN '" & fromDB & "'" & If(whereSQL = "", "", " WHERE " & whereSQL)
        Try
            Using cn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & toDB)
                cn.Open()
                ' The restriction array is catalog, schema, table name, so this asks whether toDB
                ' already has a table called NewTable.
                If cn.GetSchema("Tables", {Nothing, Nothing, NewTable}).Rows.Count = 0 Then
                    ' SELECT INTO creates the table from the selected columns and copies the rows
                    ' in one statement.
                    Call New System.Data.OleDb.OleDbCommand("SELECT " & fields & " INTO " & NewTable & source, cn).ExecuteNonQuery()
                Else
                    ' With no column list, INSERT INTO fills the existing table's columns by
                    ' position, so the selected fields must line up with its column order.
                    Call New System.Data.OleDb.OleDbCommand("INSERT INTO " & NewTable & " SELECT " & fields & source, cn).ExecuteNonQuery()
                End If
            End Using
            Return True
        Catch ex As Exception
            ' Any failure, whether opening, reading the schema or running either statement,
            ' returns False with no error detail.
            Return False
        End Try
    End Function

End Class
