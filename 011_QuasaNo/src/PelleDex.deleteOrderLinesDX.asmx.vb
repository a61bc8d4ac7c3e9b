' Deletes a batch of stock-transaction lines, named by tilde-separated UIDs, from two Access
' databases through DAO, and reverses each line's effect on other tables first. Both databases and
' all recordsets are opened once, and indexes are set before the loop starts. Each UID is sought
' in StkTrans, and a branch chosen by the line's TrnType adjusts product and consignment totals,
' transaction-header amounts or invoice status. The line is then deleted. After the loop
' LastPostingUID in BusInfo is incremented and, unless processingPBSPostLog is set, the call is
' written to the post log. The result is "Success", or "!" followed by an error message.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports GemBox.Spreadsheet
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Web.HttpContext
Imports System.Web.HttpRequest
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports System.IO.Path
Imports System.IO.Directory
Imports System.IO.File
Imports CustomerCSharp
Imports Microsoft.Reporting.WebForms
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.IO.Compression


Partial Public Class JalneRio

    ''' <summary>
    ''' The result string is the only status signal: a leading "!" marks failure, here and in the
    ''' Catch block.
    ''' </summary>
    Friend Function deleteOrderLinesDX(ByVal dxUID As String, ByVal DBLocation As String) As String
        Dim ptranssMDB As DAO.Database
        Dim PBSMDB As DAO.Database
        Dim InfoRec As DAO.Recordset
        Dim ProductRec As DAO.Recordset
        Dim ProdCsgnRec As DAO.Recordset
        Dim PbsTrans As DAO.Recordset
        Dim StkTrans As DAO.Recordset
        Dim COInv As DAO.Recordset
        Dim SOInv As DAO.Recordset
        ' An input such as "12~15~x" gives three entries. Entries that do not parse to a positive
        ' number are skipped later by the lineUID > 0 test.
        Dim OrderLinesToDelete() As String = dxUID.Split("~"c)
        If OrderLinesToDelete.Length = 0 Then Return "!No Order UID's to delete..."
        Try
            '---------- Do job
            ptranssMDB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            ' PBO.Mdb supplies PbsTrans and StkTrans, so header and line records live in a
            ' different file from the product totals.
            PBSMDB = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            InfoRec = ptranssMDB.OpenRecordset("Info")
            ProductRec = ptranssMDB.OpenRecordset("Product")
            ProdCsgnRec = ptranssMDB.OpenRecordset("ProdCsgn")
            PbsTrans = PBSMDB.OpenRecordset("PbsTrans")
            StkTrans = PBSMDB.OpenRecordset("StkTrans")
            COInv = ptranssMDB.OpenRecordset("COInv")
            SOInv = ptranssMDB.OpenRecordset("SOInv")
            ' Seek uses each recordset's current index, so these must be set before the loop.
            ' ProdCsgn's "Part" index is sought with part plus area, and COInv/SOInv with three
            ' keys.
            ProductRec.Index = "Part"
            ProdCsgnRec.Index = "Part"
            PbsTrans.Index = "ID"
            StkTrans.Index = "UID"
            COInv.Index = "COPart"
            SOInv.Index = "SOPart"
            ' CsgnArea is declared outside the loop. When CsgnYN is false it stays empty, so every
            ' consignment branch is skipped. When CsgnYN is true it is reassigned for each line.
            Dim CsgnArea As String = ""

            ' Only the first Info record is read. The value is stored as text and converted back
            ' to Boolean where it is tested.
            Dim CsgnYN As String = InfoRec.Fields("CsgnYN").Value
            For orderline As Integer = 0 To OrderLinesToDelete.Length - 1
                ' Val reads the leading number only, so "15abc" gives 15 and "abc" or "" gives 0,
                ' which the next test skips.
                Dim lineUID As Double = Val(OrderLinesToDelete(orderline))
                If lineUID > 0 Then
                    '-------- read cust trans to get item
                    StkTrans.Seek("=", lineUID)
                    If Not StkTrans.NoMatch Then
                        '------ remove qty from prodcsgn
                        If CsgnYN Then CsgnArea = StkTrans.Fields("FromArea").Value & ""

                        ' TrnType holds one value, so at most one of the BO, SO, CO and QT
                        ' branches runs for a line. Other types are only deleted.
                        If StkTrans.Fields("TrnType").Value = "BO" Then

                            '------ remove qty from prod 
                            ProductRec.Seek("=", StkTrans.Fields("Part").Value & "")
                            If Not ProductRec.NoMatch Then
                                EditRec(ProductRec)
                                ' The quantity and the quantity-times-price value are both
                                ' subtracted, and each is then clamped separately.
                                ProductRec.Fields("BkOrdQty").Value = Val(ProductRec.Fields("BkOrdQty").Value & "") - Val(StkTrans.Fields("BkOrd").Value & "")
                                ProductRec.Fields("BkordVal").Value = Val(ProductRec.Fields("BkordVal").Value & "") - Val(StkTrans.Fields("BkOrd").Value & "") * Val(StkTrans.Fields("Price").Value & "")
                                ' Totals are floored at zero. Example: BkOrdQty 5, BkordVal 12,
                                ' BkOrd 8, Price 2.5 gives -3 and -8, and both are stored as 0.
                                If Val(ProductRec.Fields("BkOrdQty").Value & "") < 0 Then ProductRec.Fields("BkOrdQty").Value = 0
                                If Val(ProductRec.Fields("BkordVal").Value & "") < 0 Then ProductRec.Fields("BkordVal").Value = 0
                                UpdateRec(ProductRec)

                                ' Any non-empty area counts as a consignment line. The per-area
                                ' row then gets the same reversal as the product row.
                                If CsgnArea > "" Then
                                    ' The key is part plus area, so only the consignment row for
                                    ' the line's FromArea is changed.
                                    ProdCsgnRec.Seek("=", StkTrans.Fields("Part").Value & "", CsgnArea)
                                    If Not ProdCsgnRec.NoMatch Then
                                        EditRec(ProdCsgnRec)
                                        ProdCsgnRec.Fields("BkOrdQty").Value = Val(ProdCsgnRec.Fields("BkOrdQty").Value & "") - Val(StkTrans.Fields("BkOrd").Value & "")
                                        ProdCsgnRec.Fields("BkordVal").Value = Val(ProdCsgnRec.Fields("BkordVal").Value & "") - Val(StkTrans.Fields("BkOrd").Value & "") * Val(StkTrans.Fields("Price").Value & "")
                                        If Val(ProdCsgnRec.Fields("BkOrdQty").Value & "") < 0 Then ProdCsgnRec.Fields("BkOrdQty").Value = 0
                                        If Val(ProdCsgnRec.Fields("BkordVal").Value & "") < 0 Then ProdCsgnRec.Fields("BkordVal").Value = 0
                                        UpdateRec(ProdCsgnRec)
                                    End If
                                End If
                            End If
                        End If
                        If StkTrans.Fields("TrnType").Value = "SO" Then
                            '------ remove qty from prod 
                            ProductRec.Seek("=", StkTrans.Fields("Part").Value & "")
                            If Not ProductRec.NoMatch Then
                                EditRec(ProductRec)
                                ' SO lines reverse supplier-order totals (SuppOrdQty/SuppOrdVal)
                                ' using Ord, where BO lines use BkOrd.
                                ProductRec.Fields("SuppOrdQty").Value = Val(ProductRec.Fields("SuppOrdQty").Value & "") - Val(StkTrans.Fields("Ord").Value & "")
                                ProductRec.Fields("SuppOrdVal").Value = Val(ProductRec.Fields("SuppOrdVal").Value & "") - Val(StkTrans.Fields("Ord").Value & "") * Val(StkTrans.Fields("Price").Value & "")
                                If Val(ProductRec.Fields("SuppOrdQty").Value & "") < 0 Then ProductRec.Fields("SuppOrdQty").Value = 0
                                If Val(ProductRec.Fields("SuppOrdVal").Value & "") < 0 Then ProductRec.Fields("SuppOrdVal").Value = 0
                                UpdateRec(ProductRec)
                                If CsgnArea > "" Then
                                    ProdCsgnRec.Seek("=", StkTrans.Fields("Part").Value & "", CsgnArea)
                                    If Not ProdCsgnRec.NoMatch Then
                                        EditRec(ProdCsgnRec)
                                        ProdCsgnRec.Fields("SuppOrdQty").Value = Val(ProdCsgnRec.Fields("SuppOrdQty").Value & "") - Val(StkTrans.Fields("Ord").Value & "")
                                        ProdCsgnRec.Fields("SuppOrdVal").Value = Val(ProdCsgnRec.Fields("SuppOrdVal").Value & "") - Val(StkTrans.Fields("Ord").Value & "") * Val(StkTrans.Fields("Price").Value & "")
                                        If Val(ProdCsgnRec.Fields("SuppOrdQty").Value & "") < 0 Then ProdCsgnRec.Fields("SuppOrdQty").Value = 0
                                        If Val(ProdCsgnRec.Fields("SuppOrdVal").Value & "") < 0 Then ProdCsgnRec.Fields("SuppOrdVal").Value = 0
                                        UpdateRec(ProdCsgnRec)
                                    End If
                                End If

                                'get custref record
                                PbsTrans.Seek("=", Trim((StkTrans.Fields("ID").Value & "")) & "")
                                If Not PbsTrans.NoMatch Then
                                    EditRec(PbsTrans)
                                    ' Example: SubTotal 100, Total 115, PreTaxPrice 10, Ord 3,
                                    ' SalesTax 4.5 gives SubTotal 70 and Total 115 − 30 − 4.5 =
                                    ' 80.5. SalesTax and GST each drop by the same 4.5.
                                    PbsTrans.Fields("SubTotal").Value = Val(PbsTrans.Fields("SubTotal").Value & "") - Val(StkTrans.Fields("PreTaxPrice").Value & "") * Val(StkTrans.Fields("Ord").Value & "")
                                    PbsTrans.Fields("SalesTax").Value = Val(PbsTrans.Fields("SalesTax").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                    PbsTrans.Fields("GST").Value = Val(PbsTrans.Fields("GST").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                    PbsTrans.Fields("Total").Value = Val(PbsTrans.Fields("Total").Value & "") - Val(StkTrans.Fields("PreTaxPrice").Value & "") * Val(StkTrans.Fields("Ord").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                    UpdateRec(PbsTrans)
                                End If

                                'remove custorder from sold
                                SOInv.Seek("=", StkTrans.Fields("Reference").Value, StkTrans.Fields("OrderNo").Value, StkTrans.Fields("Part").Value)
                                If Not SOInv.NoMatch Then
                                    EditRec(SOInv)
                                    SOInv.Fields("Status").Value = "DEL"
                                    UpdateRec(SOInv)
                                End If
                            End If
                        End If

                        If StkTrans.Fields("TrnType").Value = "CO" Then
                            '------ remove qty from prod 
                            Dim DeBugEnabled As Boolean = True
                            PbsTrans.Seek("=", Trim((StkTrans.Fields("ID").Value & "")) & "")
                            If Not PbsTrans.NoMatch Then                                    '-------- is there a non-deleted pay rec?
                                '-------- we have a trans rec - is it paid?
                                If Val(PbsTrans.Fields("Paid").Value & "") <> 0 Then
                                    DeBugEnabled = False
                                End If
                            End If
                            If DeBugEnabled = True Then
                                ProductRec.Seek("=", StkTrans.Fields("Part").Value & "")
                                If Not ProductRec.NoMatch Then
                                    EditRec(ProductRec)
                                    ProductRec.Fields("CustOrdQty").Value = Val(ProductRec.Fields("CustOrdQty").Value & "") - Val(StkTrans.Fields("Ord").Value & "")
                                    ProductRec.Fields("CustOrdVal").Value = Val(ProductRec.Fields("CustOrdVal").Value & "") - (Val(StkTrans.Fields("Ord").Value & "") * Val(StkTrans.Fields("Price").Value & ""))
                                    If Val(ProductRec.Fields("CustOrdQty").Value & "") < 0 Then ProductRec.Fields("CustOrdQty").Value = 0
                                    If Val(ProductRec.Fields("CustOrdVal").Value & "") < 0 Then ProductRec.Fields("CustOrdVal").Value = 0
                                    UpdateRec(ProductRec)

                                    If CsgnArea > "" Then
                                        ProdCsgnRec.Seek("=", StkTrans.Fields("Part").Value & "", CsgnArea)
                                        If Not ProdCsgnRec.NoMatch Then
                                            EditRec(ProdCsgnRec)
                                            ProdCsgnRec.Fields("CustOrdQty").Value = Val(ProdCsgnRec.Fields("CustOrdQty").Value & "") - Val(StkTrans.Fields("Ord").Value & "")
                                            ProdCsgnRec.Fields("CustOrdVal").Value = Val(ProdCsgnRec.Fields("CustOrdVal").Value & "") - Val(StkTrans.Fields("Ord").Value & "") * Val(StkTrans.Fields("Price").Value & "")
                                            If Val(ProdCsgnRec.Fields("CustOrdQty").Value & "") < 0 Then ProdCsgnRec.Fields("CustOrdQty").Value = 0
                                            If Val(ProdCsgnRec.Fields("CustOrdVal").Value & "") < 0 Then ProdCsgnRec.Fields("CustOrdVal").Value = 0
                                            UpdateRec(ProdCsgnRec)

                                        End If
                                    End If

                                    'get custref record

                                    PbsTrans.Seek("=", Trim((StkTrans.Fields("ID").Value & "")) & "")
                                    If Not PbsTrans.NoMatch Then
                                        EditRec(PbsTrans)
                                        PbsTrans.Fields("SubTotal").Value = Val(PbsTrans.Fields("SubTotal").Value & "") - Val(StkTrans.Fields("PreTaxPrice").Value & "") * Val(StkTrans.Fields("Ord").Value & "")
                                        PbsTrans.Fields("SalesTax").Value = Val(PbsTrans.Fields("SalesTax").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                        PbsTrans.Fields("GST").Value = Val(PbsTrans.Fields("GST").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                        PbsTrans.Fields("Total").Value = Val(PbsTrans.Fields("Total").Value & "") - Val(StkTrans.Fields("PreTaxPrice").Value & "") * Val(StkTrans.Fields("Ord").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                        UpdateRec(PbsTrans)
                                    End If

                                    'remove custorder from sold
                                    COInv.Seek("=", StkTrans.Fields("Reference").Value, StkTrans.Fields("PackSlip").Value, StkTrans.Fields("Part").Value)
                                    If Not COInv.NoMatch Then
                                        EditRec(COInv)
                                        COInv.Fields("Status").Value = "DEL"
                                        UpdateRec(COInv)
                                    End If
                                End If
                            End If

                        End If

                        ' Quote lines change no product or invoice tables. Only the header totals
                        ' are reduced, by the same arithmetic as SO and CO.
                        If StkTrans.Fields("TrnType").Value = "QT" Then
                            PbsTrans.Seek("=", Trim((StkTrans.Fields("ID").Value & "")) & "")
                            If Not PbsTrans.NoMatch Then
                                EditRec(PbsTrans)
                                PbsTrans.Fields("SubTotal").Value = Val(PbsTrans.Fields("SubTotal").Value & "") - Val(StkTrans.Fields("PreTaxPrice").Value & "") * Val(StkTrans.Fields("Ord").Value & "")
                                PbsTrans.Fields("SalesTax").Value = Val(PbsTrans.Fields("SalesTax").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                PbsTrans.Fields("GST").Value = Val(PbsTrans.Fields("GST").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                PbsTrans.Fields("Total").Value = Val(PbsTrans.Fields("Total").Value & "") - Val(StkTrans.Fields("PreTaxPrice").Value & "") * Val(StkTrans.Fields("Ord").Value & "") - Val(StkTrans.Fields("SalesTax").Value & "")
                                UpdateRec(PbsTrans)
                            End If

                        End If

                        'remove from stktrans
                        DeleteRec(StkTrans)
                    End If
                End If
            Next

            ' The recordsets and PBO.Mdb are closed here. PBS.Mdb stays open for the BusInfo
            ' update that follows.
            InfoRec.Close()
            ProductRec.Close()
            ProdCsgnRec.Close()
            PbsTrans.Close()
            StkTrans.Close()
            COInv.Close()
            SOInv.Close()
            PBSMDB.Close()

            Dim uid As Double = 0
            ' Only the first BusInfo row is read and updated.
            Dim bInfoRec As DAO.Recordset = ptranssMDB.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(bInfoRec)

            ' Example: a stored 41 becomes 42, and uid then carries 42 into the log entry.
            bInfoRec.Fields("LastPostingUID").Value = Val(bInfoRec.Fields("LastPostingUID").Value & "") + 1
            uid = bInfoRec.Fields("LastPostingUID").Value

            UpdateRec(bInfoRec)

            bInfoRec.Close()
            ptranssMDB.Close()


            ' When processingPBSPostLog is set, the deletions and counter increment still happen,
            ' but no log line is written.
            If Not processingPBSPostLog Then
                ' Str puts a leading space before a positive number, so 42 gives " 42". RSet pads
                ' this on the left to a 10-character column.
                Dim postingUID As String = RSet(Str(uid), 10)
                ' LSet pads "FX" on the right to 10 characters, so the fields that follow stay
                ' fixed-width.
                Dim DBCode As String = LSet("FX", 10)
                ' The call is rebuilt as a query string from the raw dxUID and DBLocation, without
                ' encoding.
                Dim postingLine As String = "f=deleteorderlinesdx&dxuid=" & dxUID & "&dblocation=" & DBLocation
                ' CR and LF are removed, so each entry stays on one line after the timestamp and
                ' the "FNX" tag.
                updatePBSPostLog(DBLocation, Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & postingUID & " " & DBCode & " " & postingLine.Replace(vbCr, "").Replace(vbLf, ""))
            End If


            Return "Success"
        Catch ex As Exception
            ' The error is logged with the class and method name. Both databases are passed to
            ' closeDB, and the message is returned with a "!" prefix. Lines handled before the
            ' exception keep the changes already written.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(PBSMDB)
            closeDB(ptranssMDB)
            Return "!" & ex.Message
        End Try
    End Function

End Class
