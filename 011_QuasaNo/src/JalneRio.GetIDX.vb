' Builds a two-part text result for one transaction ID: the header row from Pbstrans and its line
' items from Stktrans, each passed through GetPDX, joined by "~~". The first PBSInfo row decides
' the line path. When PackConversion is set and the ID starts with "SO" in any case, the lines are
' joined to Product, rescaled by pack size and turned into text by CreateDXFromDataTable. On any
' exception the error is logged and a "!"-prefixed message is returned.
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class JalneRio


    Friend Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String

        Dim PDXHold As String
        Dim STH As String
        Dim STDX As String
        Dim ST As DataTable
        Try
            Dim PBSData As DataTable
            ' Only row 0 of PBSInfo is read; its two flags choose the line-item path below.
            PBSData = GetPBSData("Select PackConversion,ROUnitQty from PBSInfo", "PBSInfo", DBLocation, "", 0, False, "", "", False, "").Tables(0)
            STH = "Select UID,ID,PackSlip,InvNo,OrderNo,DueDate,Reference,Salesman,"
            STH += "CustCode,BillTo,Name,Address1,Address2,Address3,DelNme,DelAd1,DelAd2,DelAd3,"
            STH += "Courier,ConNote,Cartons,Weight,Message,Area,Freight,SubTotal,GST,Total,Status "
            ' Single quotes in ID are doubled so the value stays inside the SQL string literal.
            STH += "from Pbstrans " & " where ID = '" & Replace(ID, "'", "''") & "'"
            STH = GetPDX(STH, DBLocation, db)
            If PBSData.Rows(0).Item("PackConversion") = True And UCase(Mid(ID, 1, 2)) = "SO" Then
                Dim SD As String
                Dim Xrow As Integer
                ' ROUnitQty picks the column that serves as pack size: Product.PackSize when
                ' false, Product.UnitQty when true.
                If PBSData.Rows(0).Item("ROUnitQty") = False Then
                    SD = "Select Stktrans.Part,AltPart,SuppPart, [Desc],Stktrans.InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,Stktrans.UID,Stktrans.Status,Cost,Stktrans.TaxCode, Product.PackSize as PKSize "
                Else
                    SD = "Select Stktrans.Part,AltPart,SuppPart, [Desc],Stktrans.InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,Stktrans.UID,Stktrans.Status,Cost,Stktrans.TaxCode, Product.UnitQty as PKSize "
                End If
                SD += "from PBO.Stktrans Left Join PBS.Product on Product.Part = Stktrans.Part "
                SD += "where Stktrans.ID = '" & Replace(ID, "'", "''") & "' Order By Stktrans.Lne"
                ST = GetPBSData(SD, "Stktrans", DBLocation, "", 0, False, "", "", False, "").Tables(0)
                Xrow = 0
                For Xrow = 0 To ST.Rows.Count - 1
                    ' Val of an empty or null PkSize gives 0, so those lines, and pack sizes of 1,
                    ' stay unchanged.
                    If Val(ST.Rows(Xrow).Item("PkSize") & "") > 1 Then
                        ST.Rows(Xrow).Item("Price") = Val(ST.Rows(Xrow).Item("Price") & "") * Val(ST.Rows(Xrow).Item("PkSize") & "")
                        ST.Rows(Xrow).Item("Ord") = Val(ST.Rows(Xrow).Item("Ord") & "") / Val(ST.Rows(Xrow).Item("PkSize") & "")
                        ' Nett uses the already rescaled Ord and Price: PkSize 6, Price 2, Ord 12
                        ' gives Price 12, Ord 2, Nett 24.
                        ST.Rows(Xrow).Item("Nett") = Val(ST.Rows(Xrow).Item("Ord") & "") * Val(ST.Rows(Xrow).Item("Price") & "")
                    End If
                Next
                STDX = CreateDXFromDataTable(ST, 0)
            Else
                STDX = "Select  Part,AltPart,SuppPart, [Desc],InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,UID,Status,Cost,TaxCode "
                STDX += "from Stktrans " & " where ID = '" & Replace(ID, "'", "''") & "' Order By Stktrans.Lne"
                STDX = GetPDX(STDX, DBLocation, db)
            End If
            PDXHold = STH & "~~" & STDX
            GetIDX = PDXHold
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.LogError("Function:GetIDX" & " ID=" & ID, ex.Message)
            ' The "!" prefix lets callers tell an error from the "~~"-joined result.
            GetIDX = "!" & ex.Message
        End Try
    End Function

End Class
