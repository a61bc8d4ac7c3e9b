' The service's start: the public web methods the trading partner calls, each handing on to the
' parts-ordering functions (a new instance per request): RennezaService.asmx to RennezaData12 (Access 12 DAO),
' RennezaDaoService.asmx to RennezaData (classic DAO).
Imports System.Web.Services

<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class RennezaService
    Inherits WebService

    Private ReadOnly data As New RennezaData12

    <WebMethod()> Public Function GetStatus(AccessCode As String) As Boolean
        Return data.GetStatus(AccessCode)
    End Function
    <WebMethod()> Public Function UseV12PricingMethod() As Boolean
        Return data.UseV12PricingMethod()
    End Function
    <WebMethod()> Public Function GetStockOption() As Boolean
        Return data.GetStockOption()
    End Function
    <WebMethod()> Public Function GetUseReferenceFileOption() As Boolean
        Return data.GetUseReferenceFileOption()
    End Function
    <WebMethod()> Public Function GetRRPOption() As String
        Return data.GetRRPOption()
    End Function
    <WebMethod()> Public Function GetUserListOption(optFld As String) As String
        Return data.GetUserListOption(optFld)
    End Function
    <WebMethod()> Public Function GetCustomer(AccessCode As String, CustStr As String) As DataTable
        Return data.GetCustomer(AccessCode, CustStr)
    End Function
    <WebMethod()> Public Function availabilityrequest(AccessCode As String, ReqDS As DataSet) As DataSet
        Return data.availabilityrequest(AccessCode, ReqDS)
    End Function
    <WebMethod()> Public Function PartnoSearch(AccessCode As String, CustomerID As String, PartNoStr As String, PartNoPartial As Boolean, DescriptionStr As String, DescriptionPartial As Boolean) As DataSet
        Return data.PartnoSearch(AccessCode, CustomerID, PartNoStr, PartNoPartial, DescriptionStr, DescriptionPartial)
    End Function
    <WebMethod()> Public Function SKUSearch(AccessCode As String, CustomerID As String, SKUStr As String) As DataSet
        Return data.SKUSearch(AccessCode, CustomerID, SKUStr)
    End Function
    <WebMethod()> Public Function CreateOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        Return data.CreateOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID)
    End Function
    <WebMethod()> Public Function CreatePeachOnlineOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        Return data.CreatePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID)
    End Function
    <WebMethod()> Public Function CreatePeachOnlineOrderA(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String, StoreArea As String, retryPost As Boolean) As String
        Return data.CreatePeachOnlineOrderA(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, StoreArea, retryPost)
    End Function
    <WebMethod()> Public Function getTradeConnectSales(AccessCode As String, FromDate As Date, ToDate As Date) As DataSet
        Return data.getTradeConnectSales(AccessCode, FromDate, ToDate)
    End Function
    <WebMethod()> Public Function UpdatePartList(dx As String, DBLocation As String) As String
        Return data.UpdatePartList(dx, DBLocation)
    End Function
    <WebMethod()> Public Function GetPBSData(SrchSQL As String, SrchTbl As String, DBLocation As String) As DataSet
        Return data.GetPBSData(SrchSQL, SrchTbl, DBLocation)
    End Function
    <WebMethod()> Public Function GetProductPriceDS(SrchSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
        Return data.GetProductPriceDS(SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords)
    End Function
    <WebMethod()> Public Function GetCustomerRefPricingDT(dtRefPart As DataTable, DBLocation As String, CustCode As String) As DataTable
        Return data.GetCustomerRefPricingDT(dtRefPart, DBLocation, CustCode)
    End Function
    <WebMethod()> Public Function AddProductsFromRefFile(refSKUs As String, DBLocation As String) As String
        Return data.AddProductsFromRefFile(refSKUs, DBLocation)
    End Function
End Class

<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class RennezaDaoService
    Inherits WebService

    Private ReadOnly data As New RennezaData

    <WebMethod()> Public Function GetStatus(AccessCode As String) As Boolean
        Return data.GetStatus(AccessCode)
    End Function
    <WebMethod()> Public Function UseV12PricingMethod() As Boolean
        Return data.UseV12PricingMethod()
    End Function
    <WebMethod()> Public Function GetStockOption() As Boolean
        Return data.GetStockOption()
    End Function
    <WebMethod()> Public Function GetUseReferenceFileOption() As Boolean
        Return data.GetUseReferenceFileOption()
    End Function
    <WebMethod()> Public Function GetRRPOption() As String
        Return data.GetRRPOption()
    End Function
    <WebMethod()> Public Function GetUserListOption(optFld As String) As String
        Return data.GetUserListOption(optFld)
    End Function
    <WebMethod()> Public Function GetCustomer(AccessCode As String, CustStr As String) As DataTable
        Return data.GetCustomer(AccessCode, CustStr)
    End Function
    <WebMethod()> Public Function availabilityrequest(AccessCode As String, ReqDS As DataSet) As DataSet
        Return data.availabilityrequest(AccessCode, ReqDS)
    End Function
    <WebMethod()> Public Function PartnoSearch(AccessCode As String, CustomerID As String, PartNoStr As String, PartNoPartial As Boolean, DescriptionStr As String, DescriptionPartial As Boolean) As DataSet
        Return data.PartnoSearch(AccessCode, CustomerID, PartNoStr, PartNoPartial, DescriptionStr, DescriptionPartial)
    End Function
    <WebMethod()> Public Function SKUSearch(AccessCode As String, CustomerID As String, SKUStr As String) As DataSet
        Return data.SKUSearch(AccessCode, CustomerID, SKUStr)
    End Function
    <WebMethod()> Public Function CreateOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        Return data.CreateOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID)
    End Function
    <WebMethod()> Public Function CreatePeachOnlineOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        Return data.CreatePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID)
    End Function
    <WebMethod()> Public Function CreatePeachOnlineOrderA(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String, StoreArea As String, retryPost As Boolean) As String
        Return data.CreatePeachOnlineOrderA(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, StoreArea, retryPost)
    End Function
    <WebMethod()> Public Function getTradeConnectSales(AccessCode As String, FromDate As Date, ToDate As Date) As DataSet
        Return data.getTradeConnectSales(AccessCode, FromDate, ToDate)
    End Function
    <WebMethod()> Public Function UpdatePartList(dx As String, DBLocation As String) As String
        Return data.UpdatePartList(dx, DBLocation)
    End Function
    <WebMethod()> Public Function GetPBSData(SrchSQL As String, SrchTbl As String, DBLocation As String) As DataSet
        Return data.GetPBSData(SrchSQL, SrchTbl, DBLocation)
    End Function
    <WebMethod()> Public Function GetProductPriceDS(SrchSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
        Return data.GetProductPriceDS(SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords)
    End Function
    <WebMethod()> Public Function GetCustomerRefPricingDT(dtRefPart As DataTable, DBLocation As String, CustCode As String) As DataTable
        Return data.GetCustomerRefPricingDT(dtRefPart, DBLocation, CustCode)
    End Function
    <WebMethod()> Public Function AddProductsFromRefFile(refSKUs As String, DBLocation As String) As String
        Return data.AddProductsFromRefFile(refSKUs, DBLocation)
    End Function
End Class
