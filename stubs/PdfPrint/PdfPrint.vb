' Stand-in for Winnovative PdfPrint, a printer driver: plain, it "prints" each PDF to a file instead of a device,
' in the folder named by the PDFPRINT_OUT environment variable (default: pdfprint under the temp folder),
' one subfolder per printer name.
Imports System.IO
Imports System.Drawing.Printing

Namespace Winnovative.PdfPrint

    Public Class PdfPrinterSettings
        Public Property PrinterName As String = ""
        Public Property Copies As Short = 1
        Public ReadOnly Property DefaultPageSettings As New PdfPageSettings
        Public ReadOnly Property PaperSizes As New List(Of PaperSize)
        Public ReadOnly Property IsDefaultPrinter As Boolean
            Get
                Return PrinterName = ""
            End Get
        End Property
    End Class

    Public Class PdfPageSettings
        Public Property Margins As New Margins(100, 100, 100, 100)
        Public Property Landscape As Boolean
        Public Property PaperSize As New PaperSize("A4", 827, 1169)
    End Class

    Public Class PdfPrint
        Public Property LicenseKey As String
        Public Property DocumentName As String = "document"
        Public Property Resolution As Integer = 300
        Public ReadOnly Property PrinterSettings As New PdfPrinterSettings
        Public ReadOnly Property DefaultPageSettings As New PdfPageSettings

        ''' <summary>Writes the PDF once per copy; returns the files written.</summary>
        Public Function Print(ByVal pdfBytes As Byte()) As List(Of String)
            Dim root As String = Environment.GetEnvironmentVariable("PDFPRINT_OUT")
            If String.IsNullOrEmpty(root) Then root = Path.Combine(Path.GetTempPath(), "pdfprint")
            Dim printer As String = If(PrinterName() = "", "default", PrinterName())
            Dim dir As String = Path.Combine(root, String.Join("_", printer.Split(Path.GetInvalidFileNameChars())))
            Directory.CreateDirectory(dir)
            Dim written As New List(Of String)
            For c As Integer = 1 To Math.Max(1, CInt(PrinterSettings.Copies))
                Dim f As String = Path.Combine(dir, String.Join("_", DocumentName.Split(Path.GetInvalidFileNameChars())) & "_" & Now.ToString("yyyyMMddHHmmssfff") & "_" & c & ".pdf")
                File.WriteAllBytes(f, pdfBytes)
                written.Add(f)
            Next
            Return written
        End Function

        Private Function PrinterName() As String
            Return If(PrinterSettings.PrinterName, "")
        End Function
    End Class

End Namespace
