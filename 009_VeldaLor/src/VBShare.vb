Option Compare Text

Imports FentaZa.GlobalStuff

Module VBShare

    ''' <summary>
    ''' Readies a layout query for an added pbstrans filter: cuts off its GROUP BY or ORDER BY
    ''' (returned, to be put back after the filter) and brackets a WHERE already there, so that
    ''' an OR in it cannot bypass the filter.
    ''' </summary>
    Friend Function cutSqlTail(ByRef sql As String) As String
        Dim sqlTail As String = ""
        Dim cut As Integer = InStr(sql, " group by ", CompareMethod.Text)
        If cut = 0 Then cut = InStr(sql, " order by ", CompareMethod.Text)
        If cut > 0 Then sqlTail = Mid(sql, cut) : sql = Mid(sql, 1, cut - 1)
        Dim w As Integer = InStr(sql, " where ", CompareMethod.Text)
        If w > 0 Then sql = Mid(sql, 1, w + 6) & "(" & Mid(sql, w + 7) & ")"
        Return sqlTail
    End Function

    ''' <summary>
    ''' The UID of a user's setting row in userlist, or 0 when there is none. A first save goes
    ''' out with UID 0, so the new row's UID is read back for later saves.
    ''' </summary>
    Friend Function userlistUID(ByVal username As String, ByVal field As String, ByVal DBLcn As String, ByVal ServerIP As String) As Integer
        Dim ds As DataSet = GetPBSDataDS("Select uid from userlist where username ='" & username & "' and field ='" & field & "' ", DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
        If ds.Tables(0).Rows.Count > 0 Then Return Val(ds.Tables(0).Rows(0).Item("UID") & "")
        Return 0
    End Function

    ''' <summary>
    ''' Returns "Success", or a message starting with "!" when the archive is missing or any step
    ''' throws. Files already written stay on disk after a failure.
    ''' </summary>
    Public Function ExtractZipFile(archiveFilenameIn As String, outFolder As String, password As String) As String
        Dim zf As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing

        Try
            If Not System.IO.File.Exists(archiveFilenameIn) Then
                Return "! Zip File not found..."
            End If

            Dim fs As System.IO.FileStream = System.IO.File.OpenRead(archiveFilenameIn)

            zf = New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

            ' With no password, reading an encrypted entry throws and ends the whole extraction.
            If Not String.IsNullOrEmpty(password) Then
                zf.Password = password
            End If

            For Each zipEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry In zf

                ' Directory entries are skipped; folders are created from each file's own path
                ' below.
                If Not zipEntry.IsFile Then
                    Continue For
                End If

                Dim fileName As [String] = zipEntry.Name
                Dim buffer As Byte() = New Byte(4095) {}
                ' 4K is optimum
                Dim zipStream As System.IO.Stream = zf.GetInputStream(zipEntry)

                ' Manipulate the output filename here as desired.
                Dim fullZipToPath As [String] = System.IO.Path.Combine(outFolder, fileName)
                ' Entries whose names resolve outside outFolder, such as "..\x.txt", are skipped
                ' without notice.
                If Not IsInsideFolder(outFolder, fullZipToPath) Then
                    Continue For
                End If
                Dim directoryName As String = System.IO.Path.GetDirectoryName(fullZipToPath)

                If directoryName.Length > 0 Then
                    System.IO.Directory.CreateDirectory(directoryName)
                End If

                ' Unzip file in buffered chunks. This is just as fast as unpacking
                'to a buffer the full size
                ' of the file, but does not waste memory.
                ' The "using" will close the stream even if an exception occurs.
                Using streamWriter As System.IO.FileStream = System.IO.File.Create(fullZipToPath)
                    ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using
            Next
            Return "Success"
        Catch ex As Exception
            Return "!Extracting - " & ex.Message
        Finally
            If zf IsNot Nothing Then
                ' Close then also closes fs, which this method opens and does not close elsewhere.
                zf.IsStreamOwner = True
                ' Makes close also shut the underlying stream
                zf.Close()
                ' Ensure we release resources
            End If

        End Try
    End Function

    Private Function IsInsideFolder(baseFolder As String, targetPath As String) As Boolean
        Dim baseFull As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        ' The trailing separator stops "C:\out" from matching "C:\outside\a.txt".
        If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim targetFull As String = System.IO.Path.GetFullPath(targetPath)
        ' An empty baseFolder means the current directory. The comparison ignores case, as Windows
        ' paths do.
        Return targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
