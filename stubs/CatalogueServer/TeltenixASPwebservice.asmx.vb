' Stand-in for the parts-catalogue service (an outside server the code base does not hold).
' It answers the operations 011's catalogue client calls (QuasaNo.DrariLor.TeltenixASPwebservice) from
' catalogue.xml beside it: users, vehicles, number plates, part groups, subgroups and the parts fitting each vehicle.
' A call whose user, code and account match no user in the file is refused with a SOAP fault.
Imports System.Web.Services
Imports System.Web.Services.Protocols

<WebService(Namespace:="http://teltenix.com.au/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class TeltenixASPwebservice
    Inherits WebService

    Private Shared Function Catalogue() As DataSet
        Dim ds As New DataSet
        ds.ReadXml(IO.Path.Combine(Web.HttpRuntime.AppDomainAppPath, "catalogue.xml"))
        Return ds
    End Function

    Private Shared Function Q(s As String) As String
        Return Replace(s & "", "'", "''")
    End Function

    Private Shared Function FindUser(ds As DataSet, userId As Integer, authCode As String, account As String) As DataRow
        Dim r() As DataRow = ds.Tables("User").Select("userid = '" & userId & "' AND authcode = '" & Q(authCode) & "' AND account = '" & Q(account) & "'")
        Return If(r.Length = 0, Nothing, r(0))
    End Function

    Private Shared Function Open(userId As Integer, authCode As String, account As String) As DataSet
        Dim ds As DataSet = Catalogue()
        If FindUser(ds, userId, authCode, account) Is Nothing Then Throw New SoapException("Invalid user or authorisation code", SoapException.ClientFaultCode)
        Return ds
    End Function

    ' A table of the given columns (in that order) holding those columns of the rows.
    Private Shared Function Pick(name As String, rows As IEnumerable(Of DataRow), ParamArray cols() As String) As DataTable
        Dim t As New DataTable(name)
        For Each c In cols : t.Columns.Add(c) : Next
        For Each r In rows
            t.Rows.Add(cols.Select(Function(c) r(c)).ToArray)
        Next
        Return t
    End Function

    Private Shared Function Fits(part As DataRow, vehicleId As Integer) As Boolean
        Return CStr(part("vehicles")).Split(","c).Any(Function(v) Val(v) = vehicleId)
    End Function

    Private Shared Function Vehicles(rows As IEnumerable(Of DataRow)) As DataTable
        Dim t As DataTable = Pick("Vehicles", rows, "vehicleid", "make", "model", "series", "engine", "details", "year")
        t.Columns("year").ColumnName = "yearrange"
        Return t
    End Function

    Private Shared Function Two(a As DataTable, b As DataTable) As DataSet
        Dim ds As New DataSet("Catalogue")
        ds.Tables.Add(a)
        ds.Tables.Add(b)
        Return ds
    End Function

    ' Vehicles whose VIN prefix begins the VIN sent.
    <WebMethod()>
    Public Function AdvancedVinC(UserId As Integer, AuthCode As String, VinString As String, Make As String, Model As String, SubModel As String, year As String, cc As String, engineCode As String, Chassis As String, Series As String, CallingIp As String, UserCookie As String, UserAccount As String) As DataSet
        Dim ds As DataSet = Open(UserId, AuthCode, UserAccount)
        Dim rows = ds.Tables("Vehicle").Rows.Cast(Of DataRow).Where(Function(v) VinString.ToUpper.StartsWith(CStr(v("vin")).ToUpper))
        Dim res As New DataSet("Catalogue")
        res.Tables.Add(Vehicles(rows))
        Return res
    End Function

    ' Make, model, year, series or engine values (ReturnField) of the vehicles matching the choices so far;
    ' "details" gives one row per vehicle with its year range and body details.
    <WebMethod()>
    Public Function VehicleQueryC(UserId As Integer, AuthCode As String, ReturnField As String, make As String, Model As String, Year As String, SeriesChassis As String, Engine As String, AU As Boolean, NZ As Boolean, JD As Boolean, US As Boolean, PA As Boolean, LC As Boolean, MC As Boolean, HC As Boolean, ChassisCheck As Boolean, SeriesCheck As Boolean, UseFiller As Boolean, CallingIp As String, UserCookie As String, UserAccount As String) As DataSet
        Dim ds As DataSet = Open(UserId, AuthCode, UserAccount)
        Dim want As New Dictionary(Of String, String) From {{"make", make}, {"model", Model}, {"series", SeriesChassis}, {"engine", Engine}}
        Dim rows = ds.Tables("Vehicle").Rows.Cast(Of DataRow).Where(Function(v) want.All(Function(w) w.Value & "" = "" OrElse LCase(v(w.Key)) = LCase(w.Value)))
        If Year & "" <> "" Then rows = rows.Where(Function(v) Val(Year) >= Val(Split(v("year"), "-")(0)) AndAlso Val(Year) <= Val(Split(v("year") & "-" & v("year"), "-")(1)))
        Dim field As String = LCase(ReturnField)
        Dim t As New DataTable("VehicleQuery")
        Dim res As New DataSet("Catalogue")
        res.Tables.Add(t)
        If field = "details" Then
            t.Columns.Add("vehicleid")
            t.Columns.Add("details")
            For Each v In rows : t.Rows.Add(v("vehicleid"), v("details")) : Next
            Return res
        End If
        If Not ds.Tables("Vehicle").Columns.Contains(field) OrElse field = "vin" Then Throw New SoapException("Unknown return field " & ReturnField, SoapException.ClientFaultCode)
        Dim values As New SortedSet(Of String)
        For Each v In rows
            If field = "year" Then
                Dim yr() As String = Split(v("year") & "-" & v("year"), "-")
                For y As Integer = Val(yr(0)) To Val(yr(1)) : values.Add(y.ToString) : Next
            Else
                values.Add(v(field))
            End If
        Next
        t.Columns.Add(field)
        For Each s In values : t.Rows.Add(s) : Next
        Return res
    End Function

    ' Whether the user may look vehicles up by number plate.
    <WebMethod()>
    Public Function VehicleByLicencePlateApermission(UserId As Integer, AuthCode As String, UserAccount As String) As Boolean
        Dim u As DataRow = FindUser(Catalogue(), UserId, AuthCode, UserAccount)
        Return u IsNot Nothing AndAlso LCase(u("rego")) = "true"
    End Function

    ' The vehicle registered under a plate in a state (spaces and case in the plate do not count).
    <WebMethod()>
    Public Function VehicleByLicencePlateA(UserId As Integer, AuthCode As String, State As String, Country As String, Licenceplate As String, AcceptCharge As Integer, CallingIP As String, UserCookie As String, UserAccount As String) As DataSet
        If Not VehicleByLicencePlateApermission(UserId, AuthCode, UserAccount) Then Throw New SoapException("No permission for plate searches", SoapException.ClientFaultCode)
        Dim ds As DataSet = Catalogue()
        Dim plate As String = Replace(Licenceplate & "", " ", "").ToUpper
        Dim ids = ds.Tables("Plate").Rows.Cast(Of DataRow).Where(Function(p) CStr(p("plate")).ToUpper = plate AndAlso (State & "" = "" OrElse LCase(p("state")) = LCase(State))).Select(Function(p) CStr(p("vehicleid"))).ToList
        Dim res As New DataSet("Catalogue")
        res.Tables.Add(Vehicles(ds.Tables("Vehicle").Rows.Cast(Of DataRow).Where(Function(v) ids.Contains(CStr(v("vehicleid"))))))
        Return res
    End Function

    ' Table 0: all part groups (description, partgroup); table 1: all subgroups (partgroup, subgroup, description).
    <WebMethod()>
    Public Function PartGroupsSubGroupsC(UserId As Integer, AuthCode As String, CallingIP As String, UserCookie As String, UserAccount As String) As DataSet
        Dim ds As DataSet = Open(UserId, AuthCode, UserAccount)
        Return Two(Pick("PartGroups", ds.Tables("PartGroup").Rows.Cast(Of DataRow), "description", "partgroup"),
                   Pick("SubGroups", ds.Tables("SubGroup").Rows.Cast(Of DataRow), "partgroup", "subgroup", "description"))
    End Function

    ' The same, limited to the groups and subgroups holding parts that fit the vehicle.
    <WebMethod()>
    Public Function PartGroupsSubGroupsVehicleC(UserId As Integer, AuthCode As String, VehicleID As Integer, CallingIP As String, UserCookie As String, UserAccount As String) As DataSet
        Dim ds As DataSet = Open(UserId, AuthCode, UserAccount)
        Dim parts = ds.Tables("Part").Rows.Cast(Of DataRow).Where(Function(p) Fits(p, VehicleID)).ToList
        Return Two(Pick("PartGroups", ds.Tables("PartGroup").Rows.Cast(Of DataRow).Where(Function(g) parts.Any(Function(p) p("partgroup") = g("partgroup"))), "description", "partgroup"),
                   Pick("SubGroups", ds.Tables("SubGroup").Rows.Cast(Of DataRow).Where(Function(g) parts.Any(Function(p) p("partgroup") = g("partgroup") AndAlso p("subgroup") = g("subgroup"))), "partgroup", "subgroup", "description"))
    End Function

    ' The subcategories the parts of each group and subgroup fall in.
    <WebMethod()>
    Public Function PartGroupsSubGroupsSubcatC(UserId As Integer, AuthCode As String, CallingIP As String, UserCookie As String, UserAccount As String) As DataSet
        Dim ds As DataSet = Open(UserId, AuthCode, UserAccount)
        Dim t As DataTable = Pick("Subcats", ds.Tables("Part").Rows.Cast(Of DataRow), "partgroup", "subgroup", "subcatdescription")
        Dim res As New DataSet("Catalogue")
        res.Tables.Add(t.DefaultView.ToTable("Subcats", True, "partgroup", "subgroup", "subcatdescription"))
        Return res
    End Function

    ' The parts fitting the vehicle in a group and subgroup (0 = any).
    <WebMethod()>
    Public Function PartsListC(UserId As Integer, AuthCode As String, VehicleID As Integer, PartGroup As Integer, SubGroup As Integer, Layout As Integer, CallingIP As String, UserCookie As String, UserAccount As String) As DataSet
        Dim ds As DataSet = Open(UserId, AuthCode, UserAccount)
        Dim rows = ds.Tables("Part").Rows.Cast(Of DataRow).Where(Function(p) Fits(p, VehicleID) AndAlso (PartGroup = 0 OrElse Val(p("partgroup")) = PartGroup) AndAlso (SubGroup = 0 OrElse Val(p("subgroup")) = SubGroup))
        Dim res As New DataSet("Catalogue")
        res.Tables.Add(Pick("Parts", rows, "partid", "PartNo", "description", "BrandNotes", "BarCode", "SKU", "AAPI", "subcatdescription", "partgroup", "subgroup"))
        Return res
    End Function

    ' Table 0: whether the part was found; table 1: its picture and the picture's size.
    <WebMethod()>
    Public Function GetPicDimC(UserId As Integer, AuthCode As String, PartId As Integer, CallingIp As String, UserCookie As String, UserAccount As String) As DataSet
        Dim ds As DataSet = Open(UserId, AuthCode, UserAccount)
        Dim rows = ds.Tables("Part").Rows.Cast(Of DataRow).Where(Function(p) Val(p("partid")) = PartId AndAlso p("picture") & "" <> "").ToList
        Dim status As New DataTable("Status")
        status.Columns.Add("partid")
        status.Columns.Add("found")
        status.Rows.Add(PartId, rows.Count > 0)
        Return Two(status, Pick("Pictures", rows, "partid", "picture", "width", "height"))
    End Function
End Class
