' 004: the site update page's unpacking of the downloaded prs.zip.
Public Class FTPZipTests
    <Fact>
    Public Sub ExtractZipFile_UnpacksBothFilesIntoTheSite()
        ' A GUID-named folder under the temp path keeps runs apart; the archive is written into
        ' the same folder it is later unpacked into.
        Dim site As String = IO.Path.Combine(IO.Path.GetTempPath(), "site" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(site)
        Dim zip As String = IO.Path.Combine(site, "prs.zip")
        ' Each entry holds its own name as ASCII bytes, so the nested entry can be checked by path
        ' and by content; the Using closes the stream, which finishes the archive before it is
        ' extracted.
        Using z As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(IO.File.Create(zip))
            For Each name As String In {"a.txt", "sub/b.txt"}
                z.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(name))
                Dim b As Byte() = Text.Encoding.ASCII.GetBytes(name)
                z.Write(b, 0, b.Length)
            Next
        End Using
        Dim page As New FTPZip.FTPZip
        page.ExtractZipFile(zip, site, "")
        ' The forward slash in the entry name must come out as a real sub folder.
        Assert.Equal("sub/b.txt", IO.File.ReadAllText(IO.Path.Combine(site, "sub", "b.txt")))
        Assert.True(IO.File.Exists(IO.Path.Combine(site, "a.txt")))
    End Sub
End Class
