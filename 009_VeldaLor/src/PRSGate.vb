' Forwards delimited command arguments to a new FentaZa.PeachReportService instance created for
' each call, and returns that service's string result. Every result is a string, and failures are
' strings that start with "!". The email and CSV paths build a file path under storeFolder or
' exportFolder and check it with isInsideFolder before the service is called or a file is written.
' Option Compare Text makes the "=" and "<>" string comparisons case-insensitive.
Option Compare Text
Imports System.IO
Module PRSGate

    Function emailReport(ByVal jsString() As String) As String
        ' reportID,format,filename,emailAddress,reportType,FromAddress,toAddress

        Dim emailString As String

        ' For any format except xlsreport, element 2 is rooted under storeFolder. A name like
        ' "..\x.pdf" resolves outside that folder, so no email is sent.
        If jsString(1) <> "xlsreport" Then    ' No need to manipulate a path
            jsString(2) = storeFolder & "\" & jsString(2)
            If Not isInsideFolder(storeFolder, jsString(2)) Then
                Return "!Failed to send email"
            End If
        End If

        ' Joining with "~" and then replacing "emailreport~" drops the leading command element.
        ' String.Replace also removes any later match, because it replaces every occurrence.
        emailString = String.Join("~", jsString)

        ' Remove the  emailreport~ header
        emailString = emailString.Replace("emailreport~", "")

        Dim prSess As New FentaZa.PeachReportService

        Dim reslt As String = prSess.prs_sendEmail(emailString)

        Return reslt

    End Function

    ''' <summary>
    ''' Only element 1 is forwarded, so any later elements are ignored. An array with fewer than two
    ''' elements throws IndexOutOfRangeException.
    ''' </summary>
    Function sendSMSFromContainerOnly(ByVal jsString() As String) As String
        Dim smsString As String = jsString(1)
        Dim prSess As New FentaZa.PeachReportService
        Dim reslt As String = prSess.prs_SMSWebService(smsString)
        Return reslt
    End Function
    ''' <summary>
    ''' Takes one string rather than an array and passes it on unchanged.
    ''' </summary>
    Function uploadFile(ByVal jsString As String) As String
        ' jsString : Format = FullFilePath to the file to be uploaded.
        ' Will Encapsulate the determinatio of what end point to use.
        Dim prSess As New FentaZa.PeachReportService
        Dim reslt As String = prSess.prs_uploadFile(jsString)
        Return reslt
    End Function

    Function netoCallsFromContainerOnly(ByVal jsString() As String) As String
        Dim netoCallString As String = jsString(1)
        Dim prSess As New FentaZa.PeachReportService
        Dim reslt As String = prSess.prs_NetoWebService(netoCallString)
        Return reslt
    End Function
    Function xeroCallsFromContainerOnly(ByVal jsString() As String) As String
        Dim xeroCallString As String = jsString(1)
        Dim prSess As New FentaZa.PeachReportService
        Dim reslt As String = prSess.prs_XeroWebService(xeroCallString)
        Return reslt
    End Function
    ''' <summary>
    ''' Works the same way as the other container-only calls, but sends element 1 to the Woo service
    ''' method.
    ''' </summary>
    Function wooCallsFromContainerOnly(ByVal jsString() As String) As String
        Dim xeroCallString As String = jsString(1)
        Dim prSess As New FentaZa.PeachReportService
        Dim reslt As String = prSess.prs_WooWebService(xeroCallString)
        Return reslt
    End Function

    Function shopifyCallsFromContainerOnly(ByVal jsString() As String) As String
        Dim xeroCallString As String = jsString(1)
        Dim prSess As New FentaZa.PeachReportService
        Dim reslt As String = prSess.prs_ShopifyWebService(xeroCallString)
        Return reslt
    End Function

    Function prs_generateABAFileContainerOnly(ByVal jsString() As String) As String

        ' Arrays passed ByVal still share their elements, so the caller's last argument is
        ' overwritten with exportFolder.
        jsString(jsString.Length - 1) = exportFolder

        Dim prSess As New FentaZa.PeachReportService
        Dim reslt As String = prSess.prs_generateABAExport(jsString, "")

        Return reslt

    End Function

    ''' <summary>
    ''' Returns "True" only if a PaymentSourceListing can be constructed. Any exception from the
    ''' constructor gives "False".
    ''' </summary>
    Function prs_checkPSLOK() As String
        Try
            Dim prSess As New FentaZa.PaymentSourceListing
        Catch ex As Exception
            Return "False"
        End Try
        Return "True"
    End Function

    Function prs_generateCSVFileContainerOnly(ByVal jsString() As String) As String
        Dim bytesCSVPDF() As Byte
        Dim errorMessage As String

        ' cmdArgs=prn_generateCSVFile~<strAction>~<reportID>~<filename>~<dataOriginGUID>

        Dim ReportAction As String = jsString(1)
        Dim reportID As String = jsString(2)
        Dim reportName As String = jsString(3)
        Dim dataOriginGUID As String = jsString(4)

        ' ReportAction becomes the file name, so "sales" gives exportFolder\sales.csv.
        Dim csvPath As String = exportFolder & "\" & ReportAction & ".csv"
        If Not isInsideFolder(exportFolder, csvPath) Then
            errorMessage = "!Failed to generate CSV"
            Return errorMessage
        End If

        Dim prSess As New FentaZa.PeachReportService

        bytesCSVPDF = Nothing

        bytesCSVPDF = prSess.createCSVBytes(Nothing, ReportAction, reportID, reportName, dataOriginGUID)

        ' An empty string tells the caller the CSV was created.
        errorMessage = ""
        If IsNothing(bytesCSVPDF) Then
            errorMessage = "!Failed to generate CSV"
            Return errorMessage
        End If
        ' ISO-8859-1 maps each byte to exactly one character, and the text is then re-encoded as
        ' UTF-8. For example, byte 0xE9 becomes "é" and is written as C3 A9.
        Dim Puctest As String = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(bytesCSVPDF)

        Dim s2 As New System.Text.UTF8Encoding

        Dim bytesCSVPDF2() As Byte = s2.GetBytes(Puctest)

        ' FileMode.Create replaces any existing file with the same name.
        Dim fs As New FileStream(csvPath, FileMode.Create)

        fs.Write(bytesCSVPDF2, 0, bytesCSVPDF2.Length)
        fs.Close()


        Return errorMessage
    End Function

    Private Function isInsideFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
        ' The trailing "\" stops a sibling folder such as "exports2" from matching the base
        ' "exports". GetFullPath resolves ".." segments first.
        Dim basePath As String = Path.GetFullPath(baseFolder & "\")
        Dim fullPath As String = Path.GetFullPath(filePath)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
