' Issues the next barcode number from the Info table of an Access database and answers folder
' queries with file listings, file counts and disk space. assignNextBarcode normalises the folder
' path, reads and increments BarcodeNo in place, then appends a check digit to the new value, so
' every successful call uses up one number. The listing and count methods resolve a bare folder
' name against the application base folder and return delimited text. Errors come back as text
' starting with "!", except where the listing's recovery path returns the raw message.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Interop.Access.Dao
Partial Public Class WelriNia

#Region "Info File"
    ''' <summary>
    ''' Returns the new barcode with its check digit, an empty string when BarcodeNo is not a 7, 8,
    ''' 12 or 13 character number, or "!" plus the error message.
    ''' </summary>
    Friend Function assignNextBarcode(ByVal dbLocation As String, ByVal db As String) As String
        'clean up the dbLocation
        If dbLocation = "." Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            ' "./data" becomes the base folder plus "data", with forward slashes turned into
            ' backslashes.
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        'if the dblocation is a not empty at all and is a relative path - then make adjustments
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            ' A bare name with no backslash and no dot, such as "shop", becomes "\shop"; a dotted
            ' name such as "a.b" becomes "a\b".
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If
        Dim ret As String
        ' Declare and create a new database object.
        Dim db0 As Microsoft.Office.Interop.Access.Dao.Database, strArrayRS As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing, _
        barcode As String = ""
        ' The database is opened before the Try, so a failure to open the file reaches the caller
        ' as an exception instead of a "!" reply.
        db0 = DBEngine.OpenDatabase(dbLocation & db, CType(False, Object), CType(False, Object), ";pwd=" & dbPwd)
        Try
            strArrayRS = db0.OpenRecordset("Select BarcodeNo from Info")
            Dim aa As Integer
            Dim editDone As Boolean
            Dim fetchedInfoBarcode As String
            editDone = False
            aa = 0
            fetchedInfoBarcode = Trim(strArrayRS.Fields("BarcodeNo").Value & "")
            ' Val of the first three characters must be positive; a leading "000" or a text prefix
            ' leaves editDone False, and the method returns "" without writing anything.
            If Val(Mid(fetchedInfoBarcode, 1, 3)) > 0 Then
                'this means barcode numeric
                If Len(fetchedInfoBarcode) = 7 Or Len(fetchedInfoBarcode) = 8 Then
                    fetchedInfoBarcode = Mid(fetchedInfoBarcode, 1, 7)
                    editDone = True
                End If
                If Len(fetchedInfoBarcode) = 12 Or Len(fetchedInfoBarcode) = 13 Then
                    fetchedInfoBarcode = Mid(fetchedInfoBarcode, 1, 12)
                    editDone = True
                End If
            End If

            If editDone = True Then
                If EditRec(strArrayRS) = False Then
                    Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                Else
                    ' The value is written back as a number, so a leading zero is lost. For
                    ' example, "0123456" is stored as 123457, the reread value has six digits, and
                    ' no check digit is added.
                    strArrayRS.Fields("BarcodeNo").Value = Val(fetchedInfoBarcode) + 1
                    'save back with increment
                    If UpdateRec(strArrayRS) = False Then
                        Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                    Else
                        ' The reread value decides the check digit. If its length is neither 12
                        ' nor 7, for example when 9999999 becomes 10000000, strCD stays empty and
                        ' the bare number is returned.
                        fetchedInfoBarcode = Trim(strArrayRS.Fields("BarcodeNo").Value & "")
                        Dim strCD As String
                        strCD = ""
                        If Len(fetchedInfoBarcode) = 12 Then
                            aa = 1
                            Dim thisNumber As Integer
                            Dim oddNumberTotal, evenNumberTotal As Integer
                            oddNumberTotal = 0
                            evenNumberTotal = 0
                            ' Odd positions are weighted 1 and even positions 3. Example:
                            ' 123456789012 gives 26 + 66 = 92, so the digit is 10 - 2 = 8 and the
                            ' barcode is 1234567890128.
                            Do While aa < 13
                                thisNumber = Val(Mid(fetchedInfoBarcode, aa, 1))
                                If aa Mod 2 = 0 Then
                                    evenNumberTotal = evenNumberTotal + thisNumber * 3
                                Else
                                    oddNumberTotal = oddNumberTotal + thisNumber
                                End If
                                aa = aa + 1
                            Loop
                            strCD = Trim(Str(10 - ((oddNumberTotal + evenNumberTotal) Mod 10)))
                            ' A sum already divisible by 10 yields 10 here, which becomes 0.
                            If strCD = "10" Then
                                strCD = "0"
                            End If
                        End If
                        If Len(fetchedInfoBarcode) = 7 Then
                            Dim evenNumberTotal As Integer
                            evenNumberTotal = 0
                            ' Digits are weighted 7, 9, 7, 9, 7, 9, 7, and the last digit of the
                            ' sum is the check digit. Example: 1234567 sums to 220, giving
                            ' 12345670.
                            evenNumberTotal = (Asc(Mid(fetchedInfoBarcode, 1, 1)) - 48) * 7
                            aa = 2
                            Do While aa < 7
                                evenNumberTotal = evenNumberTotal + (Asc(Mid(fetchedInfoBarcode, aa, 1)) - 48) * 9
                                evenNumberTotal = evenNumberTotal + (Asc(Mid(fetchedInfoBarcode, aa + 1, 1)) - 48) * 7
                                aa = aa + 2
                            Loop
                            strCD = Right(Str(evenNumberTotal), 1)
                        End If
                        barcode = fetchedInfoBarcode + strCD
                    End If
                End If
            Else
                barcode = ""
            End If
            strArrayRS.Close()
            db0.Close()
            ret = barcode
            Return ret
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + MethodBase.GetCurrentMethod().Name, ex.Message)
            closeRS(strArrayRS)
            closeDB(db0)
            Return "!" & ex.Message
        End Try
    End Function
