' Rebuilds the monthly movement and forward totals on each Product record of the Access database
' pbs.mdb, for the month that holds dxDate, from the stock transaction table. The method
' normalises the folder, opens the database and checks that dxDate falls in the month of
' Info.PbsDate. It then finds the first transaction UID of that month and resets every Product row
' whose totals are nonzero or disagree. Three ordered passes over the transactions then add the
' month's movements, add forward amounts and remove forward amounts, seeking each product by its
' Part index. Callers get "Success", or a message that starts with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' dxDate must parse as a date in the current culture, and dbLocation names the folder that
    ''' holds pbs.mdb. Every failure, whether a bad date, the wrong month or a database error, comes
    ''' back as text that starts with "!" instead of being thrown.
    ''' </summary>
    Friend Function CalcProductReconciliation(ByVal dxDate As String, ByVal dbLocation As String) As String
        'FB1165 Reported by phone 4 May 2015
        'Sometimes the closing qty and value don't reflect correctly causing differences in valuations
        Dim errStep As Integer = 0
        ' "." means the application base folder, and "./sub/dir" becomes that folder plus
        ' "sub\dir".
        If dbLocation = "." Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A bare name with no backslash is turned into a path, so "data" becomes "\data" and "a.b"
        ' becomes "a\b". The trailing backslash is added below.
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        ' An empty location falls back to the fixed default folder, and every result ends in a
        ' backslash before "pbs.mdb" is appended.
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If
        Dim dbServer As Access.Dao.Database
        Dim dbRecordSet As Access.Dao.Recordset
        Dim tbPBSTrans As Access.Dao.Recordset
        Dim tbStkTrans As Access.Dao.Recordset
        Dim tbBusInfo As Access.Dao.Recordset
        Try
        dbServer = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
        tbPBSTrans = dbServer.OpenRecordset("Select PbsDate from Info")
        tbBusInfo = dbServer.OpenRecordset("Select Activated999 from Businfo")
        Dim mbActivated999 As Boolean = tbBusInfo("Activated999").Value
        tbBusInfo.Close()
        Dim dbDate As Date = tbPBSTrans("PbsDate").Value
        ' A dxDate that is not a date throws here, and the Catch turns it into a "!" message.
        Dim dxTransDate As Date = CDate(dxDate)
        tbPBSTrans.Close()
        ' Only the current PbsDate month can be rebuilt. A date in another month or year closes
        ' the database and returns before anything is changed.
        If Month(dbDate) <> Month(dxTransDate) Or Year(dbDate) <> Year(dxTransDate) Then
            dbServer.Close()
            Return "!The date should be in the month of " & dbDate.ToString
        End If
        ' The Product table is opened directly with the Part index because the three passes below
        ' locate each product with Seek.
        dbRecordSet = dbServer.OpenRecordset("Product")
        dbRecordSet.Index = "Part"
            Dim recnoFr As Double = 0
            ' dxMonth is the first day of dxDate's month. dxFrom and dxTo bound the month up to
            ' dxDate, written as dd/MMM/yyyy for the # date literals in the queries.
            Dim dxMonth As Date = Convert.ToDateTime(Format(dxTransDate, "01/MMM/yyyy"))
            Dim dxFrom As String = dxMonth.ToString("dd/MMM/yyyy")
            Dim dxTo As String = dxTransDate.ToString("dd/MMM/yyyy")
            Dim stktransSql As String
            Dim pbstransSql As String
            ' Activated999 only chooses whether the queries read the pbo or the pbs schema. Each
            ' query string is then passed through PBS.setDBOpenString with dbLocation before it is
            ' opened.
            If Not mbActivated999 Then
                stktransSql = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate  from pbs.pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id where date >= #" & dxFrom & "# order by date asc ,stktrans.uid asc"
                pbstransSql = "SELECT  top 1 duedate, uid as stktransuid from pbs.stktrans where duedate>= #" + dxFrom + "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
            Else
                stktransSql = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate  from pbo.pbstrans inner join pbo.stktrans on stktrans.id = pbstrans.id where  date >= #" & dxFrom & "# order by date asc ,stktrans.uid asc"
                pbstransSql = "SELECT  top 1 duedate, uid as stktransuid from pbo.stktrans where duedate>= #" + dxFrom + "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
            End If
            stktransSql = PBS.setDBOpenString(stktransSql, dbLocation)
            Dim stkTran As Access.Dao.Recordset = dbServer.OpenRecordset(stktransSql)
            pbstransSql = PBS.setDBOpenString(pbstransSql, dbLocation)
            Dim pbsTran As Access.Dao.Recordset = dbServer.OpenRecordset(pbstransSql)

            ' recnoFr starts as the UID of the earliest stock transaction, ordered by date and
            ' then UID, whose joined pbstrans date is on or after the first of the month.
            If stkTran.RecordCount > 0 Then recnoFr = stkTran("stktransuid").Value

            If pbsTran.RecordCount > 0 Then
                ' The first ST transaction due this month replaces it when its UID is smaller or
                ' when nothing was found. With 500 from the join and 480 from ST, recnoFr is 480.
                If pbsTran("stktransuid").Value < recnoFr Or recnoFr = 0 Then
                    recnoFr = pbsTran("stktransuid").Value
                End If
            End If

            stkTran.Close()
            pbsTran.Close()

            ' When no transaction of the month exists, recnoFr stays 0 and nothing is reset or
            ' rebuilt, yet the method still returns Success.
            If recnoFr > 0 Then
                Dim sqlTrans As String
                Dim tbTrans As Access.Dao.Recordset
                sqlTrans = "Select"
                sqlTrans &= " IEQty,GIQty,STQty,TIQty,KTQty,IEVal, GIVal,STVal,TIVal,KTVal,FwdIEQty, FwdIEVal,FwdGIQty, FwdGIVal"
                sqlTrans &= ", OpeningQty,OpeningVal, ClosingQty,ClosingVal, InStkQty, InStkVal, OpenQty, OpenVal, AveCost "
                sqlTrans &= " from Product"
                ' The filter picks products with any nonzero movement or forward total, an opening
                ' that differs from OpenQty or OpenVal, InStkQty differing from ClosingQty, or a
                ' ClosingVal more than 0.01 away from InStkQty times AveCost.
                sqlTrans &= " where (ieqty <>0 or giqty <>0 or stqty <>0 or ktqty <>0 or tiqty <>0 or ieval <>0 or gival <>0 or stval <>0 or ktval <>0 or tival <>0 or fwdieqty<>0 or fwdieval<>0 or fwdgiqty<>0 or fwdgival<>0"
                sqlTrans &= " or instkqty<>closingqty or openingqty<>openqty  or openingval<>openval or (closingval- (instkqty * avecost) <-.01 or  closingval - (instkqty * avecost) >.01))"
                tbTrans = dbServer.OpenRecordset(sqlTrans)
                If tbTrans.RecordCount > 0 Then
                    tbTrans.MoveFirst()
                    Do Until tbTrans.EOF
                        EditRec(tbTrans)
                        tbTrans("IEQty").Value = 0
                        tbTrans("GIQty").Value = 0
                        tbTrans("STQty").Value = 0
                        tbTrans("TIQty").Value = 0
                        tbTrans("KTQty").Value = 0
                        tbTrans("IEVal").Value = 0
                        tbTrans("GIVal").Value = 0
                        tbTrans("STVal").Value = 0
                        tbTrans("TIVal").Value = 0
                        tbTrans("KTVal").Value = 0
                        tbTrans("OpeningQty").Value = 0
                        tbTrans("OpeningVal").Value = 0
                        tbTrans("ClosingQty").Value = 0
                        tbTrans("ClosingVal").Value = 0
                        tbTrans("FwdIEQTY").Value = 0
                        tbTrans("FwdIEVal").Value = 0
                        tbTrans("FwdGIQTY").Value = 0
                        tbTrans("FwdGIVal").Value = 0
                        ' Each selected row has its movement totals zeroed, takes its opening from
                        ' OpenQty and OpenVal, and takes its closing from InStkQty valued at
                        ' AveCost. The passes below then rebuild the movements from zero.
                        tbTrans("InStkVal").Value = Val(tbTrans("InStkQty").Value & "") * Val(tbTrans("AveCost").Value & "")
                        tbTrans("OpeningQty").Value = Val(tbTrans("OpenQty").Value & "")
                        tbTrans("OpeningVal").Value = Val(tbTrans("OpenVal").Value & "")
                        tbTrans("ClosingQty").Value = Val(tbTrans("InStkQty").Value & "")
                        tbTrans("ClosingVal").Value = Val(tbTrans("InStkQty").Value & "") * Val(tbTrans("AveCost").Value & "")
                        UpdateRec(tbTrans)
                        tbTrans.MoveNext()
                    Loop
                    tbTrans.Close()
                End If
                Dim sqlStk As String
                'Do running balances in Stktran from recnoFr
                If Not mbActivated999 Then
                    ' Pass one adds every IE, TI, GI, KM or ST transaction from recnoFr onward, in
                    ' UID order, to the product's movement totals for the month.
                    sqlStk = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    sqlStk &= " where stktrans.UID >= " & recnoFr & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    sqlStk &= " order by stktrans.uid"
                Else
                    sqlStk = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    sqlStk &= " where stktrans.UID >= " & recnoFr & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    sqlStk &= " order by stktrans.uid"

                End If
                sqlStk = PBS.setDBOpenString(sqlStk, dbLocation)
                tbStkTrans = dbServer.OpenRecordset(sqlStk)
                If tbStkTrans.RecordCount > 0 Then
                    tbStkTrans.MoveFirst()
                    Do Until tbStkTrans.EOF
                        ' A transaction whose Part has no Product row is skipped. Each change is
                        ' made between EditRec and UpdateRec on the sought record.
                        dbRecordSet.Seek("=", tbStkTrans("Part").Value & "")
                        If Not dbRecordSet.NoMatch Then
                            EditRec(dbRecordSet)
                            ' IE and TI both count as IE, valued at Supp times Cost. GI and ST use
                            ' the transaction's Nett as the value instead.
                            If tbStkTrans("Trntype").Value & "" = "IE" Or tbStkTrans("Trntype").Value & "" = "TI" Then
                                dbRecordSet("IEQty").Value = Val(dbRecordSet("IEQty").Value & "") + Val(tbStkTrans("Supp").Value & "")
                                dbRecordSet("IEVal").Value = Val(dbRecordSet("IEVal").Value & "") + (Val(tbStkTrans("Supp").Value & "") * Val(tbStkTrans("Cost").Value & ""))
                            End If
                            If tbStkTrans("Trntype").Value & "" = "GI" Then
                                dbRecordSet("GIQty").Value = Val(dbRecordSet("GIQty").Value & "") + Val(tbStkTrans("Supp").Value & "")
                                dbRecordSet("GIVal").Value = Val(dbRecordSet("GIVal").Value & "") + Val(tbStkTrans("Nett").Value & "")
                            End If
                            If tbStkTrans("Trntype").Value & "" = "ST" Then
                                dbRecordSet("STQty").Value = Val(dbRecordSet("STQty").Value & "") + Val(tbStkTrans("Supp").Value & "")
                                dbRecordSet("STVal").Value = Val(dbRecordSet("STVal").Value & "") + Val(tbStkTrans("Nett").Value & "")
                            End If
                            ' KM is valued at the product's AveCost. A row with a SuppPart
                            ' subtracts, so Supp 2 at an AveCost of 5 lowers KTQty by 2 and KTVal
                            ' by 10, and a row without a SuppPart adds the same amounts.
                            If tbStkTrans("Trntype").Value & "" = "KM" Then
                                If Trim(tbStkTrans("SuppPart").Value & "") > "" Then
                                    dbRecordSet("KTQty").Value = Val(dbRecordSet("KTQty").Value & "") - Val(tbStkTrans("Supp").Value & "")
                                    dbRecordSet("KTVal").Value = Val(dbRecordSet("KTVal").Value & "") - (Val(dbRecordSet("AveCost").Value & "") * Val(tbStkTrans("Supp").Value & ""))
                                Else
                                    dbRecordSet("KTQty").Value = Val(dbRecordSet("KTQty").Value & "") + Val(tbStkTrans("Supp").Value & "")
                                    dbRecordSet("KTVal").Value = Val(dbRecordSet("KTVal").Value & "") + (Val(dbRecordSet("AveCost").Value & "") * Val(tbStkTrans("Supp").Value & ""))
                                End If
                            End If
                            UpdateRec(dbRecordSet)
                        End If
                        tbStkTrans.MoveNext()
                    Loop
                End If
                tbStkTrans.Close()
                If Not mbActivated999 Then
                    ' Pass two takes transactions recorded before recnoFr but due within dxFrom to
                    ' dxTo, and adds them to the forward totals.
                    sqlStk = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    sqlStk &= " where (duedate >=# " & dxFrom & "# and duedate <=# " & dxTo & "#) and stktrans.UID < " & recnoFr & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    sqlStk &= " order by stktrans.uid"
                Else
                    sqlStk = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    sqlStk &= " where (duedate >=# " & dxFrom & "# and duedate <=# " & dxTo & "#) and stktrans.UID < " & recnoFr & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    sqlStk &= " order by stktrans.uid"

                End If
                sqlStk = PBS.setDBOpenString(sqlStk, dbLocation)
                tbStkTrans = dbServer.OpenRecordset(sqlStk)
                If tbStkTrans.RecordCount > 0 Then
                    tbStkTrans.MoveFirst()
                    Do Until tbStkTrans.EOF
                        dbRecordSet.Seek("=", tbStkTrans("Part").Value & "")
                        If Not dbRecordSet.NoMatch Then
                            EditRec(dbRecordSet)
                            ' Only IE, TI and GI change the forward totals. KM and ST rows are
                            ' selected but change nothing in this pass or the next.
                            If tbStkTrans("Trntype").Value & "" = "IE" Or tbStkTrans("Trntype").Value & "" = "TI" Then
                                dbRecordSet("FwdIEQty").Value = Val(dbRecordSet("FwdIEQty").Value & "") + Val(tbStkTrans("Supp").Value & "")
                                dbRecordSet("FwdIEVal").Value = Val(dbRecordSet("FwdIEVal").Value & "") + (Val(tbStkTrans("Supp").Value & "") * Val(tbStkTrans("Cost").Value & ""))
                            End If
                            If tbStkTrans("Trntype").Value & "" = "GI" Then
                                dbRecordSet("FwdGIQty").Value = Val(dbRecordSet("FwdGIQty").Value & "") + Val(tbStkTrans("Supp").Value & "")
                                dbRecordSet("FwdGIVal").Value = Val(dbRecordSet("FwdGIVal").Value & "") + Val(tbStkTrans("Nett").Value & "")
                            End If
                            UpdateRec(dbRecordSet)
                        End If
                        tbStkTrans.MoveNext()
                    Loop
                End If
                tbStkTrans.Close()
                'Fwd
                If Not mbActivated999 Then
                    ' Pass three takes transactions from recnoFr onward that are due outside the
                    ' month, and subtracts them from the forward totals.
                    sqlStk = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    sqlStk &= " where (duedate<# " & dxFrom & "# or  duedate ># " & dxTo & "#) and stktrans.UID >= " & recnoFr & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    sqlStk &= " order by stktrans.uid"
                Else
                    sqlStk = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    sqlStk &= " where (duedate<# " & dxFrom & "# or  duedate ># " & dxTo & "#) and stktrans.UID >= " & recnoFr & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    sqlStk &= " order by stktrans.uid"
                End If
                sqlStk = PBS.setDBOpenString(sqlStk, dbLocation)
                tbStkTrans = dbServer.OpenRecordset(sqlStk)
                If tbStkTrans.RecordCount > 0 Then
                    tbStkTrans.MoveFirst()
                    Do Until tbStkTrans.EOF
                        dbRecordSet.Seek("=", tbStkTrans("Part").Value & "")
                        If Not dbRecordSet.NoMatch Then
                            EditRec(dbRecordSet)
                            If tbStkTrans("Trntype").Value & "" = "IE" Or tbStkTrans("Trntype").Value & "" = "TI" Then
                                ' A GI of 3 due next month adds 3 to GIQty in pass one and takes 3
                                ' from FwdGIQty here.
                                dbRecordSet("FwdIEQty").Value = Val(dbRecordSet("FwdIEQty").Value & "") - Val(tbStkTrans("Supp").Value & "")
                                dbRecordSet("FwdIEVal").Value = Val(dbRecordSet("FwdIEVal").Value & "") - (Val(tbStkTrans("Supp").Value & "") * Val(tbStkTrans("Cost").Value & ""))
                            End If
                            If tbStkTrans("Trntype").Value & "" = "GI" Then
                                dbRecordSet("FwdGIQty").Value = Val(dbRecordSet("FwdGIQty").Value & "") - Val(tbStkTrans("Supp").Value & "")
                                dbRecordSet("FwdGIVal").Value = Val(dbRecordSet("FwdGIVal").Value & "") - Val(tbStkTrans("Nett").Value & "")
                            End If
                            UpdateRec(dbRecordSet)
                        End If
                        tbStkTrans.MoveNext()
                    Loop
                End If
                tbStkTrans.Close()
            End If
            dbRecordSet.Close()
            dbServer.Close()
            ' Success is returned only after the product table and the database have both been
            ' closed.
            Return Trim("Success")
        Catch ex As Exception
            ' The error is logged under the class and method name. Failures while closing are
            ' ignored, so the caller still gets the original message after "!".
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Try
                If dbRecordSet IsNot Nothing Then dbRecordSet.Close()
                dbServer.Close()
            Catch
            End Try
            Return "!" & ex.Message
        End Try
    End Function

End Class
