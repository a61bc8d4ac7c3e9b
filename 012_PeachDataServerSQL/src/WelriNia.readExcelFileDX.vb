' Turns one worksheet of a spreadsheet file into a single delimited string, with cells joined by
' "~_" and rows by "~|", and logs each failure and returns its message prefixed with "!". GetXDX
' takes such a string, rebuilds a DataSet from it, passes that with the database, table and index
' names to GetXDS, and encodes the returned DataSet back into the same string form.
Imports System.Reflection
Imports GemBox.Spreadsheet

Partial Public Class WelriNia

#Region "Data Functions"

#Region "File Upload New"

    'NEW Process Excel files - comments don't like dataset stuff - too much overhead
    Friend Function readExcelFileDX(ByVal fileName As String, Optional ByVal sheetName As String = "") As String
        ' The license is set on every call, before the file is loaded.
        GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")

        Dim ef As ExcelFile = Nothing

        Try

            Dim line As String = ""
            Dim DXfile As String = ""
            ef = ExcelFile.Load(fileName)
            Dim ew As ExcelWorksheet
            ' An empty sheet name selects the first worksheet.
            If sheetName = "" Then
                ew = ef.Worksheets(0)
            Else
                ew = ef.Worksheets(sheetName)
            End If
            For Each ewr As ExcelRow In ew.Rows
                line = ""
                Dim firstCell As Boolean = True
                For Each ewc As ExcelCell In ewr.AllocatedCells
                    ' A separator is added before every cell except the first, so empty cells
                    ' keep their column positions.
                    If Not firstCell Then
                        line &= "~_"
                    End If
                    firstCell = False
                    If ewc.ValueType <> CellValueType.Null Then
                        ' For example, the cells "A", empty and 5 give "A~_~_5", and two rows join
                        ' as "row1~|row2".
                        line &= ewc.Value
                    Else
                        line = line & ""
                    End If
                Next
                ' Empty rows before the first non-empty row add no row marker.
                If DXfile > "" Then
                    DXfile &= "~|"
                End If
                DXfile &= line
            Next
            Return DXfile

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' The leading "!" lets callers tell an error message from data.
            Return "!" & ex.Message
        End Try
    End Function

    Friend Function GetXDX(ByVal dxData As String, ByVal db As String, ByVal TableName As String _
                           , ByVal Index1 As String, ByVal Index2 As String) As String
        Dim dsData As New DataSet
        dsData = CreateDataSetFromDX(dxData)
        Dim dsReturn As DataSet = GetXDS(dsData, db, TableName, Index1, Index2)
        Dim rDX As String = CreateDXFromDataSet(dsReturn)
        Return rDX
    End Function

#End Region

#End Region

End Class
