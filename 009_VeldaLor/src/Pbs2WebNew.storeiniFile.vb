' Saves the control's settings by joining the values of its input controls into one delimited
' string and sending it through NetObj.UpdatePbsDataDX as a single record, with a header row in
' front. A reply that starts with "!" counts as a failure and is shown in a message box.
' saveLogFile writes the order status text to a dated log file under the order import folder. It
' first creates the LogFiles folder through checkExportDirectories and moves any earlier log for
' that day aside. LoadingWaiting and LoadingFinished switch the cursor and pump pending messages
' so the change shows during long work.
Option Compare Text

Imports System.Data.OleDb
Imports System.IO

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    Public Sub storeiniFile()
        'Stores all paths, order definitions and settings as one record in the Userlist database
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim strDB As String = "pbs2web_Settings"
            Dim strTable As String = "pbs2web_Options"
            Dim strRecord As String = ""
            Dim lstFields As New List(Of String)
            Dim lstValues As New List(Of String)
            Dim strFieldDelim As String = ""
            Dim strRecordDelim As String = ""
            Dim strInputString As String = ""
            Dim tmpList As New List(Of String)
            ' Each value's position in this list is its position in the joined string, so
            ' reordering or inserting shifts every later value. Booleans and the date are
            ' converted to text as they are added; for example, a checked box becomes "True".
            tmpList.Add(txtProdExportLocation.Text)
            tmpList.Add(txtGrpCode.Text)
            tmpList.Add(txtPrefSupp.Text)
            tmpList.Add(chkPriceList.Checked)
            tmpList.Add(chkActiveOnly.Checked)
            tmpList.Add(txtQtyMask.Text)
            tmpList.Add(chkExportProdHeaders.Checked)
            tmpList.Add(chkNegStkAsZero.Checked)
            tmpList.Add(dateOnlyAfter.Value)
            tmpList.Add(cboOrderDef.Text)
            tmpList.Add(txtCustExportLocation.Text)
            tmpList.Add(txtMktCode.Text)
            tmpList.Add(chkExportCustHeaders.Checked)
            tmpList.Add(txtFTPAddress.Text)
            tmpList.Add(txtFTPUsername.Text)
            tmpList.Add(txtFTPPwd.Text)
            tmpList.Add(chkFTPProd.Checked)
            tmpList.Add(chkFTPCust.Checked)
            tmpList.Add(chkCustCode.Checked)
            tmpList.Add(txtCustCode.Text)
            tmpList.Add(chkBillTo.Checked)
            tmpList.Add(txtBillTo.Text)
            tmpList.Add(chkAlternates.Checked)
            tmpList.Add(chkAccount.Checked)
            tmpList.Add(txtOrderImportLocation.Text)
            tmpList.Add(radOrder.Checked)
            tmpList.Add(radInvoice.Checked)

            ' "%*" separates the values, so a value that itself contains "%*" would read as two
            ' fields.
            Dim strValue As String = "%*"
            strInputString = String.Join(strValue, tmpList)

            lstFields.Add("UID")
            lstFields.Add("Username")
            lstFields.Add("Field")
            lstFields.Add("Value")
            ' The first row holds the column names and the second holds the values in the same
            ' order. optionsUID fills UID, the database label fills Username, the table label
            ' fills Field and the joined settings fill Value.
            lstValues.Add(String.Join("~_", lstFields))
            lstFields.Clear()
            lstFields.Add(optionsUID)
            lstFields.Add(strDB)
            lstFields.Add(strTable)
            lstFields.Add(strInputString)
            lstValues.Add(String.Join("~_", 
                lstFields))

            ' Rows are joined by "~|", giving "UID~_Username~_Field~_Value~|" followed by the
            ' value row.
            strRecord = String.Join("~|", 
                lstValues)
            Dim strReturn As String = ""
            strReturn = NetObj.UpdatePbsDataDX(strRecord,
                                               "Userlist", DBLcn, "pbs.mdb",
                                               serverIP, False, "")

            ' Throwing the reply moves the server's message into the Catch, so the user sees it in
            ' the same box as a local error.
            If Mid(strReturn, 1, 1) = "!" Then
                Throw New Exception(strReturn)
            End If
        Catch ex As Exception
            MsgBox("Error storing settings: " & ex.Message, MsgBoxStyle.Critical)
        End Try
        ' Sits after the Try so the cursor is restored both on success and after an error message.
        Me.Cursor = Cursors.Default
    End Sub

    Public Sub saveLogFile()
        Try
            ' Under Option Compare Text, > "" holds for any non-empty text, so nothing is written
            ' when the status box is empty.
            If txtOrderStatus.Text > "" Then
                checkExportDirectories(Trim((txtOrderImportLocation.Text) & "\LogFiles"))
                ' Slashes from the short date are replaced with "-" so they are not read as folder
                ' separators.
                Dim logFile As String = txtOrderImportLocation.Text & "\LogFiles\pbs2webOrderLog_" & Now.ToShortDateString.Replace("/", "-") & ".txt"
                If File.Exists(logFile) Then
                    ' An existing log for the same day is renamed by putting "_old_" and the
                    ' current tick count before ".txt". The earlier log is kept under a unique
                    ' name and the new file starts empty.
                    File.Move(logFile, logFile.Replace(".txt", "_old_") & Now.Ticks & ".txt")
                End If
                Dim logFileStream As New FileStream(logFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim logFileWriter As New StreamWriter(logFileStream)
                logFileWriter.WriteLine(txtOrderStatus.Text)
                ' Closing the writer flushes the text and closes the underlying stream.
                logFileWriter.Close()
            End If
        Catch ex As Exception
            MsgBox("Error saving log file: " & ex.Message)
        End Try
    End Sub

    Public Sub LoadingWaiting()
        Me.Cursor = Cursors.WaitCursor
        ' DoEvents lets the cursor change paint before the caller's work blocks the UI thread.
        Application.DoEvents()
    End Sub
    Public Sub LoadingFinished()
        Me.Cursor = Cursors.Default
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' An empty or missing folder is ignored. CreateDirectory also creates any missing parent
    ''' folders.
    ''' </summary>
    Public Sub checkExportDirectories(folder)
        If folder > "" Then
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If
        End If
    End Sub

End Class
