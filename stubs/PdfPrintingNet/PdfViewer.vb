' Stand-in for the PdfPrintingNet PDF viewer control, plain: it shows the text lines a PDF draws (its uncompressed
' "(text) Tj" operators), one a line; it draws no pages.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace PdfPrintingNet

    Public Class PdfViewer
        Inherits TextBox

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = ScrollBars.Both
        End Sub

        ''' <summary>Shows the document's text; a file that cannot be read shows why.</summary>
        Public Sub Open(ByVal fileName As String)
            Try
                Dim pdf As String = System.Text.Encoding.GetEncoding(1252).GetString(File.ReadAllBytes(fileName))
                Dim lines = Regex.Matches(pdf, "\(((?:\\.|[^\\)])*)\)\s*Tj").Cast(Of Match)().Select(Function(m) Regex.Replace(m.Groups(1).Value, "\\(.)", "$1"))
                Me.Text = String.Join(vbCrLf, lines)
            Catch ex As Exception
                Me.Text = fileName & ": " & ex.Message
            End Try
        End Sub
    End Class

End Namespace
