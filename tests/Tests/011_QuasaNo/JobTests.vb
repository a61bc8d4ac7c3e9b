' Jobs of 011's getFunction other than posting, on a data folder made from the schema.
Public Class QuasaNoJobTests

    <Fact>
    Public Sub LicenceCheckRefusesUnlicensedData()
        Dim st As New QuasaNoStore()
        Assert.Equal("!Incorrect licence number", st.F("checkv12licence", st.Dir, "pc1", "user1"))
    End Sub

    <Fact>
    Public Sub LicenceRenewalIsRefused()
        Dim st As New QuasaNoStore()
        st.Sql("update BusInfo set PBSCustCode='ACME1'")
        Assert.StartsWith("!Not Updated", st.F("updatev12licence", st.Dir, ""))
    End Sub

    <Fact>
    Public Sub GenericWriteThenRead()
        Dim st As New QuasaNoStore()
        st.Sql("update Customer set Phone='0299990000' where CustCode='C2'")
        Assert.Equal("0299990000", st.Value("select Phone from Customer where CustCode='C2'"))
        Assert.StartsWith("!", st.F("updatesql", "update NoSuchTable set x=1", st.Dir, "p"))
    End Sub

    <Fact>
    Public Sub LockBlocksWritesUntilUnlocked()
        Dim st As New QuasaNoStore()
        Assert.Equal("Success", st.F("lockdatabase", st.Dir, "LOCKWRITE", "optimise:admin", "600"))
        Assert.StartsWith("!Server Lock: optimise:admin", st.F("updatesql", "update Customer set Phone='1'", st.Dir, "p"))
        Assert.Equal("Success", st.F("unlockdatabase", st.Dir))
        st.Sql("update Customer set Phone='1'")
    End Sub

    <Fact>
    Public Sub RefreshDateReadsTheServerDate()
        Dim st As New QuasaNoStore()
        Assert.Equal("10/03/2026", st.F("refreshpbsdate", st.Dir))
    End Sub

    <Fact>
    Public Sub FileSizeOfTheData()
        Dim st As New QuasaNoStore()
        Assert.Equal(New IO.FileInfo(IO.Path.Combine(st.Dir, "pbs.mdb")).Length.ToString(), st.F("getfilesize", st.Dir, "pbs.mdb"))
    End Sub

    <Fact>
    Public Sub NoOldVersionRunning()
        Assert.Equal("False", New QuasaNoStore().F("detectv9process"))
    End Sub

End Class
