Imports GemBox.Spreadsheet

''' <summary>
''' The result of an Excel report routine: the workbook and "Success" or "!" and the error.
''' </summary>
Public Class Xitem
    Public xEF As ExcelFile
    Public xResult As String
End Class
