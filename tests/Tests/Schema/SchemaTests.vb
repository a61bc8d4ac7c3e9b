' The schema: 011 copies its tables from the pbz template, and master data entered through it reads back typed.
Public Class SchemaTests
    <Fact>
    Public Sub InitialiseThenCreatePbsTables_CopiesTheTemplateTables()
        Dim st As New QuasaNoStore()
        Assert.Equal("Success", st.F("initialisedatabases", st.Dir))
        Assert.False(IO.File.Exists(st.Dir & "/pbs.mdb"))
        ' The template path and the target path under the Optimise folder are given as two
        ' separate arguments.
        Assert.Equal("Success", st.F("createpbstables", st.Dir & "\pbz.mdb", st.Dir & "\Optimise\PBSNEW.MDB"))
        ' A leading 0 followed only by the column names shows the copied Product table has those
        ' columns but no rows.
        Assert.Equal("0~_Part~_Price1", st.F("getpbsdatadx", "SELECT Part, Price1 FROM Product", st.Dir & "\Optimise", "PBSNEW.MDB"))
        ' The run expects pbs.mdb to be missing after initialisedatabases and present again once
        ' recoverdatabases returns Success.
        Assert.Equal("Success", st.F("recoverdatabases", st.Dir))
        Assert.True(IO.File.Exists(st.Dir & "/pbs.mdb"))
    End Sub

    <Fact>
    Public Sub CustomerSupplierAndProducts_ReadBackTyped()
        Dim st As New QuasaNoStore()
        Dim dx As String = "UID~_CustCode~_Name~_Cashdisc~_Active~|0~_C9~_Acme Ltd~_2.5~_true" &
            "~~UID~_SuppCode~_Name~_CreateDate~_TaxInc~|0~_S9~_Supply Co~_15/03/2024~_false" &
            "~~UID~_Part~_Price1~_CreateDate~_Active~|0~_N1~_1.5~_01/02/2024~_true~|0~_N2~_0.25~_~_true~|0~_N3~_~_~_false"
        ' The three blocks split by ~~ pair in order with the three table names; inside each block
        ' ~| separates the header from each row.
        Assert.Equal("Success", st.F("updatepbsdatadx", dx, "Customer~~Supplier~~Product", st.Dir, "pbs.mdb"))
        Assert.Equal("1~_CustCode~_Cashdisc~_Active~|DataType~_10~_7~_1~|0~_C9~_2.5~_True",
                     st.F("getpbsdatadx", "SELECT CustCode, Cashdisc, Active FROM Customer WHERE CustCode = 'C9'", st.Dir, "pbs.mdb", "0", "true"))
        Assert.Equal("1~_SuppCode~_CreateDate~_TaxInc~|DataType~_10~_8~_1~|0~_S9~_15/03/2024~_False",
                     st.F("getpbsdatadx", "SELECT SuppCode, CreateDate, TaxInc FROM Supplier WHERE SuppCode = 'S9'", st.Dir, "pbs.mdb", "0", "true"))
        ' Passing 0 and true adds a DataType row; N3's blank Price1 reads back as 0 while blank
        ' dates stay empty, and true and false come back as True and False.
        Assert.Equal("3~_Part~_Price1~_CreateDate~_Active~|DataType~_10~_7~_8~_1~|0~_N1~_1.5~_01/02/2024~_True~|1~_N2~_0.25~_~_True~|2~_N3~_0~_~_False",
                     st.F("getpbsdatadx", "SELECT Part, Price1, CreateDate, Active FROM Product WHERE Part LIKE 'N*' ORDER BY Part", st.Dir, "pbs.mdb", "0", "true"))
    End Sub
End Class
