Imports System.IO
Imports QuasaNo

' A data folder made from 011's schema (src/Database/mkdata.sh) holding made-up store data:
' two customers, three products and a supplier. The engine is called as 013 calls it.
Public Class QuasaNoStore
    Public ReadOnly Dir As String, Root As String

    Public Sub New()
        Dir = Path.Combine(Path.GetTempPath(), "quasano-" & Guid.NewGuid().ToString("N"))
        Root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "011_QuasaNo/src/Database/mkdata.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        Process.Start("sh", Path.Combine(Root, "011_QuasaNo/src/Database/mkdata.sh") & " " & Dir).WaitForExit()
        Sql("update Info set Name='Acme Parts', PbsDate=#10/Mar/2026#, LicDate=#10/Mar/2027#, Licence=12345678")
        Sql("update GLInfo set GLDirectUpdate=false")
        Sql("insert into Supplier (SuppCode, [Name]) values ('SUP1', 'Parts Wholesale')")
        Sql("insert into Customer (CustCode, [Name]) values ('C1', 'Jo Smith')")
        Sql("insert into Customer (CustCode, [Name]) values ('C2', 'Bay Garage')")
        For Each p In {"P1", "P2", "P3"}
            Sql("insert into Product (Part, Descr, Price1, CurrCost) values ('" & p & "', 'Part " & p & "', 20, 10)")
        Next
    End Sub

    Public Function F(ParamArray rp() As String) As String
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Return New JalneRio().getFunction(rp)
    End Function

    Public Function Sql(s As String, Optional db As String = "p") As String
        Dim r As String = F("updatesql", s, Dir, db)
        Assert.Equal("Success", r)
        Return r
    End Function

    ' First column of the first row of a query, through getdx.
    Public Function Value(s As String, Optional db As String = "p") As String
        Dim rows() As String = F("getdx", s, Dir, db).Split({"~|"}, StringSplitOptions.None)
        Return rows(1).Split({"~_"}, StringSplitOptions.None)(1)
    End Function

    ' A transaction text as the clients send it: header row, values row, then the stock lines.
    Public Shared Function Dx(header As String, values As String, lineHeader As String, ParamArray lines() As String) As String
        Return header & "~|" & values & "~~" & lineHeader & "~|" & String.Join("~|", lines)
    End Function
End Class
