' Calls the catalogue jobs through the store's F entry and checks the rows they return. The
' constructor starts the web host, points the generated web-service setting at the host's
' catalogue path and writes two login ini files into the base directory, all before a test runs.
' Row lists use ~| between rows, with a leading row before the data rows. Rows fails on any result
' that begins with !.
Imports System.IO

' 010/011: the parts-catalogue jobs (getoscar*dx) through 011's getFunction and its catalogue client,
' against the catalogue stand-in (stubs/CatalogueServer) on the web host, in-process and through 013's page; OWS.ini names catalogue user 101.
Public Class CatalogueJobTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets a fresh store.
    ''' </summary>
    Private ReadOnly st As New QuasaNoStore()

    Public Sub New()
        WebHost.EnsureStarted()
        ' Rewrites the service URL in the settings object at run time so the client calls the web
        ' host's catalogue endpoint.
        QuasaNo.My.MySettings.Default("QuasaNo_DrariLor_TeltenixASPwebservice") = "http://" & WebHost.Address & "/catalogue/dataservice.asmx"
        ' Both ini files are rewritten on every construction; OWS.ini names user 101 with account
        ' ACC1, OWS_2.ini user 102 with ACC2.
        File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OWS.ini"), {"user=101", "pwd=demo101", "account=ACC1"})
        File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OWS_2.ini"), {"user=102", "pwd=demo102", "account=ACC2"})
    End Sub

    Private Function Rows(dx As String) As String()
        ' A leading ! marks an error result, and the result itself becomes the assertion message.
        Assert.False(dx.StartsWith("!"), dx)
        ' Splits on ~| and keeps empty entries, so the length is the leading row plus one per data
        ' row.
        Return dx.Split({"~|"}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub VehiclesNarrowDownToDetails()
        ' Three rows are the leading row plus two engines for the make.
        Assert.Equal(3, Rows(st.F("getoscarvehiclesdx", "engine", "Toyota", "", "", "", "")).Length)
        ' The last argument narrows the search to one engine, leaving a single detail row.
        Dim det() As String = Rows(st.F("getoscarvehiclesdx", "details", "Toyota", "RAV4", "2015", "", "2.5L 2AR-FE"))
        Assert.Equal(2, det.Length)
        Assert.Contains("4D Wagon AWD", det(1))
        Assert.Contains("2013-2018", det(1))
    End Sub

    <Fact>
    Public Sub GroupsListTheirSubgroups()
        Assert.Contains("11:Brake Pads,12:Brake Rotors", st.F("getoscargroupsdx", ""))
        Assert.Contains("Disc Brake Pads", st.F("getoscargroupsubcatdx", "", ""))
    End Sub

    <Fact>
    Public Sub VinAndPlateFindTheVehicle()
        Dim vin() As String = Rows(st.F("getoscarvindx", "JTMBFREV0AB123456"))
        Assert.Equal(2, vin.Length)
        Assert.Contains("Toyota RAV4 ASA44R 2.5L 2AR-FE 2013-2018, 4D Wagon AWD", vin(1))
        Assert.Contains("Ranger", st.F("getoscarregodx", "XYZ 789", "VIC", "AU"))
        ' An inactive plate yields an error message that starts with !, not a row list.
        Assert.Equal("!Not Activated – contact Renneza for more info...", st.F("getoscarregodx", "XYZ789_2", "VIC", "AU"))
    End Sub

    <Fact>
    Public Sub VehicleGroupsAndPictureSize()
        ' Four rows: the leading row and three subgroups for vehicle 3.
        Dim subs() As String = Rows(st.F("getoscarvehiclegroupsdx", "3"))
        Assert.Equal(4, subs.Length)
        Assert.Contains("800", st.F("getoscarpicdimdx", "502"))
        ' A non-numeric picture ID gives an error result.
        Assert.StartsWith("!", st.F("getoscarpicdimdx", "abc"))
    End Sub

    <Fact>
    Public Sub VehiclePartsThroughTheWebHostCarryStorePricesAndHideFluidsAndHiddenBrands()
        ' Brand DBA is marked as not shown online before the parts query runs.
        st.Sql("insert into Brand (Code, Name, DisplayOnline) values ('DBA', 'DBA', false)")
        ' 013's page on PEACH_PORT: 011 there asks the catalogue its web.config names (webhost.sh sets the port).
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OWS.ini"), If(Environment.GetEnvironmentVariable("PEACH_RUN"), st.Root & "/run/web") & "/sites/peachonline/OWS.ini", True)
        ' f selects the job and lcn the store folder; the other keys go as empty strings, 0 or
        ' False.
        Dim parts As String = New PeachOnlineServer.PeachOnlineServer().getServerDataDX(WebHost.Address, "f=getoscarvehiclepartsdx&v=1&r=0&s=0&lcn=" & st.Dir & "&m=&i=False&c=&sc=&sv=&g=&gr=False&h=&d=0&mpg=False&x=False")
        Dim r() As String = Rows(parts)
        Assert.Equal(3, r.Length)
        Assert.DoesNotContain("P4", parts)
        Assert.DoesNotContain("P2", parts)
        Assert.Contains("P1", r(1))
        ' ~_20 after P1 is the store price of 20 on that part's row.
        Assert.Contains("~_20", r(1))
    End Sub

    <Fact>
    Public Sub PolPartsReadTheReferenceFile()
        ' The r selector writes into the reference database, and getpolpartsdx is given the same r
        ' to read from it.
        st.Sql("insert into RefPart (Part, BarCode, SKU, Brand, MfgCode) values ('RP1', '93001', 'S1', 'BOS', 'M1')", "r")
        Dim r() As String = Rows(st.F("getpolpartsdx", "select * from RefPart where Part='RP1'", st.Dir, "r", "", ""))
        Assert.Equal(2, r.Length)
        Assert.Contains("93001", r(1))
    End Sub
End Class
