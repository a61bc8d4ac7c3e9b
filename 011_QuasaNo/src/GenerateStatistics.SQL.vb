' Advances the SQL edition's accounting period and records branch transfers in the prodcsgn
' totals. SetNewPeriodSQL moves Info.PbsDate to the first of the next month and stores the highest
' stktrans uid in BusInfo.lastmthuid. generateBranchTransfersSQL adds the quantity and value of
' 'BT' stock lines to prodcsgn, first for the source area and then for the destination area. Both
' methods open the one shared sqldb connection and close it on success and in their handlers. On
' failure they log the error and return "!" with the message.
Imports System.Reflection
' Members of GenerateStatistics that only 012's copy (012_PeachDataServerSQL/src/GenerateStatistics.*.vb) held:
' the SQL edition's new period and branch transfer runs, called by 012's WelriNia. The rest is built from this part's pieces.
Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Scratch buffers for the statement being built; both methods overwrite them on each step, so
    ''' they carry no state between calls.
    ''' </summary>
    Dim strUpdate As String = ""
    Dim strDT As String = ""
    Dim sqldb As New SQLDBConn

    Public Function SetNewPeriodSQL(dblocation As String)
        Try
            If sqldb.open(dblocation, "") = False Then Throw New System.Exception(sqldb.ErrorMessage)
            Dim bi As DataRow = sqldb.getData("Select pbsdate, activated999, CsgnYN, BOMonths, COMonths, SOMonths,IndustryStyle,YearEndMth from info,pbsinfo,businfo", "").Tables(0).Rows(0)
            Dim lcLastPeriodDate As Date = CType(bi("PbsDate"), Date)
            ' DateAdd moves PbsDate one month on, and the "01/MMM/yyyy" format fixes the day to
            ' the 1st. A PbsDate on the 20th of March becomes the 1st of April.
            Dim lcCurrentDate As Date = CType(DateAdd(DateInterval.Month, 1, lcLastPeriodDate).ToString("01/MMM/yyyy"), Date)
            ' PeriodNo and YearNo come from the new date, so a December period becomes period 1 of
            ' the next year.
            strUpdate = "Update Info set PbsDate = '" & lcCurrentDate.ToString("01/MMM/yyyy") & "', PeriodNo =" & Month(lcCurrentDate) & ",YearNo = " & Year(lcCurrentDate)
            If sqldb.UpdateData(strUpdate) = False Then Throw New System.Exception(sqldb.ErrorMessage)

            Dim sqlQuery As String = ""
            Dim tmp As DataSet
            ' Ordering by uid descending with top 1 returns the highest uid, which marks where the
            ' closed period's stock lines end.
            sqlQuery = "select top 1 uid from stktrans order by uid desc"
            tmp = sqldb.getData(sqlQuery, "")
            If Mid(tmp.DataSetName, 1, 1) = "!" Then Throw New System.Exception(tmp.DataSetName)
            ' An empty stktrans has no uid to record, so lastmthuid is left as it is.
            If tmp.Tables(0).Rows.Count > 0 Then
                Dim currentID As Double = CType(tmp.Tables(0).Rows(0)("UID"), Double)
                ' Str puts a leading space before a positive number, and Trim removes it before
                ' the value goes into the statement.
                strUpdate = "Update BusInfo set lastmthuid = " & Trim(Str(currentID))
                If sqldb.UpdateData(strUpdate) = False Then Throw New System.Exception(sqldb.ErrorMessage)
            End If
            sqldb.close()
            Return "Success"
        Catch ex As System.Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The error is kept in errorMessage as well as returned, both with the "!" prefix that
            ' callers test for.
            errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try
    End Function
    Public Function generateBranchTransfersSQL(ByVal DBLocation As String) As String
        Try

            Dim fromItem As String = ""
            Dim toItem As String = ""
            Dim maxItem As String = ""
            Dim complete As Boolean = False

            Dim RBSyn As Boolean = False
            Dim csgn As Boolean = False

            Dim ProductCnt As Integer = 0
            Dim CustCnt As Integer = 0
            Dim SupplierCnt As Integer = 0

            Dim watch = New Stopwatch()
            watch.Start()

            If sqldb.open(DBLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)

            Dim dt As DataTable
            Dim Dr As DataRow
            Dr = sqldb.getData("Select pbsdate, activated999, CsgnYN, BOMonths, COMonths, SOMonths,IndustryStyle,YearEndMth from info,pbsinfo,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = Dr("PbsDate")
            Dim Activated999 As Boolean = Dr("Activated999")
            csgn = Dr("CsgnYN")
            Dim industryStyle As String = Trim(Dr("industryStyle") & "")

            'check is any data is selected
            strUpdate = "Select Part,TrnType,Ord,Supp,Price,Nett,FromArea,ToArea,Status from pbo.Stktrans " + _
                        "where (id like 'BT%' and supp <> 0)" + _
                        " order by part"
            Dim Table As DataTable = sqldb.getData(strUpdate, "").Tables(0)

            If Table.Rows.Count = 0 Then
                sqldb.close()
                Return ""
            End If

            'ES only update prodcsgn
            strUpdate = "(SELECT stktrans.part,stktrans.fromarea"

            'NO Consolidate then
            strUpdate = strUpdate & ", sum(stktrans.supp) AS [jcordqty]"
            strUpdate = strUpdate & ", sum(stktrans.supp) * min(isnull(product.avecost,0)) as [jcordval]"

            strUpdate = strUpdate & " FROM stktrans inner Join product on product.part = stktrans.part"
            strUpdate = strUpdate & " where  stktrans.id  like 'BT%' and stktrans.part >=''" & " and stktrans.status='R'"

            strUpdate = strUpdate & " GROUP BY stktrans.part, stktrans.fromarea"
            strUpdate = strUpdate & ") as dvdt_stktrans"

            strDT = strUpdate
            strUpdate = "UPDATE prodcsgn set"
            'No consolidation then
            strUpdate = strUpdate & " prodcsgn.[jcordqty] = prodcsgn.[jcordqty] + isnull(dvdt_stktrans.[jcordqty],0)"
            strUpdate = strUpdate & ",prodcsgn.[jcordval] =  prodcsgn.[jcordval] + isnull(dvdt_stktrans.[jcordval],0)"

            ' Because this is an inner join on part and area, prodcsgn rows with no transfers stay
            ' unchanged. Transfers with no matching prodcsgn row add nothing.
            strUpdate = strUpdate & "  from prodcsgn INNER JOIN " + strDT + " ON prodcsgn.part=dvdt_stktrans.part and prodcsgn.area=dvdt_stktrans.fromarea"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            ' The destination side counts both 'R' and 'T' statuses and groups by toarea. Its
            ' totals go into suppordqty and suppordval rather than the jcord columns.
            strUpdate = "(SELECT stktrans.part,stktrans.toarea"

            'NO Consolidate then
            strUpdate = strUpdate & ", sum(stktrans.supp) AS [jcordqty]"
            strUpdate = strUpdate & ", sum(stktrans.supp) * min(isnull(product.avecost,0)) as [jcordval]"


            strUpdate = strUpdate & " FROM stktrans inner Join product on product.part = stktrans.part"
            strUpdate = strUpdate & " where  stktrans.id  like 'BT%' and stktrans.part >=''" & " and (stktrans.status='R' or stktrans.status='T')"

            strUpdate = strUpdate & " GROUP BY stktrans.part, stktrans.toarea"
            strUpdate = strUpdate & ") as dvdt_stktrans"

            strDT = strUpdate
            strUpdate = "UPDATE prodcsgn set"
            'No consolidation then
            strUpdate = strUpdate & " prodcsgn.[suppordqty] = prodcsgn.[suppordqty] + isnull(dvdt_stktrans.[jcordqty],0)"
            strUpdate = strUpdate & ",prodcsgn.[suppordval] =  prodcsgn.[suppordval] + isnull(dvdt_stktrans.[jcordval],0)"

            strUpdate = strUpdate & "  from prodcsgn INNER JOIN " + strDT + " ON prodcsgn.part=dvdt_stktrans.part and prodcsgn.area=dvdt_stktrans.toarea"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            watch.Stop()
            sqldb.close()

            ' On success this returns "", the same as when no transfers exist. The other method
            ' returns "Success" instead.
            Return ""
        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try

    End Function
End Class
