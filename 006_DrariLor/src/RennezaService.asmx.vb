' The service's start: the public web methods the trading partner calls, each handing on to the
' parts-ordering function of the same name (a new instance per request): RennezaService.asmx to
' RennezaData12 (Access 12 DAO), RennezaDaoService.asmx to RennezaData (classic DAO).
Imports System.Reflection
Imports System.Web.Services

''' <summary>
''' Each web method below passes its parameters to Run in declaration order, so a data class method
''' with the same name must accept that argument list. GetMethod looks up by name alone. If the data
''' class declares two methods with that name, it throws AmbiguousMatchException. If it declares
''' none, Invoke is called on Nothing and fails.
''' </summary>
<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class RennezaService
    Inherits WebService

    ''' <summary>
    ''' The only switch between data back ends. Every web method goes through Run, so a derived
    ''' service changes the whole data layer by overriding this one factory.
    ''' </summary>
    Protected Overridable Function NewData() As Object
        Return New RennezaData12
    End Function

    ' Calls the data class's function of that name (they are Friend, so they are found by reflection).
    Private Function Run(name As String, ParamArray args() As Object) As Object
        ' A fresh data object per call means instance fields are never shared between requests.
        ' One such field is dsThreadResult, which RennezaData12.availabilityrequest fills on its
        ' worker thread.
        Dim data As Object = NewData()
        Try
            ' NonPublic is needed because the data methods are Friend. Instance leaves out Shared
            ' methods.
            Return data.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(data, args)
        Catch ex As TargetInvocationException
            ' Callers see the data class's own exception rather than the reflection wrapper. The
            ' rethrow starts that exception's stack trace again at this line.
            Throw ex.InnerException
        End Try
    End Function

    <WebMethod()> Public Function GetStatus(AccessCode As String) As Boolean
        ' Run returns Object, so each return is converted to the declared type at run time. A
        ' value of an unrelated type raises InvalidCastException here, not in the data class.
        Return Run("GetStatus", AccessCode)
    End Function
    <WebMethod()> Public Function UseV12PricingMethod() As Boolean
        Return Run("UseV12PricingMethod")
    End Function
    <WebMethod()> Public Function GetStockOption() As Boolean
        Return Run("GetStockOption")
    End Function
    <WebMethod()> Public Function GetUseReferenceFileOption() As Boolean
        Return Run("GetUseReferenceFileOption")
    End Function
    <WebMethod()> Public Function GetRRPOption() As String
        Return Run("GetRRPOption")
    End Function
    <WebMethod()> Public Function GetUserListOption(optFld As String) As String
        Return Run("GetUserListOption", optFld)
    End Function
    <WebMethod()> Public Function GetCustomer(AccessCode As String, CustStr As String) As DataTable
        Return Run("GetCustomer", AccessCode, CustStr)
    End Function
    ''' <summary>
    ''' With RennezaData12 behind it, a bad access code comes back as an empty DataSet whose name
    ''' starts with "!", not as a fault.
    ''' </summary>
    <WebMethod()> Public Function availabilityrequest(AccessCode As String, ReqDS As DataSet) As DataSet
        Return Run("availabilityrequest", AccessCode, ReqDS)
    End Function
    <WebMethod()> Public Function PartnoSearch(AccessCode As String, CustomerID As String, PartNoStr As String, PartNoPartial As Boolean, DescriptionStr As String, DescriptionPartial As Boolean) As DataSet
        Return Run("PartnoSearch", AccessCode, CustomerID, PartNoStr, PartNoPartial, DescriptionStr, DescriptionPartial)
    End Function
    <WebMethod()> Public Function SKUSearch(AccessCode As String, CustomerID As String, SKUStr As String) As DataSet
        Return Run("SKUSearch", AccessCode, CustomerID, SKUStr)
    End Function
    <WebMethod()> Public Function CreateOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        ' Run has several arguments here, so the DeliveryAddress array stays a single element of
        ' args. A web method whose only argument is an array would have that array spread out as
        ' the argument list instead.
        Return Run("CreateOrder", AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID)
    End Function
    <WebMethod()> Public Function CreatePeachOnlineOrder(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String) As String
        Return Run("CreatePeachOnlineOrder", AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID)
    End Function
    <WebMethod()> Public Function CreatePeachOnlineOrderA(AccessCode As String, UniqueId As Integer, CustomerID As String, CustPO As String, CustomerName As String, DeliveryAddress As String(), ProdDS As DataSet, Note As String, ComputerID As String, StoreArea As String, retryPost As Boolean) As String
        Return Run("CreatePeachOnlineOrderA", AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, StoreArea, retryPost)
    End Function
    <WebMethod()> Public Function getTradeConnectSales(AccessCode As String, FromDate As Date, ToDate As Date) As DataSet
        Return Run("getTradeConnectSales", AccessCode, FromDate, ToDate)
    End Function
    <WebMethod()> Public Function UpdatePartList(dx As String, DBLocation As String) As String
        Return Run("UpdatePartList", dx, DBLocation)
    End Function
    <WebMethod()> Public Function GetPBSData(SrchSQL As String, SrchTbl As String, DBLocation As String) As DataSet
        Return Run("GetPBSData", SrchSQL, SrchTbl, DBLocation)
    End Function
    <WebMethod()> Public Function GetProductPriceDS(SrchSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
        Return Run("GetProductPriceDS", SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords)
    End Function
    <WebMethod()> Public Function GetCustomerRefPricingDT(dtRefPart As DataTable, DBLocation As String, CustCode As String) As DataTable
        Return Run("GetCustomerRefPricingDT", dtRefPart, DBLocation, CustCode)
    End Function
    <WebMethod()> Public Function AddProductsFromRefFile(refSKUs As String, DBLocation As String) As String
        Return Run("AddProductsFromRefFile", refSKUs, DBLocation)
    End Function
End Class

<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class RennezaDaoService
    Inherits RennezaService

    ''' <summary>
    ''' Inherits every web method unchanged. Any method added to RennezaService must also exist on
    ''' RennezaData, or calls through this service fail when reflection cannot find it.
    ''' </summary>
    Protected Overrides Function NewData() As Object
        Return New RennezaData
    End Function
End Class
