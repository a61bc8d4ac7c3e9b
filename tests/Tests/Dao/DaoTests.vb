' 011's own DAO code on the SQLite engine: Seek on an index, new and edited rows, a joined UPDATE, #date# SQL and SELECT … INTO.
Public Class DaoTests
    <Fact>
    Public Sub AddProductsFromRefFile_SeeksThePartAndAddsTheMissingOne()
        Dim st As New QuasaNoStore()
        st.Sql("INSERT INTO RefPart (Part, [Desc], Cost, PriceA, AAPI) VALUES ('p1', 'Bolt', 1, 2, 'AB1')~|" &
               "INSERT INTO RefPart (Part, [Desc], Cost, PriceA, AAPI) VALUES ('new-9', 'New thing', 3.5, 7.25, 'AB9')", "pbsref.mdb")
        ' The new product's counter is known before its Update, as Jet gives it at AddNew.
        Assert.Equal("2~_refuid~_part~_partuid~_~|1~_1~_P1~_1~_~|2~_2~_new-9~_4~_", st.F("addproductsfromreffile", "1,2", st.Dir))
        st.F("addproductsfromreffile", "1,2", st.Dir)
        Assert.Equal("1~_Part~_Descr~_Price1~_TaxCode~_CompressedPart~|0~_new-9~_New thing~_7.25~_G~_NEW9",
                     st.F("getpbsdatadx", "SELECT Part, Descr, Price1, TaxCode, CompressedPart FROM Product WHERE UID = 4", st.Dir, "pbs.mdb"))
        Assert.Equal("3", st.Value("SELECT Count(*) FROM ProdAlt"))
    End Sub

    <Fact>
    Public Sub ProdStatJoinedUpdate_TakesEachPartsMonth()
        Dim st As New QuasaNoStore()
        st.Sql("INSERT INTO ProdGrph (Part, [Month], [Year], SalesQty) VALUES ('P1', 1, 2024, 7)~|INSERT INTO ProdGrph (Part, [Month], [Year]) VALUES ('P2', 1, 2024)")
        ' GenerateProdStat24SQL's statements: Jet's INSERT … SELECT fills the fields by name.
        st.Sql("insert into prodstat select prodgrph.part from prodgrph left join prodstat on prodstat.part = prodgrph.part where isnull(prodstat.part) ")
        st.Sql("update prodstat inner join prodgrph on prodgrph.part=prodstat.part SET  prodstat.u1= IIF (prodgrph.[month] + prodgrph.[year]*12 = 24289" &
               " and isnull(prodgrph.[salesqty]) = false,prodgrph.[salesqty],0) where( prodgrph.[month]+prodgrph.[year]*12)  >=24265")
        Assert.Equal("2~_Part~_u1~|0~_P1~_7~|1~_P2~_0", st.F("getpbsdatadx", "SELECT Part, u1 FROM ProdStat ORDER BY Part", st.Dir, "pbs.mdb"))
    End Sub

    <Fact>
    Public Sub EditedProduct_IsFoundByItsDate()
        Dim st As New QuasaNoStore()
        Assert.Equal("Success", st.F("updatepbsdatadx", "UID~_Price1~_LastModified~_Descr~|1~_2.75~_15/03/2024~_Bolt", "Product", st.Dir, "pbs.mdb"))
        ' Jet's & takes Null as "".
        Assert.Equal("1~_PD~_Price1~|0~_P1 Bolt~_2.75", st.F("getpbsdatadx", "SELECT Part & ' ' & Descr AS PD, Price1 FROM Product WHERE LastModified >= #03/01/2024# AND LastModified < #1-Apr-2024#", st.Dir, "pbs.mdb"))
        Assert.Equal("P2 ", st.Value("SELECT Part & ' ' & Location FROM Product WHERE Part = 'P2'"))
    End Sub

    <Fact>
    Public Sub MadeTableCopy_KeepsTheAutoNumber()
        Dim st As New QuasaNoStore()
        ' A rebuild's copy of a table into a new file (003 OptimiseDatabase), then a new customer there.
        st.Sql("SELECT [Customer].* INTO [Customer] IN '" & st.Dir & "\PBS40.MDB'  FROM [Customer]")
        st.Sql("INSERT INTO Customer (CustCode, [Name]) VALUES ('C3', 'New Customer')", "pbs40.mdb")
        Assert.Equal("3", st.Value("SELECT UID FROM Customer WHERE CustCode = 'C3'", "pbs40.mdb"))
    End Sub
End Class
