' Holds the per-instance state of a report generator: a progress event, column definitions kept in
' separate typed arrays, running-total buffers and many Boolean flags that select report variants.
' The constructor sets the thread culture, so later number and date handling follows Australian
' conventions. Option Compare Text makes string comparisons with =, <>, Like and the comparison
' functions in this file case-insensitive.
Option Compare Text

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient

Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Imports System.Web
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.Reflection.MethodInfo
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Globalization
Imports System.Threading

Partial Public Class GenerateXLReport

    Public Event Report_Progress As EventHandler
    ''' <summary>
    ''' Created once, when the object is constructed, with two empty strings and a zero.
    ''' </summary>
    Dim Args As PBSEventArgs = New PBSEventArgs("", "", 0)

    '====================================================================================================
    Dim summaryOnly As Boolean

    Dim colArray As ArrayList = New ArrayList
    ''' <summary>
    ''' Declared without bounds, so this and the other column arrays below are Nothing until they
    ''' are sized with ReDim or assigned; indexing them earlier throws a NullReferenceException.
    ''' </summary>
    Dim colText() As String
    Dim colField() As String
    Dim colTotal() As Boolean
    Dim colFormat() As String
    Dim colFormula() As String
    Dim colRowNumber() As Integer
    Dim colWidth() As Integer
    Dim colBorder() As Boolean
    Dim colCount As Integer
    Dim colOrgFormula() As String
    Dim dtInfoCols As DataTable
    ''' <summary>
    ''' The total buffers are also unsized; after ReDim, each Double element starts at 0, so they
    ''' are ready for accumulation.
    ''' </summary>
    Dim SubTotalValue() As Double
    Dim TotalValue() As Double
    Dim SubGroupTotalValue() As Double
    Dim groupHeadingCaption As Boolean = False
    Dim subGroupHeadingCaption As Boolean = False

    '----------------------------------------------------------------------------------------------------
    Dim fieldsArray As ArrayList = New ArrayList             'To store fields added to FieldsTable for PivotTables
    Dim columnFieldsArray As ArrayList = New ArrayList       'To store fields added to Column Section for PivotTables
    Dim isCustomerSpecialPriceList As Boolean = False
    Dim isSpecial12MthReport As Boolean = False
    Dim isProdGrphReport As Boolean = False
    Dim isCustGrphReport As Boolean = False
    Dim isDetailedGLRpt As Boolean = False
    Dim isBankRecReport As Boolean = False
    Dim errorCatchMsg As String = ""
    Dim dtFilter As String = ""
    Dim rptTextOptions As String = ""
    Dim dailyDocReport As Boolean = False
    Dim reportType As String = ""
    Dim isTrialBalance As Boolean = False
    Dim is12MonthGLRpt As Boolean = False
    Dim isProfitLoss As Boolean = False
    Dim isBalanceSheet As Boolean = False
    Dim captionColumn As Integer = 0
    ''' <summary>
    ''' The same rule holds for these total arrays: each must be sized before any element is read or
    ''' added to.
    ''' </summary>
    Dim GPTotal() As Double
    Dim NPTotal() As Double
    Dim WCTotal() As Double
    Dim NATotal() As Double
    Dim NBTotal() As Double
    Dim GLINTotal() As Double
    Dim GLDETotal() As Double
    Dim GLOETotal() As Double
    Dim GLCRTotal() As Double
    Dim GLCATotal() As Double
    Dim GLCLTotal() As Double
    Dim GLNCATotal() As Double
    Dim GLNCLTotal() As Double
    Dim ColTotalsName() As String
    Dim ColTotalsValue1() As Double
    Dim ColTotalsValue2() As Double
    Dim subTotalNote As String = ""
    Dim TotalCalcVolume As Double = 0
    Dim reportName As String = ""
    Dim matchBillTo As Boolean = False
    Dim matchKitParent As Boolean = False
    Dim validationKey As String = ""
    Dim validationPinCode As String = ""
    Dim footerNote As String = ""
    Dim devMode As Boolean = False
    Dim bypassKeyValidation As Boolean = False
    Dim productCurrCost As Double = 0
    Dim productVolume As Double = 0
    Dim TotalConsolidatedVolume As Double = 0
    Dim orderByPerformance As Boolean = False
    Dim useMonthNamesFromFinYear As Boolean = False
    Dim isWorkShopReport As Boolean = False

'------------------------------------------------------------------------------------------------------------------------
'------------------------------------------------------------------------------------------------------------------------
    Public Sub New()
        ' The culture is set on the current thread rather than on the object. It therefore governs
        ' number and date formatting and parsing for all later code on that thread, such as
        ' day-before-month date strings and Double.Parse. Only CurrentCulture changes;
        ' CurrentUICulture, which is used for resource lookup, keeps its earlier value.
        Dim culture As New System.Globalization.CultureInfo("en-AU")
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Sub
End Class
