' Rebuilds the period stock totals on Product rows in a DAO-opened Access database, and writes
' text to a file. CalcProductReconciliation turns dbLocation into a folder, opens pbs.mdb there
' and checks that dxDate falls in the month of Info.PbsDate. It then finds a starting
' stock-transaction UID, resets the Product rows whose totals or balances disagree, and replays
' Stktrans rows in three passes through a Part-indexed Product recordset. The schema (pbs or pbo)
' depends on Businfo.Activated999. Every outcome is returned as text: "Success", or a message that
' starts with "!". StoreOrder logs any failure instead of throwing.
Imports System.Web.Services
Imports Microsoft.Office.Interop.Access

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' dxDate must convert to a Date. dbLocation may be ".", a "./" relative path, a bare dotted
    ''' name, an empty string or a full folder path.
    ''' </summary>
    Friend Function CalcProductReconciliation(ByVal dxDate As String, ByVal dbLocation As String) As String
        ' "." means the application's base directory.
        If dbLocation = "." Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
        End If
        ' "./data/shop" becomes the base directory followed by "data\shop". Mid skips the two
        ' leading characters, and the slashes are flipped afterwards.
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A name with no backslash is treated as a path: "shop" becomes "\shop", and "a.b" becomes
        ' "a\b".
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        ' A trailing backslash is needed because "pbs.mdb" is appended directly.
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Dim db As Dao.Database
        Dim rs, rs3, rs4, rs5 As Dao.Recordset
        Dim activated999 As Boolean

        Dim pbsDate As Date
        Dim corDate As Date

        Dim dxDateFirst As Date
        Dim qry, dateFirst, OrderDate As String
        Dim StkTransUid As Double
        Dim qrySTT, qrySTTDocDate As String


        Try
        ' The database is opened non-exclusive and writable, because Product rows are edited
        ' below.
        db = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)

        rs = db.OpenRecordset("Select PbsDate from Info")
        rs3 = db.OpenRecordset("Select Activated999 from Businfo")
        ' This flag picks the pbs or pbo schema for every Stktrans query below.
        activated999 = rs3.Fields("Activated999").Value
        rs3.Close()
        pbsDate = rs.Fields("PbsDate").Value
        ' The string converts implicitly to a Date. A value that cannot be read as a date throws
        ' and ends in the Catch as a "!" message.
        corDate = dxDate
        rs.Close()

        ' Only dates in the same month and year as PbsDate are accepted. For example, a date in
        ' the following month is rejected before anything is changed.
        If Month(pbsDate) <> Month(corDate) Or Year(pbsDate) <> Year(corDate) Then
            CalcProductReconciliation = "!The date should be in the month of " & pbsDate.ToString
            db.Close()
            Exit Function
        End If

        ' A table-type recordset on the Part index lets Seek find the Product row for each
        ' transaction's part.
        rs4 = db.OpenRecordset("Product")
        rs4.Index = "Part"

            StkTransUid = 0

            ' The literal "01" in the format gives the first day of corDate's month, which
            ' converts back to a Date.
            dxDateFirst = Format(corDate, "01/MMM/yyyy")

            dateFirst = dxDateFirst.ToString("dd/MMM/yyyy")
            OrderDate = corDate.ToString("dd/MMM/yyyy")
            If Not activated999 Then

                ' qry finds the earliest transaction dated on or after the first of the month.
                ' qrySTT finds the earliest ST transaction due on or after it. Both are ordered so
                ' that ties go to the lowest UID.
                qry = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate  from pbs.pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id where date >= #" & dateFirst & "# order by date asc ,stktrans.uid asc"
                qrySTT = "SELECT  top 1 duedate, uid as stktransuid from pbs.stktrans where duedate>= #" & dateFirst & "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
            Else
                qry = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate  from pbo.pbstrans inner join pbo.stktrans on stktrans.id = pbstrans.id where  date >= #" & dateFirst & "# order by date asc ,stktrans.uid asc"
                qrySTT = "SELECT  top 1 duedate, uid as stktransuid from pbo.stktrans where duedate>= #" & dateFirst & "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
            End If
            qry = PBS.setDBOpenString(qry, dbLocation)
            rs5 = db.OpenRecordset(qry)
            qrySTT = PBS.setDBOpenString(qrySTT, dbLocation)
            rs3 = db.OpenRecordset(qrySTT)
            ' StkTransUid stays 0 when neither query returns a row. In that case no totals are
            ' rebuilt, yet the function still reports Success.
            If rs5.RecordCount > 0 Then
                StkTransUid = rs5.Fields("stktransuid").Value
            End If
            If rs3.RecordCount > 0 Then
                ' The smaller of the two UIDs wins. Zero means that none has been found yet.
                If rs3.Fields("stktransuid").Value < StkTransUid Or StkTransUid = 0 Then
                    StkTransUid = rs3.Fields("stktransuid").Value
                End If
            End If
            rs5.Close()
            rs3.Close()
            If StkTransUid > 0 Then


                'stuff for optimisation
                Dim product1 As String
                product1 = "Select"
                product1 = product1 + " IEQty,GIQty,STQty,TIQty,KTQty,IEVal, GIVal,STVal,TIVal,KTVal,FwdIEQty, FwdIEVal,FwdGIQty, FwdGIVal"
                product1 = product1 + ", OpeningQty,OpeningVal, ClosingQty,ClosingVal, InStkQty, InStkVal, OpenQty, OpenVal, AveCost "
                product1 = product1 + " from Product"

                ' Only rows with a non-zero period total are reset. So are rows whose InStkQty
                ' differs from ClosingQty, whose opening fields differ, or whose ClosingVal is
                ' more than 0.01 away from InStkQty times AveCost. Rows already in a reset state
                ' are left alone.
                product1 = product1 + " where (ieqty <>0 or giqty <>0 or stqty <>0 or ktqty <>0 or tiqty <>0 or ieval <>0 or gival <>0 or stval <>0 or ktval <>0 or tival <>0 or fwdieqty<>0 or fwdieval<>0 or fwdgiqty<>0 or fwdgival<>0"
                product1 = product1 + " or instkqty<>closingqty or openingqty<>openqty  or openingval<>openval or (closingval- (instkqty * avecost) <-.01 or  closingval - (instkqty * avecost) >.01))"

                rs3 = db.OpenRecordset(product1)
                If rs3.RecordCount > 0 Then
                    rs3.MoveFirst()
                    Do While Not rs3.EOF

                        ' Every change to a row is wrapped between EditRec and UpdateRec. The same
                        ' pairing is used for rs4 in the passes below.
                        EditRec(rs3)

                        rs3.Fields("IEQty").Value = 0
                        rs3.Fields("GIQty").Value = 0
                        rs3.Fields("STQty").Value = 0
                        rs3.Fields("TIQty").Value = 0
                        rs3.Fields("KTQty").Value = 0

                        rs3.Fields("IEVal").Value = 0
                        rs3.Fields("GIVal").Value = 0
                        rs3.Fields("STVal").Value = 0
                        rs3.Fields("TIVal").Value = 0
                        rs3.Fields("KTVal").Value = 0

                        rs3.Fields("OpeningQty").Value = 0
                        rs3.Fields("OpeningVal").Value = 0
                        rs3.Fields("ClosingQty").Value = 0
                        rs3.Fields("ClosingVal").Value = 0

                        rs3.Fields("FwdIEQTY").Value = 0
                        rs3.Fields("FwdIEVal").Value = 0
                        rs3.Fields("FwdGIQTY").Value = 0
                        rs3.Fields("FwdGIVal").Value = 0


                        ' The stock value is InStkQty times AveCost: 4 units at 2.50 gives 10.00.
                        ' The same product is written to ClosingVal.
                        rs3.Fields("InStkVal").Value = Val(rs3.Fields("InStkQty").Value & "") * Val(rs3.Fields("AveCost").Value & "")

                        ' The opening figures are copied from OpenQty and OpenVal, and the closing
                        ' quantity from InStkQty. This overwrites the zeros set just above.
                        rs3.Fields("OpeningQty").Value = Val(rs3.Fields("OpenQty").Value & "")
                        rs3.Fields("OpeningVal").Value = Val(rs3.Fields("OpenVal").Value & "")
                        rs3.Fields("ClosingQty").Value = Val(rs3.Fields("InStkQty").Value & "")
                        rs3.Fields("ClosingVal").Value = Val(rs3.Fields("InStkQty").Value & "") * Val(rs3.Fields("AveCost").Value & "")

                        UpdateRec(rs3)
                        rs3.MoveNext()
                    Loop
                    rs3.Close()
                End If


                If Not activated999 Then
                    ' The first pass adds every IE, TI, GI, KM and ST transaction from the
                    ' starting UID onward to the period totals, in UID order.
                    qrySTTDocDate = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    qrySTTDocDate = qrySTTDocDate + " where stktrans.UID >= " & StkTransUid & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    qrySTTDocDate = qrySTTDocDate + " order by stktrans.uid"
                Else
                    qrySTTDocDate = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    qrySTTDocDate = qrySTTDocDate + " where stktrans.UID >= " & StkTransUid & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    qrySTTDocDate = qrySTTDocDate + " order by stktrans.uid"
                End If
                qrySTTDocDate = PBS.setDBOpenString(qrySTTDocDate, dbLocation)
                rs5 = db.OpenRecordset(qrySTTDocDate)

                If rs5.RecordCount > 0 Then
                    rs5.MoveFirst()
                    While Not rs5.EOF
                        '*** Transsupp was replaced with transnett so calculate using supp
                        rs4.Seek("=", rs5.Fields("Part").Value & "")
                        If Not rs4.NoMatch Then
                            EditRec(rs4)
                            ' IE and TI both count as IE. Their value is Supp times Cost, so 5
                            ' units at 2.00 add 10.00 to IEVal.
                            If rs5.Fields("Trntype").Value & "" = "IE" Or rs5.Fields("Trntype").Value & "" = "TI" Then
                                rs4.Fields("IEQty").Value = Val(rs4.Fields("IEQty").Value & "") + Val(rs5.Fields("Supp").Value & "")
                                rs4.Fields("IEVal").Value = Val(rs4.Fields("IEVal").Value & "") + Val(rs5.Fields("Supp").Value & "") * Val(rs5.Fields("Cost").Value & "")
                            End If

                            ' GI and ST take their value from Nett rather than from Supp times
                            ' Cost.
                            If rs5.Fields("Trntype").Value & "" = "GI" Then
                                rs4.Fields("GIQty").Value = Val(rs4.Fields("GIQty").Value & "") + Val(rs5.Fields("Supp").Value & "")
                                rs4.Fields("GIVal").Value = Val(rs4.Fields("GIVal").Value & "") + Val(rs5.Fields("Nett").Value & "")
                            End If

                            If rs5.Fields("Trntype").Value & "" = "ST" Then
                                rs4.Fields("STQty").Value = Val(rs4.Fields("STQty").Value & "") + Val(rs5.Fields("Supp").Value & "")
                                rs4.Fields("STVal").Value = Val(rs4.Fields("STVal").Value & "") + Val(rs5.Fields("Nett").Value & "")
                            End If

                            ' For KM, a non-blank SuppPart subtracts the quantity and a blank one
                            ' adds it, both valued at the product's AveCost. For example, 3 units
                            ' at an AveCost of 4.00 change KTVal by 12.00 in that direction.
                            If rs5.Fields("Trntype").Value & "" = "KM" Then
                                If Trim(rs5.Fields("SuppPart").Value & "") > "" Then
                                    rs4.Fields("KTQty").Value = Val(rs4.Fields("KTQty").Value & "") - Val(rs5.Fields("Supp").Value & "")
                                    rs4.Fields("KTVal").Value = Val(rs4.Fields("KTVal").Value & "") - Val(rs4.Fields("AveCost").Value & "") * Val(rs5.Fields("Supp").Value & "")
                                Else
                                    rs4.Fields("KTQty").Value = Val(rs4.Fields("KTQty").Value & "") + Val(rs5.Fields("Supp").Value & "")
                                    rs4.Fields("KTVal").Value = Val(rs4.Fields("KTVal").Value & "") + Val(rs4.Fields("AveCost").Value & "") * Val(rs5.Fields("Supp").Value & "")
                                End If
                            End If
                            UpdateRec(rs4)
                        End If
                        rs5.MoveNext()
                    End While
                End If
                rs5.Close()

                If Not activated999 Then
                    ' The second pass takes transactions before the starting UID that are due
                    ' between the first of the month and dxDate. Their IE/TI and GI amounts are
                    ' added to the forward totals.
                    qrySTTDocDate = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    qrySTTDocDate = qrySTTDocDate + " where (duedate >=# " & dateFirst & "# and duedate <=# " & OrderDate & "#) and stktrans.UID < " & StkTransUid & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    qrySTTDocDate = qrySTTDocDate + " order by stktrans.uid"
                Else
                    qrySTTDocDate = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    qrySTTDocDate = qrySTTDocDate + " where (duedate >=# " & dateFirst & "# and duedate <=# " & OrderDate & "#) and stktrans.UID < " & StkTransUid & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    qrySTTDocDate = qrySTTDocDate + " order by stktrans.uid"
                End If
                qrySTTDocDate = PBS.setDBOpenString(qrySTTDocDate, dbLocation)
                rs5 = db.OpenRecordset(qrySTTDocDate)

                If rs5.RecordCount > 0 Then
                    rs5.MoveFirst()
                    While Not rs5.EOF
                        rs4.Seek("=", rs5.Fields("Part").Value & "")
                        If Not rs4.NoMatch Then
                            EditRec(rs4)
                            If rs5.Fields("Trntype").Value & "" = "IE" Or rs5.Fields("Trntype").Value & "" = "TI" Then
                                rs4.Fields("FwdIEQty").Value = Val(rs4.Fields("FwdIEQty").Value & "") + Val(rs5.Fields("Supp").Value & "")
                                rs4.Fields("FwdIEVal").Value = Val(rs4.Fields("FwdIEVal").Value & "") + Val(rs5.Fields("Supp").Value & "") * Val(rs5.Fields("Cost").Value & "")
                            End If

                            If rs5.Fields("Trntype").Value & "" = "GI" Then
                                rs4.Fields("FwdGIQty").Value = Val(rs4.Fields("FwdGIQty").Value & "") + Val(rs5.Fields("Supp").Value & "")
                                rs4.Fields("FwdGIVal").Value = Val(rs4.Fields("FwdGIVal").Value & "") + Val(rs5.Fields("Nett").Value & "")
                            End If
                            UpdateRec(rs4)
                        End If
                        rs5.MoveNext()
                    End While
                End If
                rs5.Close()

                ' The third pass takes transactions from the starting UID onward whose due date
                ' lies outside that range. Their IE/TI and GI amounts are subtracted from the
                ' forward totals: an IE of 2 units at 3.00 takes 2 from FwdIEQty and 6.00 from
                ' FwdIEVal.
                If Not activated999 Then
                    qrySTTDocDate = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    qrySTTDocDate = qrySTTDocDate + " where (duedate<# " & dateFirst & "# or  duedate ># " & OrderDate & "#) and stktrans.UID >= " & StkTransUid & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    qrySTTDocDate = qrySTTDocDate + " order by stktrans.uid"
                Else
                    qrySTTDocDate = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    qrySTTDocDate = qrySTTDocDate + " where (duedate<# " & dateFirst & "# or  duedate ># " & OrderDate & "#) and stktrans.UID >= " & StkTransUid & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    qrySTTDocDate = qrySTTDocDate + " order by stktrans.uid"
                End If
                qrySTTDocDate = PBS.setDBOpenString(qrySTTDocDate, dbLocation)
                rs5 = db.OpenRecordset(qrySTTDocDate)

                If rs5.RecordCount > 0 Then
                    rs5.MoveFirst()
                    While Not rs5.EOF
                        rs4.Seek("=", rs5.Fields("Part").Value & "")
                        If Not rs4.NoMatch Then
                            EditRec(rs4)
                            If rs5.Fields("Trntype").Value & "" = "IE" Or rs5.Fields("Trntype").Value & "" = "TI" Then

                                rs4.Fields("FwdIEQty").Value = Val(rs4.Fields("FwdIEQty").Value & "") - Val(rs5.Fields("Supp").Value & "")
                                rs4.Fields("FwdIEVal").Value = Val(rs4.Fields("FwdIEVal").Value & "") - Val(rs5.Fields("Supp").Value & "") * Val(rs5.Fields("Cost").Value & "")
                            End If

                            ' The forward passes touch only IE/TI and GI amounts. ST and KM
                            ' transactions have no effect on the forward totals.
                            If rs5.Fields("Trntype").Value & "" = "GI" Then
                                rs4.Fields("FwdGIQty").Value = Val(rs4.Fields("FwdGIQty").Value & "") - Val(rs5.Fields("Supp").Value & "")
                                rs4.Fields("FwdGIVal").Value = Val(rs4.Fields("FwdGIVal").Value & "") - Val(rs5.Fields("Nett").Value & "")
                            End If
                            UpdateRec(rs4)
                        End If
                        rs5.MoveNext()
                    End While
                End If
                rs5.Close()

            End If

            ' The table recordset is closed before the database that owns it.
            rs4.Close()
            db.Close()


            CalcProductReconciliation = Trim("Success")
        Catch ex As Exception
            ' The failure is logged first. rs4 is still Nothing when the error happens before the
            ' Product table is opened, hence the check before closing it.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Try
                If rs4 IsNot Nothing Then rs4.Close()
                db.Close()
            Catch ex2 As Exception

            End Try

            ' The "!" prefix marks an error, the same marker used for the month check.
            CalcProductReconciliation = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The file is created or overwritten with ds and a line break. Errors are logged and not
    ''' rethrown, so the caller cannot tell that the write failed.
    ''' </summary>
    Private Sub StoreOrder(ByVal ds As String, ByVal FleName As String)
        Try
            Dim sw As New System.IO.StreamWriter(FleName)
            sw.WriteLine(ds)
            sw.Close()
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
End Class
