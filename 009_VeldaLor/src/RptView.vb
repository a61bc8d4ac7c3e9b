Option Compare Text
Imports System.IO

''' <summary>
''' PDF viewer page. The parameter is the folder and the file name joined by one space, with "~"
''' for spaces inside either part. PdfViewer1 shows the file's name and size.
''' </summary>
Public Class RptView
    Inherits UserControl

    Public ReadOnly PdfViewer1 As New Label

    Public Sub New(ByVal param As String)
        Dim parts() As String = param.Split(" "c)
        Dim fileName As String = Path.Combine(parts(0).Replace("~", " "), parts(1).Replace("~", " "))
        PdfViewer1.Text = fileName & "  (" & New FileInfo(fileName).Length & " bytes)"
        Controls.Add(PdfViewer1)
    End Sub
End Class
