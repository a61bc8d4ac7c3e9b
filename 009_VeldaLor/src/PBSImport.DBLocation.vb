' Holds the shared state and start-up logic of a PBS import user control that checks spreadsheet
' data against the PBS Access databases. The caller sets DBLocation, ServerIP, user, helpLink and
' parentmtoken before the control loads, because Load calls StartLogin. StartLogin reads the
' business name and an in-stock quantity flag through GetPBSDataDS, then fills the import type
' list. Choosing a type reloads dtCurrTable. displayNote builds the colour legend from the
' totalNew, totalEdited and totalOver counters. Option Compare Text makes plain string tests such
' as the type check in displayNote and the "!" check in StartLogin ignore case.
Option Compare Text
Imports System
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Web.Mail
Imports System.Net.Mail
Imports VeldaLor.NetObj
Imports vb = Microsoft.VisualBasic
Imports System.Transactions
Imports Peach
Imports System.Globalization

Partial Public Class PBSImport
    Inherits System.Windows.Forms.UserControl

    'Import PBS Raw Data DB (Access)
    ' EACH PBS Implementation handles its own version of data importing.
    ' This module is written primarily to assist on finetuning / updating data 
    ' out of the standard PBS Version

    'SUPPORT ROUTINES:

    '1. Accepts as input an MS.Excel file (XLSX)
    '2. Opens and loads (checks) columns data, prompt for action, 
    '   asks for confirmation for more drastic steps (eg. create index, etc)
    '3. Export Log file

    ' Suported import types:
    ' 1. ProductDB
    ' 2. Customer/Sypply SubTable DB
    ' 3. Matrix
    ' 4. Alternates
    ' 5. Promotion Codes in MS.XLSX Format

    'allow for multiple files to be loaded / Hooked

    Dim pbsDB As String = ""
    ''' <summary>
    ''' StartLogin fills this and pbsDB with full paths built from DBLocation.
    ''' </summary>
    Dim pbsRefDB As String = ""

    Dim dtXLS As New DataTable
    ''' <summary>
    ''' Replaced with the result of getDataTable each time the import type selection changes.
    ''' </summary>
    Dim dtCurrTable As New DataTable

    Dim dvData As New DataView

    Dim currTable As String = ""
    Dim currIndex1 As String = ""
    Dim currIndex2 As String = ""
    Dim missHeaders As String = ""
    ''' <summary>
    ''' Field initialisers run before the constructor body, so this date string uses the thread's
    ''' culture from before en-AU is set.
    ''' </summary>
    Dim PbsDate As Object = Now.ToShortDateString


    Dim cellFlags As New List(Of String)
    Dim timestamp As New List(Of String)

    Dim sw As New Stopwatch

    Dim counter1 As Integer = 0
    ''' <summary>
    ''' Stays False unless StartLogin finds the V12Global userlist row and xTrue accepts its value.
    ''' </summary>
    Dim allowInStkQtyUpdateYN As Boolean = False

    ''' <summary>
    ''' These totals are written into the legend text, so totalNew = 3 turns "Blue" into "Blue (3)".
    ''' </summary>
    Dim totalNew As Single = 0
    Dim totalEdited As Single = 0
    Dim totalOver As Single = 0

    'PWD PROPERTIES
    Public Property DBLocation() As String
        Get
            Return Me._DBLocation
        End Get
        Set(ByVal value As String)
            Me._DBLocation = value
        End Set
    End Property
    ''' <summary>
    ''' StartLogin passes this to every GetPBSDataDS call.
    ''' </summary>
    Public Property ServerIP() As String
        Get
            Return Me._ServerIP
        End Get
        Set(ByVal value As String)
            Me._ServerIP = value
        End Set
    End Property

    ''' <summary>
    ''' Read as "name_role". Only a second segment equal to "ADMIN", in any case, adds the
    ''' PeachOnline Users import type.
    ''' </summary>
    Public Property user() As String
        Get
            Return Me._user
        End Get
        Set(ByVal value As String)
            Me._user = value
        End Set
    End Property
    ''' <summary>
    ''' When empty, StartLogin hides the help picture.
    ''' </summary>
    Public Property helpLink() As String
        Get
            Return Me._helpLink
        End Get
        Set(ByVal value As String)
            Me._helpLink = value
        End Set
    End Property
    ''' <summary>
    ''' StartLogin falls back to this token when mToken is empty.
    ''' </summary>
    Public Property parentmtoken() As String
        Get
            Return Me._parentmtoken
        End Get
        Set(ByVal value As String)
           Me._parentmtoken = value
        End Set
    End Property

    Public Sub New(Optional ByVal params As String = "")
        ' Setting en-AU on the current thread fixes date and number formatting for everything that
        ' runs later on this thread.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' DoubleBuffered is protected on DataGridView, so reflection sets it from outside the grid
        ' to cut redraw flicker.
        dgData.GetType().InvokeMember("DoubleBuffered", Reflection.BindingFlags.SetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, Me.dgData, New Object() {True})
        ' All three totals are still zero at this point, so the legend shows the bare colour words
        ' with no counts.
        displayNote()
        SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")

        ' Runs after the spreadsheet library licence is set, so any import that follows can use
        ' it.
        StartLogin()

    End Sub

    Sub displayNote()
        Dim noteLine As String = "- New Lines highlighted in Blue, Edited in Orange, Oversize fields in Yellow. Use value {blank} to clear a data field."
        Dim testcount As Integer
        ' Only the promotional catalogue legend contains the word "Green". In every other case the
        ' Green step below finds nothing.
        If cboType.SelectedItem = "A1 Promotional Catalogue" Then
            noteLine = "- New Lines highlighted in Blue, Edited in Orange, Oversize fields in Yellow. Matching Key in Green."
        End If
        Dim xtext As String = ""
        Dim searchtext As String = "Blue"
        ' Each non-zero total is appended to its colour word before the text is shown, so the
        ' searches below must look for the same combined string.
        If totalNew > 0 Then
            xtext = searchtext & " (" & totalNew & ")"
            noteLine = noteLine.Replace(searchtext, xtext)
        End If
        searchtext = "Orange"
        If totalEdited > 0 Then
            xtext = searchtext & " (" & totalEdited & ")"
            noteLine = noteLine.Replace(searchtext, xtext)
        End If
        searchtext = "Yellow"
        If totalOver > 0 Then
            xtext = searchtext & " (" & totalOver & ")"
            noteLine = noteLine.Replace(searchtext, xtext)
        End If
        RichTextBox1.Text = noteLine
        Dim ft As New Font("Arial", 9, FontStyle.Bold Or FontStyle.Italic)
        searchtext = "Blue"
        If totalNew > 0 Then
            searchtext = searchtext & " (" & totalNew & ")"
        End If
        ' The search string is rebuilt exactly as it was written into the text, for example "Blue
        ' (3)". Any mismatch makes Find return -1, and the colour is then skipped.
        testcount = RichTextBox1.Find(searchtext)
        Dim lnglength As Integer = searchtext.Length
        If testcount >= 0 Then
            RichTextBox1.Select(testcount, lnglength)
            RichTextBox1.SelectionColor = Color.Blue
            RichTextBox1.SelectionFont = ft
        End If
        searchtext = "Orange"
        If totalEdited > 0 Then
            searchtext = searchtext & " (" & totalEdited & ")"

        End If
        testcount = RichTextBox1.Find(searchtext)
        If testcount >= 0 Then
            lnglength = searchtext.Length
            RichTextBox1.Select(testcount, lnglength)
            RichTextBox1.SelectionColor = Color.DarkOrange
            RichTextBox1.SelectionFont = ft
        End If
        searchtext = "Yellow"
        If totalOver > 0 Then
            searchtext = searchtext & " (" & totalOver & ")"
        End If
        testcount = RichTextBox1.Find(searchtext)
        If testcount >= 0 Then
            lnglength = searchtext.Length
            RichTextBox1.Select(testcount, lnglength)
            ' Yellow is applied as a background, not as a text colour, because yellow text would
            ' be hard to read.
            RichTextBox1.SelectionBackColor = Color.Yellow
            RichTextBox1.SelectionFont = ft
        End If
        searchtext = "Green"
        ' Find returns -1 when "Green" is absent, which is the normal result for every type except
        ' the catalogue.
        testcount = RichTextBox1.Find(searchtext)
        If testcount >= 0 Then
            lnglength = searchtext.Length
            RichTextBox1.Select(testcount, lnglength)
            RichTextBox1.SelectionBackColor = Color.PaleGreen
            RichTextBox1.SelectionFont = ft
        End If
        ' The remaining phrases are only made bold and italic, with no colour.
        searchtext = "{blank}"
        testcount = RichTextBox1.Find(searchtext)
        If testcount >= 0 Then
            lnglength = searchtext.Length
            RichTextBox1.Select(testcount, lnglength)
            RichTextBox1.SelectionFont = ft
        End If
        searchtext = "New Lines"
        testcount = RichTextBox1.Find(searchtext)
        If testcount >= 0 Then
            lnglength = searchtext.Length
            RichTextBox1.Select(testcount, lnglength)
            RichTextBox1.SelectionFont = ft
        End If
        searchtext = "Edited"
        testcount = RichTextBox1.Find(searchtext)
        If testcount >= 0 Then
            lnglength = searchtext.Length
            RichTextBox1.Select(testcount, lnglength)
            RichTextBox1.SelectionFont = ft
        End If
        searchtext = "Oversize"
        testcount = RichTextBox1.Find(searchtext)
        If testcount >= 0 Then
            lnglength = searchtext.Length
            RichTextBox1.Select(testcount, lnglength)
            RichTextBox1.SelectionFont = ft
        End If
    End Sub
    ''' <summary>
    ''' Loads the business details and the permission flag, then offers the import types. Any
    ''' failure stops the remaining steps, so the type list can end up partly filled or empty.
    ''' </summary>
    Public Sub StartLogin()

        ' via webservice retreive required dbs and their location pass it on 
        '@mtoken

        If mToken = "" Then mToken = parentmtoken

        Try

            ' DoEvents lets the help picture disappear before the blocking database calls start.
            If helpLink = "" Then
                Me.picHelpLink.Visible = False
                Application.DoEvents()
            End If
            Me.Cursor = Cursors.WaitCursor

            pbsDB = DBLocation & "\pbs.mdb"
            pbsRefDB = DBLocation & "\pbsref.mdb"


            Dim dsInfo As New DataSet
            ' GetPBSDataDS reports an error through a DataSetName that starts with "!". That name
            ' is thrown so the catch block can show it.
            dsInfo = GetPBSDataDS("Select name, pbsdate from info", DBLocation, "pbs.mdb", 0, True, ServerIP, "", False, "")
            If Mid(dsInfo.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsInfo.DataSetName)
            End If
            ' The business name is read only when the info table returns at least one row. A
            ' missing table and an empty table both raise the same error.
            If dsInfo.Tables.Count = 0 Then
                Throw New Exception("Cannont Read Info Table ...")
            Else
                If dsInfo.Tables(0).Rows.Count > 0 Then
                    lblBusiness.Text = dsInfo.Tables(0).Rows(0)("Name")
                    lblDBLcn.Text = DBLocation
                    StatusStrip1.Visible = True
                Else
                    Throw New Exception("Cannont Read Info Table ...")
                End If
            End If
            Dim dsinstk As New DataSet
            ' A missing row leaves the in-stock quantity flag at its default of False.
            Dim sqlstr As String = "Select uid,username,field,value from userlist where username ='V12Global' and field = 'pbsimport_allow_instkqty'"
            dsinstk = GetPBSDataDS(sqlstr, DBLocation, "pbs.mdb", 0, True, ServerIP, "", False, "")
            If Mid(dsinstk.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsinstk.DataSetName)
            Else
                If dsinstk.Tables(0).Rows.Count > 0 Then
                    allowInStkQtyUpdateYN = xTrue(CStr(dsinstk.Tables(0).Rows(0)("Value")))
                End If
            End If
            ' These item texts are compared elsewhere, for example in displayNote, so renaming one
            ' changes that behaviour.
            cboType.Items.Add("Product")
            cboType.Items.Add("Product - Barcode/Part")
            cboType.Items.Add("Customer")
            cboType.Items.Add("Supplier")
            cboType.Items.Add("ProdCsgn")
            cboType.Items.Add("Reference File - Mfg/Part")
            cboType.Items.Add("Reference File - Part/Brand")
            cboType.Items.Add("Matrix - Part")
            cboType.Items.Add("Matrix - Grp/Sub")
            cboType.Items.Add("Matrix - Brand")
            cboType.Items.Add("Matrix - Grp/Sub/Brand")
            cboType.Items.Add("Alternates - Part/SuppPart")
            cboType.Items.Add("Alternates - Part/SuppCode")
            cboType.Items.Add("ProdPack")
            cboType.Items.Add("Customer Promotion Matrix")
            cboType.Items.Add("A1 Promotional Catalogue")
            ' For "shop_admin", Split gives "admin", UCase gives "ADMIN", and the extra type is
            ' added. A user name with no underscore skips the check entirely.
            If InStr(user, "_", CompareMethod.Text) > 0 Then
                If UCase(user.Split("_"c)(1)) = "ADMIN" Then
                    cboType.Items.Add("PeachOnline Users")
                End If
            End If

        Catch ex As Exception
            ' Errors are shown in a message box and kept in the status label.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error..")
            lblStatus.Text = ex.Message
        End Try

        ' Sits outside the Try block, so the cursor is restored whether or not an error occurred.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cboType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboType.SelectedIndexChanged
        ' Each change of selection reloads the table for the newly chosen type.
        dtCurrTable = getDataTable()
    End Sub

End Class
