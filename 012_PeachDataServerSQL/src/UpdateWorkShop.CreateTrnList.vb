' Builds the TRNList table of per-line transaction details for the current trnID from the line
' rows in stkO, working out tax, net and profit figures for each line. CreateTrnList rebuilds the
' table with one SQL script: drop, create, then a single multi-row INSERT, all run through
' updateD. CreateTrnList_old instead fills an in-memory DataTable, deletes the ID's existing
' TrnList rows, and passes the table to the GenTrnList stored procedure. Both use the shared
' buffer s and read stkO from index 1, row 1 of pbsO, InvType, GSTInvPrice, trnID and dbLocation.
' Both return True on success, or log the exception and return False.
Imports System.Data.SqlClient

Partial Class UpdateWorkShop

    ''' <summary>
    ''' Sends one batch to updateD instead of calling a stored procedure. The table is dropped and
    ''' recreated on every call, so it holds only the lines of the current trnID afterwards.
    ''' </summary>
    Public Function CreateTrnList() As Boolean 'New Non SP Version
        Try

            'Delete any trn list
            s = "DROP  Table IF  EXISTS TRNList;"
            ' The DROP statement already in s is followed by a CREATE with the same layout. The IF
            ' NOT EXISTS guard does nothing after the drop. The table has an auto-increment uid
            ' key, and every other column accepts null.
            s = s & "CREATE  Table IF Not EXISTS TRNList ("
            s = s & "`uid` INT AUTO_INCREMENT ,"
            s = s & "`ID` varchar(12) null ,"
            s = s & "`Lne` decimal(16,4) null ,"
            s = s & "`Part` varchar(20) null ,"
            s = s & "`Desc` varchar(255) null ,"
            s = s & "`Ord` decimal(16,4) null ,"
            s = s & "`Supp` decimal(16,4) null ,"
            s = s & "`BkOrd` decimal(16,4) null ,"
            s = s & "`TaxCode` varchar(4) null ,"
            s = s & "`RefPrice` decimal(16,4) null ,"
            s = s & "`Disc` varchar(6) null ,"
            s = s & "`Price` decimal(16,4) null ,"
            s = s & "`Nett` decimal(16,4) null ,"
            s = s & "`Cost` decimal(16,4) null ,"
            s = s & "`Profit` decimal(16,4) null ,"
            s = s & "`SerialNo` varchar(255) null ,"
            s = s & "`RefNote` varchar(255) null ,"
            s = s & "`RefPart` varchar(20) null ,"
            s = s & "`PartsLabour` varchar(1) null ,"
            s = s & "`FOB` decimal(16,4) null ,"
            s = s & "`PreTaxPrice` decimal(16,4) null ,"
            s = s & "`TaxPrice` decimal(16,4) null ,"
            s = s & "`Freight` decimal(16,4) null ,"
            s = s & "`SalesTax` decimal(16,4) null ,"
            s = s & "`DutyRate` decimal(16,4) null ,"
            s = s & "`MarkUp` decimal(16,4) null ,"
            s = s & "`Price1` decimal(16,4) null ,"
            s = s & "`Price2` decimal(16,4) null ,"
            s = s & "`Price3` decimal(16,4) null ,"
            s = s & "`Price4` decimal(16,4) null ,"
            s = s & "`Price5` decimal(16,4) null ,"
            s = s & "`Price6` decimal(16,4) null ,"
            s = s & "`KitCost` decimal(16,4) null ,"
            s = s & "`PkSize` varchar(20) null ,"
            s = s & "`PackSlip` varchar(20) null ,"
            s = s & "`StktransUID` int(11) ,"
            s = s & "`ProductUID` int(11) ,"
            s = s & "`ProdGrphUID` int(11) ,"
            s = s & "`ProdAltUID` int(11) ,"
            s = s & "`ProdCsgnUID` int(11) ,"
            s = s & "`ProdLcnUID` int(11) ,"
            s = s & "`CsgnGrphUID` int(11) ,"
            s = s & "PRIMARY KEY (uid)"
            s = s & ");"
            Dim Stotal As String = s

            ' Columns in TrnList


            Dim Sup As Single, Prc As Double, Csd As Double, ExtNet As Double,
                Tax As Double, NetP As Double, Prft As Double,
                Ntax As Double, Prof As Double, TotalNet As Double, TotalCost As Double, TotalTax As Double,
                PrftPC As Double, PrftPCEx As Double, TotalNetM As Double

            ' A credit (InvType "C") reverses the sign of the supplied quantity and the extended
            ' nett value before they feed the tax and profit formulas below.
            Dim PerInv = 1
            If InvType = "C" Then PerInv = -1


            ' The INSERT is appended to the same s, so updateD receives the drop, create and
            ' insert as one script. This column list fixes the order in which each row's values
            ' must be written below.
            s = s & "Insert into TrnList ("
            s = s & "`ID`,"
            s = s & "`Lne`,"
            s = s & "`Part`,"
            s = s & "`Desc`,"
            s = s & "`Ord`,"
            s = s & "`Supp`,"
            s = s & "`BkOrd` ,"
            s = s & "`TaxCode`,"
            s = s & "`RefPrice`,"
            s = s & "`Disc`,"
            s = s & "`Price`,"
            s = s & "`Nett`,"
            s = s & "`Cost`,"
            s = s & "`Profit`,"
            s = s & "`SerialNo`,"
            s = s & "`RefNote`,"
            s = s & "`RefPart`,"
            s = s & "`PartsLabour`,"
            s = s & "`FOB`,"
            s = s & "`PreTaxPrice`,"
            s = s & "`TaxPrice`,"
            s = s & "`Freight`,"
            s = s & "`SalesTax`,"
            s = s & "`DutyRate` ,"
            s = s & "`MarkUp`,"
            s = s & "`Price1`,"
            s = s & "`Price2` ,"
            s = s & "`Price3` ,"
            s = s & "`Price4`,"
            s = s & "`Price5`,"
            s = s & "`Price6`,"
            s = s & "`KitCost`,"
            s = s & "`PkSize`,"
            s = s & "`PackSlip`,"
            s = s & "`StktransUID`,"
            s = s & "`ProductUID`,"
            s = s & "`ProdGrphUID`,"
            s = s & "`ProdAltUID`,"
            s = s & "`ProdCsgnUID`,"
            s = s & "`ProdLcnUID` ,"
            s = s & "`CsgnGrphUID` "
            s = s & ") VALUES ("
            ' Index 0 of stkO is skipped, so lines start at 1. A stkO of length 1 produces no
            ' value rows.
            For cnt = 1 To stkO.Length - 1
                ' The first row uses the "(" already opened by ") VALUES (". Each later row adds
                ' ",(" to build a single multi-row VALUES list.
                If cnt > 1 Then s = s & ",("
                Sup = Val(getO(stkO, cnt, "Supp")) * PerInv
                Csd = Val(getO(stkO, cnt, "UnitCost"))
                Prc = Val(getO(stkO, cnt, "Price"))
                ExtNet = Val(getO(stkO, cnt, "Nett")) * PerInv
                ' TaxPCSQL returns the rate for the line's tax code. It is used as a percentage,
                ' for example 15 means 15%.
                Tax = CDbl(TaxPCSQL(getO(stkO, cnt, "TaxCode")))

                ' GSTInvPrice = 0 means Price and Nett exclude tax. For example, with ExtNet 200
                ' and Tax 15, Ntax = 30. With Price 50, PrftPC is 50 and PrftPCEx = 50 × 115 / 100
                ' = 57.5.
                If GSTInvPrice = 0 Then
                    Ntax = ExtNet * Tax / 100 * PerInv
                    ' A customer whose TaxNumber in pbsO row 1 is "EXEMPT" has no sales tax. The
                    ' tax-inclusive price then equals the price.
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then Ntax = 0
                    Prft = Sup * (Prc - Csd) * PerInv
                    PrftPC = Prc
                    PrftPCEx = Prc * (100 + Tax) / 100
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PrftPCEx = Prc
                    TotalNetM = ExtNet
                Else
                    ' Price and Nett include tax here, so the tax part is taken out of the gross.
                    ' For example, 230 / 1.15 × 0.15 = 30 tax, leaving TotalNetM = 200. With Price
                    ' 57.5, PrftPC = 57.5 / 1.15 = 50.
                    Ntax = ExtNet / ((100 + Tax) / 100) * Tax / 100
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then Ntax = 0
                    ' Margin is computed on the tax-inclusive price, so the line's tax is
                    ' subtracted. For example, Sup 4, Prc 57.5 and Csd 40 give 4 × 17.5 − 30 = 40.
                    Prft = (Sup * (Prc - Csd) - Ntax) * PerInv
                    PrftPC = Prc / ((100 + Tax) / 100)
                    PrftPCEx = Prc
                    ' For an exempt customer the pre-tax price is left equal to the entered price
                    ' instead of being divided by the tax factor.
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PrftPC = Prc
                    TotalNetM = ExtNet - Ntax
                End If
                ' Each value must match the column list in position. Text values pass through
                ' fnDlm. Numbers are concatenated directly through Val or the computed Doubles.
                s = s & fnDlm(trnID, False) & ","
                s = s & Val(getO(stkO, cnt, "Lne") & "") & ","
                s = s & fnDlm(getO(stkO, cnt, "Part") & "", False) & ","
                s = s & fnDlm(getO(stkO, cnt, "Desc") & "", False) & ","
                s = s & Val(getO(stkO, cnt, "Ord") & "") & ","
                s = s & Val(getO(stkO, cnt, "Supp") & "") & ","
                s = s & Val(getO(stkO, cnt, "Bord") & "") & ","
                s = s & fnDlm(getO(stkO, cnt, "TaxCode") & "", False) & ","
                s = s & Val(getO(stkO, cnt, "RefPrice") & "") & ","
                s = s & fnDlm(getO(stkO, cnt, "Disc") & "", False) & ","
                ' Price, Nett, Cost and Profit come from the computed figures, not from the raw
                ' line fields. Nett holds the tax-exclusive amount in both branches.
                s = s & Prc & ","
                s = s & TotalNetM & ","
                s = s & Csd & ","
                s = s & Prft & ","
                s = s & fnDlm(getO(stkO, cnt, "SerialNo") & "", False) & ","
                ' RefNote is written empty, and CustomerPart goes into RefPart on the next line.
                s = s & fnDlm("", False) & ","
                s = s & fnDlm(getO(stkO, cnt, "CustomerPart") & "", False) & ","
                s = s & fnDlm(getO(stkO, cnt, "PartsLabour") & "", False) & ","
                s = s & Val(getO(stkO, cnt, "FOB") & "") & ","
                s = s & PrftPC & ","
                s = s & PrftPCEx & ","
                s = s & Val(getO(stkO, cnt, "Freight") & "") & ","
                s = s & Ntax & ","
                s = s & Val(getO(stkO, cnt, "DutyRate") & "") & ","
                s = s & Val(getO(stkO, cnt, "Markup") & "") & ","
                s = s & Val(getO(stkO, cnt, "Price1") & "") & ","
                s = s & Val(getO(stkO, cnt, "Price2") & "") & ","
                s = s & Val(getO(stkO, cnt, "Price3") & "") & ","
                s = s & Val(getO(stkO, cnt, "Price4") & "") & ","
                s = s & Val(getO(stkO, cnt, "Price5") & "") & ","
                s = s & Val(getO(stkO, cnt, "Price6") & "") & ","
                ' KitCost is always written as -1 for every line.
                s = s & -1 & ","
                s = s & fnDlm(getO(stkO, cnt, "PkSize") & "", False) & ","
                s = s & fnDlm(getO(stkO, cnt, "PackSlip") & "", False) & ","
                s = s & Val(getO(stkO, cnt, "UID") & "") & ","
                ' The six product and consignment UID columns are all written as 0. Only
                ' StktransUID, taken from the line's UID, is filled.
                s = s & 0 & ","
                s = s & 0 & ","
                s = s & 0 & ","
                s = s & 0 & ","
                s = s & 0 & ","
                s = s & 0 & ""
                s = s & ")"
            Next
            ' With no line rows, the INSERT would end in a bare "VALUES (". Resetting s to Stotal
            ' runs only the drop and create, leaving an empty table.
            If stkO.Length < 2 Then s = Stotal
            ' updateD reports failure as -1. That is turned into an exception carrying
            ' errorMessage so the Catch below logs it and returns False.
            UpdatedRecords = updateD(s, dbLocation)
            If UpdatedRecords = -1 Then Throw New Exception("Error Updating SQL " & errorMessage)

            Return True
        Catch ex As Exception
            ' Logs the class and method name with the message. Callers see only the False result.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same per-line figures as CreateTrnList, but sends them to SQL Server as a
    ''' DataTable through the GenTrnList stored procedure.
    ''' </summary>
    Public Function CreateTrnList_old() As Boolean
        Try


            ' The STKTRANS query is used for its column layout. The loop adds the rows, and the
            ' extra columns added below complete the shape passed as @trn.
            Dim RT As System.Data.DataTable = New Data.DataTable
            s = "SELECT "
            s = s & "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,"
            s = s & "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax"
            s = s & " from STKTRANS where ID ='Z1'"
            RT = getD(s, dbLocation).Tables(0)
            ' DutyRate, Markup and Price1 to Price6 are added but never assigned in the loop, so
            ' they stay DBNull in every row.
            RT.Columns.Add("RefPart", Type.GetType("System.String"))
            RT.Columns.Add("DutyRate", Type.GetType("System.Double"))
            RT.Columns.Add("Markup", Type.GetType("System.String"))
            RT.Columns.Add("Price1", Type.GetType("System.Double"))
            RT.Columns.Add("Price2", Type.GetType("System.Double"))
            RT.Columns.Add("Price3", Type.GetType("System.Double"))
            RT.Columns.Add("Price4", Type.GetType("System.Double"))
            RT.Columns.Add("Price5", Type.GetType("System.Double"))
            RT.Columns.Add("Price6", Type.GetType("System.Double"))
            RT.Columns.Add("StktransUID", Type.GetType("System.Double"))
            RT.Columns.Add("ProductUID", Type.GetType("System.Double"))
            RT.Columns.Add("ProdGrphUID", Type.GetType("System.Double"))
            RT.Columns.Add("ProdAltUID", Type.GetType("System.Double"))
            RT.Columns.Add("ProdCsgnUID", Type.GetType("System.Double"))
            RT.Columns.Add("ProdLcnUID", Type.GetType("System.Double"))
            RT.Columns.Add("CsgnGrphUID", Type.GetType("System.Double"))
            RT.Columns.Add("KitCost", Type.GetType("System.Double"))
            RT.Columns.Add("PkSize", Type.GetType("System.String"))
            RT.Columns.Add("PackSlip", Type.GetType("System.String"))

            Dim Sup As Single, Prc As Double, Csd As Double, ExtNet As Double,
                Tax As Double, NetP As Double, Prft As Double,
                Ntax As Double, Prof As Double, TotalNet As Double, TotalCost As Double, TotalTax As Double,
                PrftPC As Double, PrftPCEx As Double, TotalNetM As Double

            Dim RTn As System.Data.DataRow
            Dim FindRow() As System.Data.DataRow
            Dim PerInv = 1
            If InvType = "C" Then PerInv = -1
            Dim SpRecords As Integer

            ' The tax, net and profit calculation matches CreateTrnList line for line, including
            ' the EXEMPT overrides.
            For cnt = 1 To stkO.Length - 1
                Sup = Val(getO(stkO, cnt, "Supp")) * PerInv
                Csd = Val(getO(stkO, cnt, "UnitCost"))
                Prc = Val(getO(stkO, cnt, "Price"))
                ExtNet = Val(getO(stkO, cnt, "Nett")) * PerInv
                Tax = CDbl(TaxPCSQL(getO(stkO, cnt, "TaxCode")))

                If GSTInvPrice = 0 Then
                    Ntax = ExtNet * Tax / 100 * PerInv
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then Ntax = 0
                    Prft = Sup * (Prc - Csd) * PerInv
                    PrftPC = Prc
                    PrftPCEx = Prc * (100 + Tax) / 100
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PrftPCEx = Prc
                    TotalNetM = ExtNet

                Else
                    Ntax = ExtNet / ((100 + Tax) / 100) * Tax / 100
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then Ntax = 0
                    Prft = (Sup * (Prc - Csd) - Ntax) * PerInv
                    PrftPC = Prc / ((100 + Tax) / 100)
                    PrftPCEx = Prc
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PrftPC = Prc
                    TotalNetM = ExtNet - Ntax

                End If
                RTn = RT.NewRow
                RTn.Item("ID") = trnID
                RTn.Item("Lne") = Val(getO(stkO, cnt, "Lne") & "")
                RTn.Item("Part") = Trim(getO(stkO, cnt, "Part") & "")
                RTn.Item("Desc") = Trim(getO(stkO, cnt, "Desc") & "")
                RTn.Item("Ord") = Val(getO(stkO, cnt, "Ord") & "")
                RTn.Item("Supp") = Val(getO(stkO, cnt, "Supp") & "")
                RTn.Item("BkOrd") = Val(getO(stkO, cnt, "BOrd") & "")
                RTn.Item("TaxCode") = Trim(getO(stkO, cnt, "TaxCode") & "")
                RTn.Item("RefPrice") = Val(getO(stkO, cnt, "RefPrice") & "")
                ' When RefPrice is 0 and Retail is positive, Retail is used as the reference
                ' price.
                If Val(getO(stkO, cnt, "RefPrice") & "") = 0 And Val(getO(stkO, cnt, "Retail") & "") > 0 Then
                    RTn.Item("RefPrice") = Val(getO(stkO, cnt, "Retail") & "")
                End If
                RTn.Item("Disc") = Trim(getO(stkO, cnt, "Disc") & "")
                RTn.Item("Price") = Prc
                RTn.Item("Nett") = TotalNetM
                RTn.Item("Cost") = Csd
                RTn.Item("Profit") = Prft
                RTn.Item("SerialNo") = Trim(getO(stkO, cnt, "SerialNo") & "")
                ' Here CustomerPart fills both RefNote and RefPart.
                RTn.Item("RefNote") = Trim(getO(stkO, cnt, "CustomerPart") & "")
                RTn.Item("RefPart") = Trim(getO(stkO, cnt, "CustomerPart") & "")
                RTn.Item("PartsLabour") = Trim(getO(stkO, cnt, "PartsLabour") & "")
                ' A zero FOB falls back to the line price.
                If Val(getO(stkO, cnt, "FOB") & "") <> 0 Then RTn.Item("FOB") = Val(getO(stkO, cnt, "FOB") & "") Else RTn.Item("FOB") = Prc
                RTn.Item("PreTaxPrice") = PrftPC
                RTn.Item("TaxPrice") = PrftPCEx
                RTn.Item("Freight") = Val(getO(stkO, cnt, "Freight") & "")
                RTn.Item("SalesTax") = Ntax
                RTn.Item("StktransUID") = Val(getO(stkO, cnt, "UID") & "")

                RTn.Item("ProductUID") = 0
                RTn.Item("ProdGrphUID") = 0
                RTn.Item("ProdAltUID") = 0
                RTn.Item("ProdCsgnUID") = 0
                RTn.Item("ProdLcnUID") = 0
                RTn.Item("CsgnGrphUID") = 0
                ' KitCost is set to -1 and the product UIDs to 0, the same as in the SQL-script
                ' version.
                RTn.Item("KitCost") = -1
                RTn.Item("PkSize") = Trim(getO(stkO, cnt, "PkSize") & "")
                RTn.Item("PackSlip") = Trim(getO(stkO, cnt, "PackSlip") & "")
                RT.Rows.Add(RTn)
            Next
            ' Removes earlier rows for this ID before the procedure adds the new ones. Single
            ' quotes in trnID are doubled so the literal stays intact.
            s = "Delete TrnList where ID = '" & Replace(trnID, "'", "''") & "'"

            UpdatedRecords = updateD(s, dbLocation)
            ' A -1 from updateD stops the method before the stored procedure runs, so old rows are
            ' never left alongside new ones.
            If UpdatedRecords = -1 Then Throw New Exception("Error Deleting TRNList ")
            Dim conn As SqlConnection = New SqlConnection(getSQLConnectionString(dbLocation, ""))
            Using conn
                Using cmd As New SqlCommand("GenTrnList", conn)
                    conn.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    ' AddWithValue with a DataTable sends it as a table-valued parameter. Its
                    ' column order and types must match what GenTrnList expects for @trn.
                    Dim p1 As SqlParameter = cmd.Parameters.AddWithValue("@trn", RT)
                    SpRecords = cmd.ExecuteNonQuery()
                End Using
            End Using

            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try
    End Function


End Class
