Imports System.Net.Mail
Imports Peach.Online.Server
Imports System.Runtime.InteropServices.Marshal
Imports System.Threading
Imports Microsoft.Reporting.WinForms
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Drawing.Printing
Partial Class DorvaVex
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

End Class
