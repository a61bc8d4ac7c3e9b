' Holds the control's shared session state as public fields and starts login. The constructor
' fixes the thread culture and keeps the caller's parameter string. Load then arms Timer1, so
' StartLogin runs from a tick after a half-second delay rather than inside Load itself.
Imports System

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Windows.Forms

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    Public pbsDB As String = ""
    Public pboDB As String = ""
    Public pbsvbLcn As String = ""
    Public userUID As Integer
    Public compName As String
    Public compUID As Integer
    Public pboVer As String
    ''' <summary>
    ''' Created with the instance, so these datasets and tables are never Nothing, even before any
    ''' data is loaded.
    ''' </summary>
    Public UpdateOrderDS As New DataSet
    Public PbstransDT As New DataTable
    Public StktransDT As New DataTable
    Public CustomerDT As New DataTable
    Public postalDT_AP As New DataTable
    Public postalDT_FW As New DataTable
    Public ordTransID As Object
    Public StopOrderProcess As Boolean = False
    Public contactBasedOnAccount As Boolean
    Public addNewParts As String = ""
    Public gstInc As Boolean = True
    Public FreightGstInc As Boolean = True
    Public GSTRate As Double = 0.0
    Public GLSalesCtrl As String = ""
    Public csgnActive As Boolean = False
    Public PrimaryArea As String = ""
    Public isSplit As Boolean = False

    Public parentParams As String = ""

    Public DBLcn As String = ""
    Friend neoConnect As OleDbConnection
    Public serverIP As String = ""

    Public optionsUID As Integer = 0

    Public dsGLCodes As New DataSet

    Public licensedHours As Integer
    Public accessHours As Integer
    Public licensedProducts As Integer
    Public accessProdGrps As String
    Public licensedContacts As Integer
    Public licensedBrands As Integer
    Public accessBrands As String

    Public learnerUsername As String
    Public learnerPassword As String
    Public pboLicense As String

    Public Sub New(Optional ByVal params As String = "")

        ' Set before InitializeComponent, so formatting on this thread while the controls are
        ' built already uses Australian conventions.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        InitializeComponent()

        ' Omitting the argument leaves parentParams empty, matching its initializer.
        parentParams = params

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Timer1.Enabled = True
        ' The interval is in milliseconds, so the first tick comes 500 ms after Load.
        Timer1.Interval = 500
        Timer1.Start()

    End Sub



    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        StartLogin()

    End Sub
End Class
