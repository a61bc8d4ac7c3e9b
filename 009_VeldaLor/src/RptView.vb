Option Compare Text
Imports System.IO

''' <summary>
''' PDF viewer page. The parameter is the folder and the file name joined by one space, with "~"
''' for spaces inside either part. PdfViewer1, the PdfPrintingNet viewer, shows the file.
''' </summary>
Public Class RptView
    Inherits UserControl

    Public ReadOnly PdfViewer1 As New PdfPrintingNet.PdfViewer

    Public Sub New(ByVal param As String)
        Dim parts() As String = param.Split(" "c)
        PdfViewer1.Open(parts(0).Replace("~", " ") & "\" & parts(1).Replace("~", " "))
        Controls.Add(PdfViewer1)
    End Sub
End Class
