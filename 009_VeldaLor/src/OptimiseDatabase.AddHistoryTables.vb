Option Compare Text

Partial Public Class OptimiseDatabase
#Region " Task Params"
    Public _DatabaseName As String
    Public _Server As String
    Public _SQLToolsPath As String
    Public _DataPath As String
    Public _ReportProgress As System.Windows.Forms.Label
#End Region

#Region " Global Work Stuff"
#End Region

#Region " AddHistoryTables"

    Public currentYearEndDate As Date
    Public firstFileHistoryDate As String
    Private Async Function AddHistoryTables(taskState As Object) As Task(Of String)

        ' Inclusive range; if the file history year precedes the start year, nothing is added and
        ' "Success" returns.
        For i = Year(_dbdate) - 5 To Year(_FileHistoryDate)
            If Not Await FileHistoryYears(i, taskState) Then Return errorMessage
            ' Str gives a leading space for positive numbers; Trim removes it, e.g. "Pbst2019", the
            ' name initialiseHistoryDatabases gives the year's file.
            historyFileList.Add("Pbst" & Trim(Str(i)))
        Next i

        Return "Success"

    End Function

#End Region
End Class
