' Builds a fresh data folder by running the schema script on a new temporary directory, and runs
' SQL statements against a database file through DAO.
Imports DAO = Microsoft.Office.Interop.Access.Dao

' A data folder made from the schema (011's Database/mkdata.sh), for the 001 and 003 tests.
Public Module DataFolder
    Public ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))

    Public Function Make() As String
        ' The N format gives the GUID as 32 digits without hyphens, so each call names a new
        ' folder.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "data" & Guid.NewGuid.ToString("N"))
        Dim p As Process = Process.Start(New ProcessStartInfo("sh", Root & "/011_QuasaNo/src/Database/mkdata.sh " & dir) With {.UseShellExecute = False})
        p.WaitForExit()
        Return dir
    End Function

    Public Sub Exec(file As String, ParamArray sql As String())
        Dim db As DAO.Database = New DAO.DBEngine().OpenDatabase(file)
        For Each s As String In sql
            db.Execute(s)
        Next
        db.Close()
    End Sub
End Module
