' Plain stand-in renderer: writes lines of text into a minimal valid PDF (Helvetica, A4 landscape pages).
' Shared by the report viewer stand-in and the spreadsheet stand-in (linked into both projects).
Imports System.IO
Imports System.Text

Friend Module PlainPdf

    Private Const LinesPerPage As Integer = 45

    ''' <summary>Returns the bytes of a PDF holding the title on each page and the lines below it.</summary>
    Friend Function Write(title As String, lines As IList(Of String)) As Byte()
        Dim pages As New List(Of String)
        Dim i As Integer = 0
        Do
            Dim sb As New StringBuilder()
            sb.Append("BT /F1 12 Tf 30 560 Td (" & Esc(title) & ") Tj ET" & vbLf)
            Dim y As Integer = 540
            For n As Integer = 0 To LinesPerPage - 1
                If i >= lines.Count Then Exit For
                sb.Append("BT /F1 9 Tf 30 " & y & " Td (" & Esc(lines(i)) & ") Tj ET" & vbLf)
                y -= 11
                i += 1
            Next
            pages.Add(sb.ToString())
        Loop While i < lines.Count

        Dim enc As Encoding = Encoding.GetEncoding(1252)
        Dim ms As New MemoryStream()
        Dim offsets As New List(Of Long)
        Dim put = Sub(s As String)
                      Dim b = enc.GetBytes(s)
                      ms.Write(b, 0, b.Length)
                  End Sub
        Dim obj = Sub(body As String)
                      offsets.Add(ms.Position)
                      put(offsets.Count & " 0 obj" & vbLf & body & vbLf & "endobj" & vbLf)
                  End Sub
        put("%PDF-1.4" & vbLf)
        ' 1 catalog, 2 pages, 3 font, then a page and its content per page.
        obj("<< /Type /Catalog /Pages 2 0 R >>")
        Dim kids As New StringBuilder()
        For p As Integer = 0 To pages.Count - 1
            kids.Append((4 + p * 2) & " 0 R ")
        Next
        obj("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & pages.Count & " >>")
        obj("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
        For p As Integer = 0 To pages.Count - 1
            obj("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 842 595] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + p * 2) & " 0 R >>")
            obj("<< /Length " & enc.GetByteCount(pages(p)) & " >>" & vbLf & "stream" & vbLf & pages(p) & "endstream")
        Next
        Dim xref As Long = ms.Position
        put("xref" & vbLf & "0 " & (offsets.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets
            put(o.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        put("trailer" & vbLf & "<< /Size " & (offsets.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return ms.ToArray()
    End Function

    Private Function Esc(s As String) As String
        Return (s & "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, "  ")
    End Function

End Module
