' Writes DataSet rows into an Access database through DAO, and runs the download, extract and post
' sequence for the product update, alongside assorted form handlers. UpdateDS inserts or updates
' each row of the first table by UID inside one DAO transaction, using the retrying EditRec,
' AddNewRec and UpdateRec helpers, which report failure through the shared errorMessage field.
' downloadASyncData starts a WebClient download whose completion handler unpacks the archive with
' ExtractZipFile and, on "Success", calls ProcessUpdate(True); the double-click path calls
' ProcessUpdate(False) instead. Results travel as strings: "Success", or a message prefixed with
' "!". The other handlers gate options behind a phrase typed in txtPwd, keep related checkboxes
' consistent and export a tab-separated catalogue report.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Data.OleDb
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Threading

Partial Public Class DorvaVex

    Inherits System.Windows.Forms.Form


#Region "DATATBASE UPDATE FUNCTIONS"

    ''' <summary>
    ''' Inserts or updates every row of ds.Tables(0) in the table of the same name in the Access
    ''' file at db, matching on the UID index, and returns "Success" or "!" plus the error. Opening
    ''' the database and recordset happens before the Try, so a failure there, or a DataSet with no
    ''' tables, propagates to the caller instead of becoming a "!" string.
    ''' </summary>
    Public Function UpdateDS(ByVal ds As DataSet, ByVal db As String) As String

        Dim i, j, k, a As Integer
        Dim sql, FieldName As String
        Dim ft As Integer
        Dim DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine = New Microsoft.Office.Interop.Access.DAO.DBEngine
        Dim PeachDatabase As Microsoft.Office.Interop.Access.Dao.Database
        Dim Recordset As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim Table As DataTable

        Dim tbl As String
        ' dbOpen tells the Catch block that the recordset and database exist and need closing.
        i = 0 : dbOpen = False
        Dim AllOK As Boolean = False
        Table = ds.Tables(0)

        'Open Peach Database
        PeachDatabase = DBEngine.OpenDatabase(db, False, False, "")
        'Assign variable of table name to be inserted/amended from DS
        tbl = Table.TableName
        Recordset = PeachDatabase.OpenRecordset(tbl)
        ' Seek needs a table-type recordset with an index named UID, and every DataTable row must
        ' have a UID column.
        Recordset.Index = "UID"
        dbOpen = True
        Try
            ' All rows share one transaction, so a failure on any row rolls back the rows already
            ' written in this call.
            DBEngine.BeginTrans()
            i = -1
            For j = 0 To Table.Rows.Count - 1
                'Seek existing record to update with UID
                'if UID not in DB add new as Meaning Init was incorrectly applied first time around
                Recordset.Seek("=", Table.Rows(j).Item("UID"))
                ' A UID that is found is edited in place and a missing one is added, so repeating
                ' a call with the same data does not create duplicates.
                If Recordset.NoMatch = False Then
                    If EditRec(Recordset) = False Then Throw New System.Exception("Error-Edit " & Recordset.Name & "-" & errorMessage)
                Else
                    If AddNewRec(Recordset) = False Then Throw New System.Exception("Error-AddNew " & Recordset.Name & "-" & errorMessage)
                End If
                'Should always updaye data base with new information 
                'update All Fields for User Products as changes made in catalogue will effect Asset Counts

                For k = 0 To Table.Columns.Count - 1
                    'Avoid ID / Userix etc 
                    FieldName = UCase(Table.Columns(k).ColumnName)
                    ' Every DataTable column must exist as a field in the target table; an unknown
                    ' name makes Fields throw and the whole batch rolls back.
                    ft = Recordset.Fields(FieldName).Type
                    ' UID is never copied by this loop, so a record added by AddNewRec does not
                    ' receive the DataTable's UID value here.
                    If FieldName <> "UID" Then
                        If ft = 10 Then
                            ' Blank or whitespace-only text is stored as Null rather than an empty
                            ' string.
                            If Trim(Table.Rows(j).Item(FieldName) & "") = "" Then
                                Recordset.Fields(FieldName).Value = DBNull.Value
                            Else
                                ' The value is cut to the field's Size before trimming, e.g. "
                                ' ABCDEFG" into a 4-character field gives Mid " ABC", then "ABC".
                                Recordset.Fields(FieldName).Value = Trim(Mid(Table.Rows(j).Item(FieldName), 1, Recordset.Fields(FieldName).Size) & "")
                            End If
                        ElseIf ft = 4 Or Recordset.Fields(FieldName).Type = 5 Or Recordset.Fields(FieldName).Type = 6 Or Recordset.Fields(FieldName).Type = 7 Then
                            ' These numeric types take Val of the text, so "" becomes 0 and
                            ' "12.5kg" becomes 12.5.
                            Recordset.Fields(FieldName).Value = Val(Table.Rows(j).Item(FieldName) & "")
                        ElseIf ft = 8 Then
                            '//SANITY CHECKS
                            If IsDate(Table.Rows(j).Item(FieldName)) = True Then Recordset.Fields(FieldName).Value = Table.Rows(j).Item(FieldName)
                        Else
                            ' As in the date branch, which writes only values IsDate accepts, an
                            ' empty value here leaves the field as it was, or unset on a new
                            ' record.
                            If Table.Rows(j).Item(FieldName) & "" > "" Then
                                Recordset.Fields(FieldName).Value = Table.Rows(j).Item(FieldName)
                            End If
                        End If
                    End If
                Next

                ' Update saves the Edit or AddNew buffer for this row; a failure after all retries
                ' aborts the loop.
                If UpdateRec(Recordset) = False Then Throw New System.Exception("Error-Update " & Recordset.Name & "-" & errorMessage)

            Next j
            ' The commit happens only after every row has been saved.
            DBEngine.CommitTrans()
            Recordset.Close()
            PeachDatabase.Close()
            UpdateDS = Trim("Success")

        Catch e As Exception
            ' i becomes -1 only after BeginTrans returns, so Rollback is attempted only once a
            ' transaction has started.
            If i = -1 Then DBEngine.Rollback()
            If dbOpen = True Then Recordset.Close()
            If dbOpen = True Then PeachDatabase.Close()
            ' Errors come back as text prefixed with "!", the same convention btnCatOrdForm_Click
            ' checks on DataSetName.
            UpdateDS = "!" & e.Message
        End Try
    End Function

    'DATABASE WRITE FUNCTIONS

    Private Function UpdateRec(ByVal tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        ' Tries Update up to five times. A failure at cnt 0 to 3 waits with Delay and retries, and
        ' the fifth failure (cnt 4) stores the message in errorMessage and returns False.
        Dim cnt As Integer = 0
        ' errorMessage is shared by all four helpers and cleared on entry, so it only describes
        ' the latest failed call.
        errorMessage = ""
        While True
            Try

                tbl.Update()

                UpdateRec = True
                Exit While
            Catch e As Exception
                If cnt <= 3 Then
                    Call Delay()
                Else
                    errorMessage = e.Message
                    UpdateRec = False
                    Exit While
                End If

            End Try
            cnt = cnt + 1
        End While

    End Function

    Private Function AddNewRec(ByVal tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        ' Same five-attempt retry as UpdateRec, around AddNew; the caller must still fill the
        ' fields and call UpdateRec to save the new record.
        Dim cnt As Integer = 0
        errorMessage = ""
        While True
            Try

                tbl.AddNew()

                AddNewRec = True
                Exit While
            Catch e As Exception
                If cnt <= 3 Then
                    Call Delay()
                Else
                    errorMessage = e.Message
                    AddNewRec = False

                    Exit While
                End If

            End Try
            cnt = cnt + 1
        End While

    End Function

    Private Function EditRec(ByVal tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        ' Same retry around Edit; on success the current record stays in edit mode until UpdateRec
        ' saves it.
        Dim cnt As Integer = 0
        errorMessage = ""
        While True
            Try

                tbl.Edit()

                EditRec = True
                Exit While
            Catch e As Exception
                If cnt <= 3 Then
                    Call Delay()
                Else
                    errorMessage = e.Message
                    EditRec = False
                    Exit While
                End If

            End Try
            cnt = cnt + 1
        End While

    End Function

    Private Function DeleteRec(ByVal tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        ' Same retry around Delete, which in DAO takes effect without a following Update.
        Dim cnt As Integer = 0
        errorMessage = ""
        While True
            Try

                tbl.Delete()

                DeleteRec = True
                Exit While
            Catch e As Exception
                If cnt <= 3 Then
                    Call Delay()
                Else
                    errorMessage = e.Message
                    DeleteRec = False
                    Exit While
                End If

            End Try
            cnt = cnt + 1
        End While

    End Function

    Private Sub Delay()

        ' Waits until the rounded seconds-of-day value changes, so each pause lasts from almost
        ' nothing up to about one second, spinning on the calling thread.
        Dim timeOut As Integer = Now.TimeOfDay.TotalSeconds
        While timeOut = CInt(Now.TimeOfDay.TotalSeconds)

        End While

    End Sub

#End Region

    Private Sub btnAssignPriceF_Click(sender As Object, e As EventArgs) Handles btnAssignPriceF.Click
        ' Opens the PriceF form modally.
        PriceF.ShowDialog()

    End Sub

    Private Sub PictureBox2_DoubleClick(sender As Object, e As EventArgs) Handles PictureBox2.DoubleClick
        ' A double-click on the picture asks for a phrase, compared case-insensitively, before
        ' offering to post.
        If LCase(InputBox("Enter Pwd")) = "skip" Then
            Dim result As DialogResult = Nothing
            result = MessageBox.Show("This process will only post the changes you have previously downloaded from JalsaTia, from your Reference File to the Product File. ** This will not download any new information from the JalsaTia Server." & Chr(10) & Chr(13) & Chr(10) & Chr(13) & "For Complete Sync and Product Post, click on the 'Update Products' Button.", "...", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = System.Windows.Forms.DialogResult.Yes Then
                ' UpdateProducts loops only while Valid is True, so it is set first; this path
                ' passes False, while the download-completion path passes True.
                Valid = True
                Call ProcessUpdate(False)
            End If

        End If


    End Sub
    ''' <summary>
    ''' Downloads the product archive synchronously into DbLocation, replacing any file of the same
    ''' name, and blocks the form until it finishes.
    ''' </summary>
    Private Function downloadSyncData() As String

        Dim downloadHost As String = "http://" & Share.HostIP & "/peachonline/data/"
        Dim downloadFile As String = "peachpro.zip"
        Dim path As String = downloadHost & downloadFile
        Dim myWebClient As New WebClient()

        Try
            myWebClient.DownloadFile(path, Share.DbLocation & "\peachpro.zip")

            downloadSyncData = "Success"

        Catch es As Exception
            downloadSyncData = "!" & es.Message
        End Try

    End Function


    ''' <summary>
    ''' Starts the download and returns at once, so "Success" here only means it started. Progress
    ''' and completion arrive through the two handlers attached below, on a new WebClient for each
    ''' call.
    ''' </summary>
    Private Function downloadASyncData() As String

        Dim downloadHost As String = "http://" & Share.HostIP & "/peachonline/data/"
        Dim downloadFile As String = "peachpro.zip"
        Dim path As String = downloadHost & downloadFile
        Dim myWebClient As New WebClient()

        Try
            'RESET
            prgStatus.Value = 0
            txtCurrentProcess.BackColor = Color.Yellow
            txtCurrentProcess.Text = "Downloading Products ..."
            ' Pumps messages so the reset bar and status text repaint before the download begins.
            Application.DoEvents()

            AddHandler myWebClient.DownloadProgressChanged, AddressOf webClient_ProgressChanged
            AddHandler myWebClient.DownloadFileCompleted, AddressOf webClient_DownloadFileCompleted

            myWebClient.DownloadFileAsync(New Uri(path), Share.DbLocation & "\peachpro.zip")
            downloadASyncData = "Success"

        Catch er As Exception
            downloadASyncData = "!" & er.Message

        End Try

    End Function


    ''' <summary>
    ''' Turns the bytes received into a whole percentage for the bar, e.g. 512 of 2048 bytes gives
    ''' 25.
    ''' </summary>
    Public Sub webClient_ProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)

        Dim bytesIn As Double = Double.Parse(e.BytesReceived.ToString())
        Dim totalBytes As Double = Double.Parse(e.TotalBytesToReceive.ToString())
        Dim percentage As Double = bytesIn / totalBytes * 100
        prgStatus.Value = Int32.Parse(Math.Truncate(percentage).ToString())
    End Sub

    ''' <summary>
    ''' Runs when the async download ends, whether it succeeded or not.
    ''' </summary>
    Public Sub webClient_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs)
        Me.Cursor = Cursors.WaitCursor

        prgStatus.Value = 0
        txtCurrentProcess.BackColor = Color.Yellow
        txtCurrentProcess.Text = "Extracting Products ..."
        Application.DoEvents()

        ' A download error skips extraction and becomes "!Downloading - " plus its message;
        ' otherwise the archive is unpacked into DbLocation.
        Dim result As String = If(e.Error Is Nothing, ExtractZipFile(Share.DbLocation & "\peachpro.zip", Share.DbLocation), "!Downloading - " & e.Error.Message)
        If result = "Success" Then
            ' Only a "Success" result continues to ProcessUpdate(True); any other result is shown
            ' in orange and btnUpdate is re-enabled so the user can try again.
            Call ProcessUpdate(True)
        Else
            Me.Cursor = Cursors.Default
            txtCurrentProcess.BackColor = Color.Orange
            txtCurrentProcess.Text = result
            btnUpdate.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Unpacks every file entry into outFolder and returns "Success", "!File not Found: ..." or
    ''' "!Extracting - ...". File.Create overwrites existing files with the same names.
    ''' </summary>
    Function ExtractZipFile(ByVal archiveFilenameIn As String, ByVal outFolder As String, Optional ByVal password As String = "") As String
        'ICSharpCode.SharpZipLib.dll
        Dim zf As ZipFile = Nothing
        Try

            If Not File.Exists(archiveFilenameIn) Then ExtractZipFile = "!File not Found: " & archiveFilenameIn : Exit Function
            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            zf = New ZipFile(fs)
            If Not String.IsNullOrEmpty(password) Then
                ' The password is applied only when one is passed.
                zf.Password = password     ' AES encrypted entries are handled automatically
            End If
            ' An empty outFolder means the current directory. The trailing separator added next
            ' stops a folder such as C:\data from counting as the parent of C:\database\x.
            Dim baseFolder As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(outFolder), ".", outFolder))
            If Not baseFolder.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                baseFolder = baseFolder & System.IO.Path.DirectorySeparatorChar
            End If
            For Each zipEntry As ZipEntry In zf
                If Not zipEntry.IsFile Then
                    Continue For           ' Ignore directories
                End If
                Dim entryFileName As [String] = zipEntry.Name
                ' The unpacked length is available in the zipEntry.Size property.

                Dim buffer As Byte() = New Byte(4095) {}     ' 4K is optimum
                Dim zipStream As Stream = zf.GetInputStream(zipEntry)

                Dim fullZipToPath As [String] = System.IO.Path.Combine(outFolder, entryFileName)
                ' An entry whose resolved path leaves baseFolder, e.g. a name starting with "..\",
                ' is skipped and its stream is closed.
                If Not System.IO.Path.GetFullPath(fullZipToPath).StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                    zipStream.Close()
                    Continue For           ' Ignore entries outside the output folder
                End If
                Dim directoryName As String = System.IO.Path.GetDirectoryName(fullZipToPath)
                ' Creates any subfolders named in the entry path before the file is written.
                If directoryName.Length > 0 Then
                    Directory.CreateDirectory(directoryName)
                End If

                ' Unzip file in buffered chunks. This is just as fast as unpacking to a buffer the full size
                ' of the file, but does not waste memory.
                ' The "Using" will close the stream even if an exception occurs.
                Using streamWriter As FileStream = File.Create(fullZipToPath)
                    ' Copies in chunks through the 4096-byte buffer, which is reused for each
                    ' chunk.
                    StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using
            Next

        Catch ex As Exception
            ' Exit Function still runs the Finally block, so the archive is closed on failure too.
            ExtractZipFile = "!Extracting - " & ex.Message
            Exit Function
        Finally
            If zf IsNot Nothing Then
                ' Setting IsStreamOwner makes Close also close the FileStream opened above.
                zf.IsStreamOwner = True
                zf.Close()
            End If
        End Try
        ExtractZipFile = "Success"
    End Function ' ExtractZipFile

    Private Sub chkUsePackSize_Click(sender As Object, e As EventArgs) Handles chkUsePackSize.Click
        ' A click in either direction switches to Full Sync if it isn't already selected.
        If radFullSync.Checked = False Then
            MsgBox("This change will require a Full Sync, just takes a little bit longer to complete...", MsgBoxStyle.Information)
            radFullSync.Checked = True

        End If
    End Sub

    Private Sub lblUsePackSize_Click(sender As Object, e As EventArgs) Handles lblUsePackSize.Click
        ' The label toggles the pack-size option only when txtPwd holds one of two fixed phrases,
        ' compared after trimming and lower-casing; otherwise it points the user to the Advance
        ' tab.
        If Trim(LCase(txtPwd.Text)) = "pbsadmin" Or Trim(LCase(txtPwd.Text)) = "iwaswarned" Then
            If chkUsePackSize.Checked = True Then chkUsePackSize.Checked = False Else chkUsePackSize.Checked = True

            If radFullSync.Checked = False Then
                MsgBox("This change will require a Full Sync, just takes a little bit longer to complete...", MsgBoxStyle.Information)
                radFullSync.Checked = True

            End If
        Else
            MsgBox("Enter Password in the Advance Tab...", MsgBoxStyle.Information)

        End If
    End Sub

    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Process.Start("http://www.softwarevendor.example/downloads/ablog/absuppliers.pdf")
    End Sub


#Region "CHK BOX EVENTS"
    Private Sub chkDTSSupp_Click(sender As Object, e As EventArgs) Handles chkDTSSupp.Click
        ' Without either phrase in txtPwd this option can't stay ticked, because it is cleared
        ' right after the click; unticking is always allowed.
        If Not Trim(LCase(txtPwd.Text)) = "pbsadmin" And Not Trim(LCase(txtPwd.Text)) = "iwaswarned" Then
            If chkDTSSupp.Checked = True Then MsgBox("Enter Password in the Advance Tab...", MsgBoxStyle.Information) : chkDTSSupp.Checked = False
        End If
    End Sub

    Private Sub chkORDSupp_Click(sender As Object, e As EventArgs) Handles chkORDSupp.Click
        ' Same gate as chkDTSSupp_Click.
        If Not Trim(LCase(txtPwd.Text)) = "pbsadmin" And Not Trim(LCase(txtPwd.Text)) = "iwaswarned" Then
            If chkORDSupp.Checked = True Then MsgBox("Enter Password in the Advance Tab...", MsgBoxStyle.Information) : chkORDSupp.Checked = False
        End If
    End Sub

#End Region

#Region "CONDITION - SHOW EXPORT INCLUDE CHKBX / SHOW EXPORT DIRECT TO AUTOGUI CHK BX"
    Private Sub radSuperSession_CheckedChanged(sender As Object, e As EventArgs) Handles radSuperSession.CheckedChanged
        ' While any of these four radio buttons is checked, chkABCoreOnly and chkStocked are
        ' hidden. Each handler also fires when its button is unchecked and then shows them again.
        If radSuperSession.Checked = True Then chkABCoreOnly.Visible = False : chkStocked.Visible = False Else chkABCoreOnly.Visible = True : chkStocked.Visible = True


    End Sub

    Private Sub radPrimaryPartDiff_CheckedChanged(sender As Object, e As EventArgs) Handles radPrimaryPartDiff.CheckedChanged
        If radPrimaryPartDiff.Checked = True Then chkABCoreOnly.Visible = False : chkStocked.Visible = False Else chkABCoreOnly.Visible = True : chkStocked.Visible = True
    End Sub

    Private Sub radCorePartDiff_CheckedChanged(sender As Object, e As EventArgs) Handles radCorePartDiff.CheckedChanged
        If radCorePartDiff.Checked = True Then chkABCoreOnly.Visible = False : chkStocked.Visible = False Else chkABCoreOnly.Visible = True : chkStocked.Visible = True
    End Sub

    Private Sub radCorePartMatch_CheckedChanged(sender As Object, e As EventArgs) Handles radCorePartMatch.CheckedChanged
        If radCorePartMatch.Checked = True Then chkABCoreOnly.Visible = False : chkStocked.Visible = False Else chkABCoreOnly.Visible = True : chkStocked.Visible = True


    End Sub

#End Region

#Region "MISC FUNCTIONS"
    ''' <summary>
    ''' Builds a compact part key by upper-casing the text and keeping only characters from "0" to
    ''' "Z" in string comparison order, which drops spaces, e.g. "ab 12" becomes "AB12".
    ''' UpdateProducts compares part numbers through this key.
    ''' </summary>
    Public Function fnCompressPart(ByVal FullPart As String) As String
        Dim CompactPart As String = ""
        Dim x As String = ""

        Dim i As Integer = 0
        ' Some manufs include added Codes on the end of Part object to 
        ' avoid clashing with the same existing part (e.g. origin)
        ' These added Code do not apply to jalsatia part numbers and cause confusion with stock replenishing
        ' so find and strip from part before compating to jalsatia parts
        'This compression is temporary for the table only and not saved
        For i = 1 To Len(FullPart)
            x = UCase(Mid(FullPart, i, 1))
            If x >= "0" And x <= "Z" Then CompactPart = CompactPart & x
        Next
        fnCompressPart = CompactPart
    End Function
#End Region

#Region "CONDITION STOCK IN / OUT"
    Private Sub chkInStock_CheckedChanged(sender As Object, e As EventArgs) Handles chkInStock.CheckedChanged
        ' The two stock filters exclude each other, but both may be unchecked.
        If chkInStock.Checked = True Then chkNotInStock.Checked = False

    End Sub

    Private Sub chkNotInStock_CheckedChanged(sender As Object, e As EventArgs) Handles chkNotInStock.CheckedChanged

        If chkNotInStock.Checked = True Then chkInStock.Checked = False

    End Sub

#End Region

#Region "TERMS"

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnTermsCancel.Click
        pnlTerms.Visible = False
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles btnTermsUpdate.Click
        ' Accepting the terms sets newTermsHaveBeenRead and then runs the btnUpdate click again.
        pnlTerms.Visible = False
        newTermsHaveBeenRead = True
        btnUpdate.PerformClick()

    End Sub
    Private Sub chkTerms_CheckedChanged(sender As Object, e As EventArgs) Handles chkTerms.CheckedChanged
        ' Accept is enabled only while chkTerms is ticked.
        btnTermsUpdate.Enabled = chkTerms.Checked

    End Sub

    Private Sub LinkLabel3_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        pnlTerms.Visible = True
        ' The panel is placed over the tab at a fixed position and sized to the tab width less 10
        ' pixels.
        pnlTerms.Location = New Point(2, 189)
        pnlTerms.Size = New Size(TabPage1.Width - 10, 405)


    End Sub
#End Region

    Private Sub radFullSync_Click(sender As Object, e As EventArgs) Handles radFullSync.Click
        ' Selecting Full Sync also ticks chkOptimise; nothing here unticks it again.
        If radFullSync.Checked = True Then chkOptimise.Checked = True

    End Sub

    ''' <summary>
    ''' Exports every product with an OEM or barcode, sorted by OEM then barcode, to a tab-separated
    ''' text file, then opens its folder.
    ''' </summary>
    Private Sub btnCatOrdForm_Click(sender As Object, e As EventArgs) Handles btnCatOrdForm.Click

        Try
            Dim r As DataRow
            Dim ds As DataSet
            Dim Path As String
            Dim fs As FileStream
            Dim cnt As Integer

            Dim FileText, sql, FullNewPath As String
            Dim LineItem As List(Of String)
            Dim sw As StreamWriter

            Cursor = Cursors.WaitCursor

            ' The > '' tests keep rows where at least one of the two codes is non-empty.
            sql = "SELECT oem, Barcode, Instkqty, ave12month FROM PRODUCT WHERE oem >'' or barcode > '' order by oem,barcode"

            txtReportStatus.Text = "Gathering Data ... "
            Application.DoEvents()

            ds = New DataSet
            ds = NetObj.GetPBSData(sql, "product", peachdb, "", 0, False, "", "", False, "")

            ' GetPBSData reports failure through a DataSetName that starts with "!", which is
            ' rethrown and shown in the message box below.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New System.Exception(ds.DataSetName)
            Else

                If ds.Tables(0).Rows.Count = 0 Then Throw New System.Exception("No data to export")

            End If

            Path = "C:\APCatalogExport"
            FullNewPath = Path & "\" & "Catalogue Order Report.txt"

            If Not Directory.Exists(Path) Then Directory.CreateDirectory(Path)

            ' Any earlier report is replaced.
            If File.Exists(FullNewPath) Then File.Delete(FullNewPath)

            FileText = ""
            fs = New FileStream(FullNewPath, FileMode.Create)

            sw = New StreamWriter(fs)
            ' The header names the four columns, and each data row follows in the same order, e.g.
            ' OEM "AB12", barcode "6001", stock 5 and average 2.5 give AB12, 6001, 5, 2.5
            ' separated by tabs.
            FileText = "SI" & Chr(9) & "Barcode" & Chr(9) & "SOH" & Chr(9) & "AvgMthSale"
            sw.WriteLine(FileText)

            LineItem = New List(Of String)

            'apNo
            For cnt = 0 To ds.Tables(0).Rows.Count - 1
                r = ds.Tables(0).Rows(cnt)
                LineItem.Clear()

                ' Appending "" turns Null values into empty strings before Trim.
                LineItem.Add(Trim(r.Item("OEM") & ""))
                LineItem.Add(Trim(r.Item("Barcode") & ""))
                LineItem.Add(Trim(r.Item("InStkQty") & ""))
                LineItem.Add(Trim(r.Item("ave12month") & ""))
                FileText = String.Join(Chr(9), LineItem)

                sw.WriteLine(FileText)

            Next

            ' Closing the writer flushes it and closes the FileStream under it.
            sw.Close()

            txtReportStatus.Text = "Completed ..."
            Application.DoEvents()
            MsgBox("Catalogue Order Export Completed." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "File is ready in: " & Path, MsgBoxStyle.Information)
            Process.Start(Path)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        End Try

        ' The Catch handles every exception, so the status text and cursor are reset after both
        ' success and failure.
        txtReportStatus.Clear()

        Cursor = Cursors.Default
    End Sub


End Class
