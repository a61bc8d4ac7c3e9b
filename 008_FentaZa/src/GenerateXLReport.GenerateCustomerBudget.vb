' Builds a budget-versus-actual table in place on the caller's customer rows and returns it. It
' reads the period date, the year-end month and twelve budget percentages. It then sums monthly
' CustGrph sales into the aN columns of the matching customer or group row, spreads each row's
' CustomerBudget across the bN columns, and writes variances (vN) with full-period and
' year-to-date totals. Progress goes out through Report_Progress, and rolling mode renames the
' "Total Year" entry in colArray. Errors do not propagate: the table comes back with TableName set
' to "!" plus the message. Option Compare Text makes string comparisons case-insensitive.
Option Compare Text
Imports System.Web.HttpContext
Imports GemBox.Spreadsheet
Imports System.Web.UI.WebControls
Imports System.Web.UI.Control
Imports System
Imports System.Web.UI
Imports System.Data.SqlClient

Partial Public Class GenerateXLReport
    ''' <summary>
    ''' dtCustomer must already hold the key columns, CustomerBudget and the a1..a12, b1..b12,
    ''' v1..v12 and total columns, optionally with a "formula_" prefix that is stripped below.
    ''' whereSQL is appended after "and", so it must be a bare condition. summaryOnly decides
    ''' whether the group fields are used at all.
    ''' </summary>
    Public Function GenerateCustomerBudget(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, ByVal grpbyfld2 As String, ByVal whereSQL As String _
                        , ByVal dbLocation As String, ByVal dtCustomer As DataTable, ByVal formName As String, ByVal serverIP As String, ByVal rolling12MthYN As Boolean) As DataTable

        Dim dtReturn As New DataTable

        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0.0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)

        Try

            Dim strSQL As String
            Dim tThisFinancial, tLastFinancial, uThisFinancial, uLastFinancial, DiffThisFinancial As Double
            Dim vThisFinancial, vLastFinancial, DiffLastFinancial As Double
            Dim piThisFinancial, piLastFinancial As Double
            Dim iPrdThisFinancial, iPrdLastFinancial As Double
            Dim sum As Double
            Dim aMonth, aYear As Integer
            Dim dtInfo, dtData, dtPBSInfo As DataTable
            Dim dsData As DataSet
            Dim i, x As Integer
            Dim thisCYear, thisCMth, thisFyear, thisFYStartMth As Integer
            Dim thisDate, FinancialDate As DateTime
            Dim daysMth As Integer
            Dim MinRows As Integer
            Dim grpbyfld2a, grpbyfldA, grpbyfld2d, grpbyfldD As String
            Dim grpbyfldSQL, grpbyfld2SQL As String
            Dim drData As DataRow
            Dim drCust As DataRow
            Dim dmth As Integer
            Dim tfld, ufld, vfld As String
            Dim ps() As Single
            Dim currCol As colDetails
            Dim rollingYN As Boolean
            Dim lyDate, tyDate As DateTime
            Dim rStartMth As Integer

            Dim FYSMth As Integer

            ' Grp By ons sent back - do not create here

            strSQL = "Select Name, PbsDate,YearEndMth from Info,PBSInfo"
            ' With no serverIP the query runs directly through NetObj.GetPBSData. Otherwise it is
            ' packed into a request string for NetObj.GetServerData. Only the first table of the
            ' result is used.
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(strSQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strSQL = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, strSQL).Tables(0)
            End If

            ' Only the first row is read for the period date and the year-end month, so an empty
            ' result ends the report here. The Catch turns this exception into the "!" table name.
            If dtInfo.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data Not found...")
            End If


            ''''''''''''''''''''''''''''''''''''''

            ''GET ALL the budget percentages

            ''''''''''''''''''''''''''''''''''''''
            strSQL = "Select * from PbsInfo"
            If serverIP = "" Then
                dtPBSInfo = NetObj.GetPBSData(strSQL, "PBSInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strSQL = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtPBSInfo = NetObj.GetServerData(serverIP, strSQL).Tables(0)
            End If

            If dtPBSInfo.Rows.Count = 0 Then
                Throw New ArgumentException("PBSInfo Data Not found...")
            End If

            ' ps is used at indexes 1 to 12. Each Budget(n) field is a percentage of the annual
            ' budget, and a zero or empty value falls back to an even twelfth. Example: Budget(3)
            ' = 10 gives ps(3) = 0.10, and a blank Budget(4) gives 0.0833. The shares are not
            ' normalised, so twelve values of 10 spread 120% of the budget.
            ReDim ps(12)

            For x = 1 To 12
                tfld = "Budget(" & Trim(Str(x)) & ")"
                If Val(dtPBSInfo.Rows(0)(tfld) & "") <> 0 Then
                    ps(x) = Val(dtPBSInfo.Rows(0)(tfld) & "") / 100
                Else
                    ps(x) = 1 / 12
                End If

            Next
            ''''''''''''''''''''''''''''''''''''''

            ''
            grpbyfldA = ""
            grpbyfld2a = ""
            ' Group fields count only in summary mode. When the first field is empty, both
            ' statements on the single-line If run, so the second field is promoted to first and
            ' then cleared.
            If summaryOnly Then
                'grpby in customer.xxxxx format- changed accodingly
                If grpbyfld = "" Then grpbyfld = grpbyfld2 : grpbyfld2 = ""
                If grpbyfld > "" Then
                    grpbyfldA = grpbyfld
                End If

                If grpbyfld2 > "" Then
                    grpbyfld2a = grpbyfld2
                End If

            End If


            thisDate = CDate(dtInfo.Rows(0).Item("PbsDate"))
            ' Val gives 0 for a missing or non-numeric year-end month, and a 0 then defaults to
            ' month 6.
            FYSMth = Val(dtInfo.Rows(0).Item("YearEndMth") & "")

            If FYSMth = 0 Then
                FYSMth = 6
            End If

            MinRows = dtCustomer.Rows.Count

            ' Blank key values become Chr(31), so every row has a usable primary-key value for
            ' Rows.Find. A code beginning with a space is replaced by a single space. These
            ' changes are written into the caller's table.
            For x = 0 To MinRows - 1
                If grpbyfldA = "" Then
                    If xTrim(dtCustomer.Rows(x)("CustomerCustCode")) = "" Then
                        dtCustomer.Rows(x).Item("CustomerCustCode") = Chr(31)
                    End If

                    If Asc(dtCustomer.Rows(x).Item("CustomerCustCode") & "") = 32 Then
                        dtCustomer.Rows(x).Item("CustomerCustCode") = Chr(32)
                    End If
                Else
                    If grpbyfldA > "" Then
                        If xTrim(dtCustomer.Rows(x)(grpbyfldA.Replace(".", ""))) = "" Then
                            dtCustomer.Rows(x).Item(grpbyfldA.Replace(".", "")) = Chr(31)
                        End If
                    End If
                End If

                If grpbyfld2a > "" Then
                    If xTrim(dtCustomer.Rows(x)(grpbyfld2a.Replace(".", ""))) = "" Then
                        dtCustomer.Rows(x).Item(grpbyfld2a.Replace(".", "")) = Chr(31)
                    End If
                End If

            Next

            ' Stripping "formula_" lets fixed names such as a1, b1, v1 and atotal reach their
            ' columns whatever the prefix. It runs before the keys are set, so the key lookups use
            ' the stripped names too.
            For x = 0 To dtCustomer.Columns.Count - 1
                dtCustomer.Columns(x).ColumnName = dtCustomer.Columns(x).ColumnName.Replace("formula_", "")
            Next
            Dim drSearch(0) As Object

            ' The key columns must match what drSearch holds below. Group fields lose their dots
            ' here, so "customer.area" becomes column "customerarea", while the CustGrph result
            ' names the same field "area".
            If grpbyfldA = "" And grpbyfld2a = "" Then
                dtCustomer.PrimaryKey = {dtCustomer.Columns("CustomerCustCode")}
            End If

            If grpbyfldA > "" And grpbyfld2a = "" Then
                dtCustomer.PrimaryKey = {dtCustomer.Columns(grpbyfldA.Replace(".", ""))}
            End If

            If grpbyfldA > "" And grpbyfld2a > "" Then
                dtCustomer.PrimaryKey = {dtCustomer.Columns(grpbyfldA.Replace(".", "")), dtCustomer.Columns(grpbyfld2a.Replace(".", ""))}
            End If
            ' The period starts in the month after the year-end month, in the year that keeps it
            ' at or before thisDate. Example: a PbsDate in month 3 of year Y with year end 6
            ' starts at month 7 of Y-1, and month 8 of Y starts at month 7 of Y. A year end of 12
            ' starts at month 1 of Y.
            rStartMth = FYSMth + 1

            If Month(thisDate) > FYSMth Then
                thisFyear = Year(thisDate)
            Else
                thisFyear = Year(thisDate) - 1
            End If

            If rStartMth > 12 Then
                rStartMth = 1
                thisFyear = Year(thisDate)
            End If

            rollingYN = rolling12MthYN
            ' Rolling mode instead starts one year back, in the month after thisDate's month.
            ' Month 3 of Y starts at month 4 of Y-1, and month 12 of Y wraps to month 1 of Y.
            If rollingYN Then
                thisFyear = Year(thisDate) - 1
                rStartMth = Month(thisDate) + 1

                If rStartMth > 12 Then
                    thisFyear = thisFyear + 1
                    rStartMth = 1
                End If

            End If


            strSQL = ""
            If grpbyfldA = "" Then
                strSQL = "Select custgrph.custcode,custgrph.month,custgrph.year,custgrph.salesval from CustGrph "
            End If

            If grpbyfldA > "" And grpbyfld2a = "" Then
                strSQL = "Select " & grpbyfldA & ",custgrph.custcode,custgrph.month,custgrph.year,custgrph.salesval from CustGrph "
            End If

            If grpbyfldA > "" And grpbyfld2a > "" Then
                strSQL = "Select " & grpbyfldA & "," & grpbyfld2a & ",custgrph.custcode,custgrph.month,custgrph.year,custgrph.salesval from CustGrph "
            End If

            strSQL = strSQL & " inner join customer on customer.custcode=custgrph.custcode "

            strSQL = strSQL & " where  CustGrph.CustCode >'.' "


            If whereSQL > "" Then
                strSQL = strSQL & " and " & whereSQL & "  "
            End If
            ' Year*12 + Month turns each month into a single number, so the start test works
            ' across year boundaries. There is no upper bound here, and months past the last aN
            ' column are skipped in the loop below.
            strSQL = strSQL & " and (CustGrph.Year*12 + CustGrph.Month) >=(" & Str(thisFyear) & "*12+" & Str(rStartMth) & ") "
            strSQL = strSQL & " order by CustGrph.CustCode,CustGrph.Year,CustGrph.Month"


            If serverIP = "" Then
                dsData = NetObj.GetPBSData(strSQL, "CustGrph", dbLocation, "", 0, False, "", "", False, "")
            Else
                ' < and & are swapped for ` and ^ before the SQL goes into the request string,
                ' because a raw & would split that string into separate parameters.
                strSQL = strSQL.Replace("<", "`").Replace("&", "^")
                strSQL = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsData = NetObj.GetServerData(serverIP, strSQL)
            End If
            'If the data base name starts with ! its an error specified in GetPBSData
            If Mid(dsData.DataSetName, 1, 1) = "!" Then
                Throw New System.Exception(dsData.DataSetName)
            End If


            dtData = dsData.Tables(0)
            For z = 0 To dtData.Rows.Count - 1
                drData = dtData.Rows(z)

                If grpbyfldA = "" And grpbyfld2a = "" Then
                    ' Lookup values are read from the CustGrph result by bare field name, with
                    ' "customer." removed. They are concatenated with "" so that a null becomes an
                    ' empty string.
                    drSearch(0) = drData("CustCode") & ""
                End If

                If grpbyfldA > "" And grpbyfld2a = "" Then
                    drSearch(0) = drData(grpbyfldA.Replace("customer.", "")) & ""
                End If

                If grpbyfldA > "" And grpbyfld2a > "" Then
                    ' A two-column key needs a two-element search array for Rows.Find. ReDim
                    ' clears the array, and both elements are filled right after.
                    ReDim drSearch(1)
                    drSearch(0) = drData(grpbyfldA.Replace("customer.", "")) & ""
                    drSearch(1) = drData(grpbyfld2a.Replace("customer.", "")) & ""
                End If

                drCust = dtCustomer.Rows.Find(drSearch)

                If Not IsNothing(drCust) Then
                    aMonth = drData("Month")
                    aYear = drData("Year")
                    ' dmth is the month offset from the period start, so offset 0 fills a1.
                    ' Example: a start at month 7 of Y-1 and a row for month 9 of Y-1 give dmth 2
                    ' and column a3. Offsets with no aN column are skipped. Rows sharing a key add
                    ' into the same cell, which is how a group row totals its customers.
                    dmth = ((aMonth + aYear * 12) - (rStartMth + thisFyear * 12))

                    ufld = "a" & Trim(Str(dmth + 1))
                    tfld = "b" & Trim(Str(dmth + 1))
                    vfld = "v" & Trim(Str(dmth + 1))
                    If dtCustomer.Columns.Contains(ufld) Then
                        drCust(ufld) = Val(drCust(ufld) & "") + Val(drData("SalesVal") & "")
                        drCust(ufld) = Math.Round(drCust(ufld), 0)
                    End If

                End If

                If z Mod 100 = 0 Then
                    Args.Data = z
                    Args.DataFunction = "Generating Customer Budget :   " & Str(z)
                    Args.DataDuration = 0.0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

            Next
            ' FYTNow is the last column counted year-to-date: the months from the period start to
            ' thisDate, inclusive. Example: a start at month 7 of Y-1 and a PbsDate in month 3 of
            ' Y give 9. Rolling mode counts all 12.
            Dim FYTNow As Integer = 0
            Dim CurrMth As Integer = 0

            tThisFinancial = 0.0
            tLastFinancial = 0.0
            uThisFinancial = 0.0
            uLastFinancial = 0.0
            DiffThisFinancial = 0.0
            vThisFinancial = 0.0
            vLastFinancial = 0.0

            ''set aytn
            FYTNow = (Month(thisDate) + Year(thisDate) * 12) - (rStartMth + thisFyear * 12) + 1
            If rollingYN Then FYTNow = 12
            currMth = 1
            ' currMth is the first column counted year-to-date: 1 normally, and in rolling mode
            ' the column where the current financial year begins. Example: PbsDate month 3 with
            ' year end 6 gives 6-3+1 = 4. In the window starting at month 4 of Y-1, column 4 is
            ' month 7 of Y-1.
            If rollingYN Then
                If Month(thisDate) > FYSMth Then
                    currMth = 12 - (Month(thisDate) - FYSMth) + 1
                Else
                    currMth = FYSMth - Month(thisDate) + 1
                End If
            End If

            For x = 0 To dtCustomer.Rows.Count - 1
                tThisFinancial = 0.0
                tLastFinancial = 0.0
                uThisFinancial = 0.0
                uLastFinancial = 0.0
                uThisFinancial = 0.0
                vThisFinancial = 0.0
                DiffThisFinancial = 0.0
                i = 0

                drCust = dtCustomer.Rows(x)
                ''set abvTn
                For aYear = 1 To 12
                    tfld = "a" & Trim(Str(aYear))
                    ufld = "b" & Trim(Str(aYear))
                    vfld = "v" & Trim(Str(aYear))

                    ' i picks the Budget(n) share for each column, and normally column n uses
                    ' Budget(n). In rolling mode the column is shifted by thisDate's month minus
                    ' the year end, wrapping past 12. With month 10 and year end 6, columns 1 to 8
                    ' use Budget(5) to Budget(12). Then i, left at 12, resets, and columns 9 to 12
                    ' use Budget(1) to Budget(4). With month 3, column 1 uses Budget(10).
                    If rollingYN Then
                        If Month(thisDate) - FYSMth + aYear > 12 Then
                            If i >= 12 Then i = 0
                            i = i + 1
                        Else
                            i = Month(thisDate) - FYSMth + aYear
                            If i < 1 Then i = i + 12
                        End If
                    Else
                        i = aYear
                    End If


                    ' The share is added to any value already in bN and rounded to a whole number.
                    ' Example: a CustomerBudget of 12000 with a share of 0.10 adds 1200.
                    drCust(ufld) = Val(drCust(ufld) & "") + (Val(drCust("CustomerBudget") & "") * ps(i))

                    drCust(ufld) = Math.Round(drCust(ufld), 0)

                    DiffThisFinancial = Val(drCust(tfld) & "") - Val(drCust(ufld) & "")
                    drCust(vfld) = DiffThisFinancial

                    tLastFinancial = tLastFinancial + drCust(tfld)
                    uLastFinancial = uLastFinancial + drCust(ufld)

                    If aYear >= currMth And aYear <= FYTNow Then
                        tThisFinancial = tThisFinancial + drCust(tfld)
                        uThisFinancial = uThisFinancial + drCust(ufld)

                        DiffThisFinancial = Val(drCust(tfld) & "") - Val(drCust(ufld) & "")

                        drCust(vfld) = DiffThisFinancial

                    End If

                Next

                drCust("atotalYTD") = tThisFinancial
                drCust("btotalYTD") = uThisFinancial
                drCust("vtotalYTD") = tThisFinancial - uThisFinancial


                drCust("atotal") = tLastFinancial
                drCust("btotal") = uLastFinancial
                drCust("vtotal") = tLastFinancial - uLastFinancial

                ' CustomerBudget is zeroed once it has been spread, so the returned row holds the
                ' budget only in its bN columns.
                drCust("CustomerBudget") = 0

            Next
            ' Only the first colArray entry titled "Total Year" is renamed. Removing it and
            ' inserting the altered copy at the same index keeps the column order and all its
            ' other settings.
            If rollingYN Then
                For x = 0 To colArray.Count - 1
                    If colArray.Item(x).Text = "Total Year" Then
                        currCol.Text = "Total 12Mths"
                        currCol.Field = colArray.Item(x).Field
                        currCol.Width = colArray.Item(x).Width
                        currCol.Total = colArray.Item(x).Total
                        currCol.Format = colArray.Item(x).Format
                        currCol.Border = colArray.Item(x).Border
                        currCol.Formula = colArray.Item(x).Formula
                        currCol.RowNumber = colArray.Item(x).RowNumber
                        currCol.OrgFormula = colArray.Item(x).OrgFormula
                        colArray.RemoveAt(x)
                        colArray.Insert(x, currCol)
                        Exit For
                    End If
                Next

            End If


            ' The key and the non-null rules set for Rows.Find are lifted before the table is
            ' returned. Columns 0 to 2 are treated as the key columns by position.
            dtCustomer.PrimaryKey = Nothing
            dtCustomer.Columns(0).AllowDBNull = True
            If grpbyfldA > "" Then
                dtCustomer.Columns(1).AllowDBNull = True
            End If
            If grpbyfld2a > "" Then
                dtCustomer.Columns(2).AllowDBNull = True
            End If

            Return dtCustomer


        Catch ex As Exception

            ' Errors reach the caller as a TableName starting with "!", the same form as the
            ' DataSetName check above. Callers must test the name, since nothing is thrown.
            dtCustomer.TableName = "!" & ex.Message
            Return dtCustomer

        End Try

    End Function
End Class
