' The OleDb paths (Jet provider): 011's and 013's sign-in on pbsusers.mdb, and 011's run of a caller's SQL into a DataSet.
Public Class OleDbTests
    <Fact>
    Public Sub V12SignIn_FindsAUserAddedToPbsUsers()
        Dim st As New QuasaNoStore()
        st.Sql("INSERT INTO Users (Username, [Password], DataPath, InternalServerIP, ExternalServerIP) VALUES ('SHOP_ADMIN', 'secret', 'data', '127.0.0.1', '127.0.0.2')", "pbsusers.mdb")
        ' The sign-in reads the users file in the program's own folder.
        Dim users As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pbsusers.mdb")
        IO.File.Copy(st.Dir & "/pbsusers.mdb", users, True)
        Try
            Dim found As String = st.F("getv12user", "shop_admin", "secret", "true", "false")
            Assert.StartsWith("1~_UID~_Username~_", found)
            Assert.Contains("~_SHOP_ADMIN~_", found)
            Assert.Contains("~_******~_", found)
            Assert.Contains("~_127.0.0.2~_", found)
            Assert.Equal("!Invalid Username and Password", st.F("getv12user", "shop_admin", "wrong", "true", "false"))
            ' 013's page asks the same file with "?" parameters.
            Dim page As New Global.PeachOnlineServer.PeachOnlineServer()
            Assert.Contains("~_127.0.0.2~_", page.Getv12User("shop_admin", "secret", True, False))
            Assert.Equal("!Invalid Username and Password", page.Getv12User("shop_admin", "wrong", True, False))
        Finally
            IO.File.Delete(users)
        End Try
    End Sub

    <Fact>
    Public Sub GetCdx_RunsJetSqlWithADate()
        Dim st As New QuasaNoStore()
        st.F("updatepbsdatadx", "UID~_Part~_LastModified~|0~_P*1~_15/03/2024~|0~_PX~_15/03/2024~|0~_P*2~_15/01/2024", "Product", st.Dir, "pbs.mdb")
        ' The OleDb provider reads * as itself in LIKE; % is its wildcard.
        Assert.Equal("1~_Part~|1~_P*1", st.F("getcdx", "SELECT Part FROM Product WHERE LastModified > #2/1/2024# AND Part LIKE 'P*%'", st.Dir, "pbs.mdb"))
    End Sub
End Class
