Imports Microsoft.Office.Interop.Access.Dao
Public Class DaoScratchTmp2
    Private Shared Function Dir() As String
        Dim d = IO.Path.Combine(IO.Path.GetTempPath(), "daoscr-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function
    Private Shared Function V(db As Database, sql As String) As String
        Dim rs = db.OpenRecordset(sql)
        Dim r = If(rs.EOF, "EOF", CStr(rs.Fields(0).Value & ""))
        rs.Close()
        Return r
    End Function

    <Fact>
    Public Sub TwoFilesOneTransaction()
        Dim d = Dir()
        Dim e As New DBEngine()
        Dim a = e.CreateDatabase(d & "\A.mdb", "")
        Dim b = e.CreateDatabase(d & "\B.mdb", "")
        a.Execute("CREATE TABLE T (x LONG, n TEXT(10))")
        b.Execute("CREATE TABLE T (x LONG, n TEXT(10))")
        b.Execute("CREATE TABLE U (x LONG)")
        a.Execute("INSERT INTO T (x, n) VALUES (1, 'a')")
        b.Execute("INSERT INTO T (x, n) VALUES (2, 'b')")
        Assert.Equal("a", V(a, "SELECT n FROM T"))
        Assert.Equal("b", V(b, "SELECT n FROM T"))
        e.BeginTrans()
        Dim rs = b.OpenRecordset("T") : rs.AddNew() : rs.Fields("x").Value = 3 : rs.Fields("n").Value = "c" : rs.Update()
        Assert.Equal("2", V(a, "SELECT count(*) FROM T IN '" & d & "\b.mdb'"))
        a.Execute("UPDATE T IN '" & d & "/B.mdb' SET n = 'z' WHERE x = 2")
        Assert.Equal("z", V(b, "SELECT n FROM T WHERE x = 2"))
        e.Rollback()
        Assert.Equal("b", V(b, "SELECT n FROM T WHERE x = 2"))
        Assert.Equal("1", V(b, "SELECT count(*) FROM T"))
        ' close A while B stays open, reopen A
        a.Close()
        Assert.Equal("1", V(b, "SELECT count(*) FROM T"))
        a = e.OpenDatabase(d & "/a.MDB")
        Assert.Equal("a", V(a, "SELECT n FROM T"))
        ' DDL and TableDefs on the second file
        Dim td = b.CreateTableDef("W") : td.Fields.Append(td.CreateField("k", DataTypeEnum.dbText, 5)) : b.TableDefs.Append(td)
        Assert.Equal(3, b.TableDefs.Count)
        Assert.Equal(1, a.TableDefs.Count)
        b.Execute("SELECT * INTO T2 FROM T")
        Assert.Equal("1", V(b, "SELECT count(*) FROM T2"))
        b.Execute("DROP TABLE T2")
        b.Execute("CREATE INDEX ix ON T (x)")
        Dim t = b.OpenRecordset("T") : t.Index = "ix" : t.Seek("=", 2)
        Assert.False(t.NoMatch)
        a.Close() : b.Close()
        ' compact while nothing is open
        e.CompactDatabase(d & "\B.mdb", d & "\B2.mdb")
        Dim b2 = e.OpenDatabase(d & "\B2.mdb")
        Assert.Equal("1", V(b2, "SELECT count(*) FROM T"))
        b2.Close()
    End Sub

    <Fact>
    Public Sub ManyFiles()
        Dim d = Dir()
        Dim e As New DBEngine()
        Dim dbs As New List(Of Database)
        For i = 1 To 14
            Dim x = e.CreateDatabase(d & "\f" & i & ".mdb", "")
            x.Execute("CREATE TABLE T (x LONG)")
            x.Execute("INSERT INTO T (x) VALUES (" & i & ")")
            dbs.Add(x)
        Next
        e.BeginTrans()
        For i = 1 To 14
            dbs(i - 1).Execute("UPDATE T SET x = x + 100")
        Next
        e.CommitTrans()
        For i = 1 To 14
            Assert.Equal(CStr(100 + i), V(dbs(i - 1), "SELECT x FROM T"))
        Next
        For Each x In dbs : x.Close() : Next
        ' dropped without Close: the slots come back
        For i = 1 To 12
            Dim x = e.OpenDatabase(d & "\f" & i & ".mdb")
            Assert.Equal(CStr(100 + i), V(x, "SELECT x FROM T"))
        Next
        For i = 1 To 12
            Dim x = e.OpenDatabase(d & "\f" & i & ".mdb")
            x.Close()
        Next
    End Sub
End Class
