Option Compare Text

Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System

Partial Public Class GenerateReport
#Disable Warning BC108, BC42105, BC42106
    '' set to true or false according you if want to remove blank in any given level
    Private rw_grp1 As Boolean = True
    Private rw_grp2 As Boolean = True
    ''' <summary>
    ''' Only the detail level keeps blank rows.
    ''' </summary>
    Private rw_details As Boolean = False
    Private rw_summ1 As Boolean = True
    Private rw_summ2 As Boolean = True
#Enable Warning BC108, BC42105, BC42106

    Private dsRpt As DataSet = New DataSet
    Public Sub New()
        ' Changes culture for the whole current thread, not just this object, so later formatting
        ' uses day/month/year.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

    End Sub


End Class