#End Region
#Region "Diagnostics"

    Friend Function GetFileListDX(ByVal folderLocation As String, ByVal itemName As String, Optional ByVal showProperties As Boolean = True, Optional ByVal diskdata As Boolean = False) As String
        Dim ret As String
        ret = ""
        Try
            ' A folder name with no backslash is taken as a subfolder of the application base
            ' folder.
            If (InStr(folderLocation, "\") = 0) Then
                folderLocation = AppDomain.CurrentDomain.BaseDirectory & "\" & folderLocation
            End If
            Dim AccDBLocation As String = ""
            Dim sFileName As String
            Dim i As Integer
            Dim di As New IO.DirectoryInfo(folderLocation)

            Dim beforeList As New List(Of IO.FileInfo)
            Dim fif As FileInfo()
            ' Items are comma separated with slashes removed. A name without a dot such as "pbs"
            ' matches "pbs.*", while "*.mdb" is used as given. A file matching more than one item
            ' is listed once per item.
            Dim items As String() = itemName.Replace("/", "").Replace("\", "").Split(",")
            For Each itm In items
                If InStr(itm, ".") = 0 Then
                    fif = di.GetFiles(itm & ".*")
                Else
                    fif = di.GetFiles(itm)
                End If
                beforeList.AddRange(fif)

            Next

            Dim bfileInfo As FileInfo

            ' The header row holds the file count followed by the column names. Each file row
            ' after "~|" holds its 1-based index and the same columns.
            If showProperties = True Then
                ret = Trim(Str(beforeList.Count)) & "~_FileName" &
                    "~_FileSize" & "~_LastModified" & "~_LastDate"
            Else
                ret = Trim(Str(beforeList.Count)) & "~_FileName"

            End If
            i = 0
            For Each bfileInfo In beforeList
                sFileName = bfileInfo.Name
                If ret > "" Then ret = ret & "~|"

                sFileName = sFileName.Replace(Chr(0), " ")
                i = i + 1
                If showProperties = True Then
                    ret = ret & Trim(Str(i)) & "~_" & sFileName & "~_" & bfileInfo.Length & _
                        "~_" & Format(bfileInfo.LastWriteTime, "yyyyMMddHHmmss") & "~_" & Format(bfileInfo.LastWriteTime, "dd/MMM/yyyy")
                Else
                    ret = ret & Trim(Str(i)) & "~_" & sFileName
                End If

            Next

            If diskdata Then
                Dim drive As DriveInfo
                ' Disk figures come from the drive of the process's current directory, not from
                ' folderLocation.
                Dim currentDrive As String = Path.GetPathRoot(Environment.CurrentDirectory)

                drive = New DriveInfo(currentDrive)

                ' Byte counts are divided by 1048576000 and shown with at most one decimal place.
                Dim valf = (drive.AvailableFreeSpace / 1048576000).ToString("###,###.#") & " GB"
                Dim valtf = (drive.TotalSize / 1048576000).ToString("###,###.#") & " GB"
                If ret > "" Then ret = ret & "~|"
                If showProperties = True Then
                    ' The disk row reuses the last file index, so with two files listed it starts
                    ' with "2".
                    ret = ret & Trim(Str(i)) & "~_diskdata~_" & valf & "~_" & valtf & "~_"
                Else
                    ret = ret & Trim(Str(i)) & "~_" & valf

                End If
            End If
            Return ret

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + MethodBase.GetCurrentMethod().Name, ex.Message)
            ' A missing folder makes the listing throw. The folder is then created and whatever
            ' text was built so far, usually empty, is returned. A failure to create it returns
            ' the message with no "!" prefix.
            Try
                IO.Directory.CreateDirectory(folderLocation)
                Return ret
            Catch ex2 As Exception
                Return ex2.Message
            End Try

        End Try

    End Function
    ''' <summary>
    ''' Counts the files in the folder that match itemName, where an empty name counts all files. A
    ''' missing folder gives "!" plus the path.
    ''' </summary>
    Friend Function GetFileCount(ByVal folderLocation As String, ByVal itemName As String) As String
        Dim ret As String
        ret = ""
        Try
            If (InStr(folderLocation, "\") = 0) Then
                folderLocation = AppDomain.CurrentDomain.BaseDirectory & "\" & folderLocation
            End If
            Dim AccDBLocation As String = ""
            Dim di As New IO.DirectoryInfo(folderLocation)

            Dim beforeList As New List(Of IO.FileInfo)

            Dim ifmask As String = "*"
            If itemName.Length > 0 Then
                ifmask = itemName
            End If

            If IO.Directory.Exists(folderLocation) Then
                Dim aryBefore() As String = IO.Directory.GetFiles(folderLocation, ifmask)
                Return CStr(aryBefore.Length)
            Else
                Return "!" & folderLocation & " - Doesn't Exist"
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


#End Region
End Class
