' A store for the sync program: a data folder made from the schema with the rows its checks read, and its login.
Public Module SyncStore
    Public Function Make() As String
        Dim dir As String = DataFolder.Make()
        DataFolder.Exec(dir & "/pbs.mdb", "INSERT INTO Supplier (SuppCode, Name) VALUES ('AB', 'AB Supplies')", "INSERT INTO Product (Part, OEM, PrefSupp, Price1) VALUES ('HOSE-10', 'OEM100', 'AB', 20)",
                        "UPDATE Info SET Name = 'Test Store', PbsDate = #15/Mar/2024#, CashCust = 'CASH'", "UPDATE BusInfo SET Activated999 = False",
                        "UPDATE PbsInfo SET IndustryStyle = 'BRADEZA', BackupDate = #15/Mar/2024#, ProdDuplicates = False")
        DataFolder.Exec(dir & "/pbz.mdb", "UPDATE Info SET LastDate = #01/Jan/2020#")
        DataFolder.Exec(dir & "/pbsref.mdb", "INSERT INTO RefMfg (MfgCode, Name) VALUES ('AB', 'AB Supplies')")
        Return dir
    End Function

    ' Closes the program's forms and starts it afresh in the store's folder.
    Public Sub Prepare(dir As String)
        WebHost.EnsureStarted()
        For Each open As Form In Application.OpenForms.Cast(Of Form).ToList()
            If open.GetType.Assembly Is GetType(DorvaVex.Login).Assembly Then open.Close()
        Next
        ' The program keeps its files under \Pbsvb\ABSync\ of the current drive: here the store's folder.
        Environment.CurrentDirectory = dir
        IO.Directory.CreateDirectory("\Pbsvb\ABSync\")
    End Sub

    ' Fills the login form as its user would and connects; the main form is open afterwards when the checks pass.
    Public Function Login(dir As String, Optional accessPwd As String = "absync") As DorvaVex.Login
        Prepare(dir)
        Dim l As DorvaVex.Login = DorvaVex.My.MyProject.Forms.Login
        l.Show()
        Application.DoEvents()
        l.txtMDBLocation.Text = dir
        l.txtSuppCode.Text = "ab"
        l.txtStoreCode.Text = "S1"
        l.txtStoreName.Text = "store one"
        l.txtServerIP.Text = WebHost.Address
        l.txtServerLocation.Text = dir
        l.txtPwdAccess.Text = accessPwd
        l.btnConnect.PerformClick()
        Return l
    End Function
End Module
