' Rebuilds the forward quantity and value totals on the Product records of pbs.mdb from stock
' transactions dated after a given date. It resolves the folder, opens the database, and reads the
' Activated999 flag from Businfo to choose which Stktrans source to query. It then zeroes four
' totals on each product and walks the transactions in DueDate order, adding each one onto the
' product found by part. It returns "Success", or "!" plus the error message.
Imports System.Web.Services
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Reporting
Imports Microsoft.Reporting.WebForms
Imports System.Reflection
Imports System.Math
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports GemBox.Spreadsheet
Imports GemBox
Imports System

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' dxDate must be readable by CDate. dbLocation may be ".", a "./" relative path, a bare dotted
    ''' name or a full folder.
    ''' </summary>
    Friend Function RebalanceProducts(ByVal dxDate As String, ByVal dbLocation As String) As String
        Dim ADate As Date
        Dim rsDelDoc As Recordset
        Dim rc As Integer = 0
        Dim DBs As Database, tbl1 As Recordset
        Dim rsTrans As Recordset, sTrans As String

        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A name with no backslash has its dots turned into backslashes, and is first given a
        ' leading backslash if it has no dot. For example, "data.pbs" becomes "data\pbs" and "pbs"
        ' becomes "\pbs".
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        ' The open sits outside the Try, so a failure here reaches the caller as an exception, not
        ' as a "!" string.
        DBs = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
        Try
            Dim Activated999 As Boolean
            tbl1 = DBs.OpenRecordset("Select Activated999 from Businfo")
            Activated999 = tbl1.Fields("Activated999").Value
            tbl1.Close()
            'clear the balances...
            rsDelDoc = DBs.OpenRecordset("Product")
            ' The Part index must be set before the Seek calls below, which match on part alone.
            rsDelDoc.Index = "Part"
            ADate = CDate(dxDate)
            If Activated999 Then
                sTrans = "Select * from PBO.Stktrans"
            Else
                sTrans = "Select * from PBS.Stktrans"
            End If
            ' Only transactions strictly after the given date are read. The date is written inside
            ' # delimiters with a month abbreviation.
            sTrans = sTrans & " where DueDate >#" & Format(ADate, "dd/MMM/yyyy") & "#"
            sTrans = sTrans & " order by DueDate"
            sTrans = setDBOpenString(sTrans, dbLocation)
            rsTrans = DBs.OpenRecordset(sTrans)
            ' All four totals are zeroed before any transaction is applied, so the result is
            ' rebuilt from scratch and not added onto the last run. With no products, no
            ' transactions are applied.
            If rsDelDoc.RecordCount > 0 Then
                rsDelDoc.MoveFirst()
                Do While Not rsDelDoc.EOF
                    EditRec(rsDelDoc)
                    rsDelDoc.Fields("FwdIEQTY").Value = 0
                    rsDelDoc.Fields("FwdIEVal").Value = 0
                    rsDelDoc.Fields("FwdGIQTY").Value = 0
                    rsDelDoc.Fields("FwdGIVal").Value = 0
                    UpdateRec(rsDelDoc)
                    rsDelDoc.MoveNext()
                Loop
                If rsTrans.RecordCount > 0 Then
                    rsTrans.MoveFirst()
                    Do While Not rsTrans.EOF
                        ' A transaction whose part has no product is skipped.
                        rsDelDoc.Seek("=", rsTrans.Fields("Part").Value & "")
                        If Not rsDelDoc.NoMatch Then
                            EditRec(rsDelDoc)
                            ' IE and TI add to the IE pair valued at Cost. GI and ST add to the GI
                            ' pair valued at Price. Any other type leaves the totals as they were.
                            ' For example, Supp 5 at Cost 2 adds 5 to FwdIEQty and 10 to FwdIEVal.
                            ' A blank field counts as 0 through Val.
                            If rsTrans.Fields("Trntype").Value & "" = "IE" Or rsTrans.Fields("Trntype").Value & "" = "TI" Then
                                rsDelDoc.Fields("FwdIEQty").Value = Val(rsDelDoc.Fields("FwdIEQty").Value & "") + Val(rsTrans.Fields("Supp").Value & "")
                                rsDelDoc.Fields("FwdIEVal").Value = Val(rsDelDoc.Fields("FwdIEVal").Value & "") + Val(rsTrans.Fields("Supp").Value & "") * Val(rsTrans.Fields("Cost").Value & "")
                            End If
                            If rsTrans.Fields("Trntype").Value & "" = "GI" Then
                                rsDelDoc.Fields("FwdGIQty").Value = Val(rsDelDoc.Fields("FwdGIQty").Value & "") + Val(rsTrans.Fields("Supp").Value & "")
                                rsDelDoc.Fields("FwdGIVal").Value = Val(rsDelDoc.Fields("FwdGIVal").Value & "") + Val(rsTrans.Fields("Supp").Value & "") * Val(rsTrans.Fields("Price").Value & "")
                            End If
                            If rsTrans.Fields("Trntype").Value & "" = "ST" Then
                                rsDelDoc.Fields("FwdGIQty").Value = Val(rsDelDoc.Fields("FwdGIQty").Value & "") + Val(rsTrans.Fields("Supp").Value & "")
                                rsDelDoc.Fields("FwdGIVal").Value = Val(rsDelDoc.Fields("FwdGIVal").Value & "") + Val(rsTrans.Fields("Supp").Value & "") * Val(rsTrans.Fields("Price").Value & "")
                            End If
                            UpdateRec(rsDelDoc)
                        End If
                        rsTrans.MoveNext()
                    Loop
                End If
            End If
            rsDelDoc.Close()
            rsTrans.Close()
            DBs.Close()
            RebalanceProducts = Trim("Success")
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            If rc = -1 Then
                DBEngine.Rollback()
            End If
            DBs.Close()
            RebalanceProducts = "!" & ex.Message
        End Try
    End Function

End Class
