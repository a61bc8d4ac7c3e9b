' A SOAP proxy for the renneza service on the suite's web host. Each public function packs its
' arguments, in declared order, into an object array for SoapHttpClientProtocol.Invoke, named by
' the operation, and returns the reply's first value converted to the declared type. The
' constructor starts the host if it is not answering and points Url at the ASMX page, so a new
' client is ready to call; Url can still be changed afterwards, as the DAO test class does. The
' binding attribute puts every operation in the tempuri.org namespace.
Imports System.Web.Services
Imports System.Web.Services.Protocols

' The trading partner's SOAP client for 006's RennezaService.asmx on the web host (the operations the tests call).
<WebServiceBinding(Name:="RennezaServiceSoap", [Namespace]:="http://tempuri.org/")>
Public Class RennezaClient
    Inherits SoapHttpClientProtocol

    ''' <summary>
    ''' Making a client can start the host process, so construction blocks until the host answers or
    ''' EnsureStarted's assertion fails.
    ''' </summary>
    Public Sub New()
        WebHost.EnsureStarted()
        Url = "http://" & WebHost.Address & "/renneza/RennezaService.asmx"
    End Sub

    ''' <summary>
    ''' Invoke returns an Object array; taking element 0 and returning it as Boolean relies on a
    ''' late conversion, which needs Option Strict Off.
    ''' </summary>
    <SoapDocumentMethod()> Public Function GetStatus(AccessCode As String) As Boolean
        Return Invoke("GetStatus", {AccessCode})(0)
    End Function
    ''' <summary>
    ''' An empty argument array sends the operation with no parameters.
    ''' </summary>
    <SoapDocumentMethod()> Public Function GetStockOption() As Boolean
        Return Invoke("GetStockOption", {})(0)
    End Function
    <SoapDocumentMethod()> Public Function GetRRPOption() As String
        Return Invoke("GetRRPOption", {})(0)
    End Function
    ''' <summary>
    ''' The DataTable and DataSet results are rebuilt by the SOAP serializer from the reply body.
    ''' </summary>
    <SoapDocumentMethod()> Public Function GetCustomer(AccessCode As String, CustStr As String) As DataTable
        Return Invoke("GetCustomer", {AccessCode, CustStr})(0)
    End Function
    <SoapDocumentMethod()> Public Function availabilityrequest(AccessCode As String, ReqDS As DataSet) As DataSet
        Return Invoke("availabilityrequest", {AccessCode, ReqDS})(0)
    End Function
    ''' <summary>
    ''' The array order must match this parameter order, because Invoke pairs values with the
    ''' method's parameters by position.
    ''' </summary>
    <SoapDocumentMethod()> Public Function PartnoSearch(AccessCode As String, CustomerID As String, PartNoStr As String, PartNoPartial As Boolean, DescriptionStr As String, DescriptionPartial As Boolean) As DataSet
        Return Invoke("PartnoSearch", {AccessCode, CustomerID, PartNoStr, PartNoPartial, DescriptionStr, DescriptionPartial})(0)
    End Function
    <SoapDocumentMethod()> Public Function SKUSearch(AccessCode As String, CustomerID As String, SKUStr As String) As DataSet
        Return Invoke("SKUSearch", {AccessCode, CustomerID, SKUStr})(0)
    End Function
    ''' <summary>
    ''' DeliveryAddress goes over as a string array; the tests pass three lines, blank ones
    ''' included.
    ''' </summary>
    <SoapDocumentMethod()> Public Function CreateOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        Return Invoke("CreateOrder", {AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID})(0)
    End Function
    <SoapDocumentMethod()> Public Function CreatePeachOnlineOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        Return Invoke("CreatePeachOnlineOrder", {AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID})(0)
    End Function
    <SoapDocumentMethod()> Public Function getTradeConnectSales(AccessCode As String, FromDate As Date, ToDate As Date) As DataSet
        Return Invoke("getTradeConnectSales", {AccessCode, FromDate, ToDate})(0)
    End Function
    ''' <summary>
    ''' dx is the ~| and ~_ delimited text the part list test builds, and DBLocation is a store
    ''' folder path.
    ''' </summary>
    <SoapDocumentMethod()> Public Function UpdatePartList(dx As String, DBLocation As String) As String
        Return Invoke("UpdatePartList", {dx, DBLocation})(0)
    End Function
    <SoapDocumentMethod()> Public Function GetPBSData(SrchSQL As String, SrchTbl As String, DBLocation As String) As DataSet
        Return Invoke("GetPBSData", {SrchSQL, SrchTbl, DBLocation})(0)
    End Function
    <SoapDocumentMethod()> Public Function GetProductPriceDS(SrchSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
        Return Invoke("GetProductPriceDS", {SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords})(0)
    End Function
End Class
