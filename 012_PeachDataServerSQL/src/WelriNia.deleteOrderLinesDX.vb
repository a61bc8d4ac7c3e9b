' Removes a set of order lines from an Access order database through DAO, and reverses the effect
' each line had on stock and order totals held in a second Access database. deleteOrderLinesDX
' takes a "~"-separated list of line UIDs and opens both .Mdb files with the shared password. It
' holds table-type recordsets on the product, consignment-area product, order header, order line
' and two invoice tables for the whole run. For each line found, its TrnType picks which running
' quantities and values are reduced and which header and invoice rows are adjusted, and then the
' line itself is deleted. The outcome comes back as a string: "Success", or the error message
' prefixed with "!".
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Reflection
Imports GemBox.Spreadsheet

Partial Public Class WelriNia

#Region "DataExchange"


    ''' <summary>
    ''' dxUID holds line UIDs separated by "~", and DBLocation is the folder that holds PBS.Mdb and
    ''' PBO.Mdb. Errors are not thrown to the caller. A result starting with "!" carries the failure
    ''' text, so callers must check the first character.
    ''' </summary>
    Friend Function deleteOrderLinesDX(ByVal dxUID As String, ByVal DBLocation As String) As String
        Dim vArr() As String = dxUID.Split("~")
        If vArr.Length = 0 Then
            Return "!No Order UID's to delete..."
        End If
        ' All handles start as Nothing so the Catch block can hand every one of them to cleanup,
        ' however far opening got before a failure.
        Dim PBSdb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim PBOdb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim DefRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim ProdRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim AltRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim OHdrRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim OLinesRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim COInvRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim SOInvRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            ' Both files open with the same dbPwd. PBS holds the Info, product, consignment and
            ' invoice tables, and PBO holds order headers and lines.
            PBSdb = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & Me.dbPwd)
            PBOdb = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & Me.dbPwd)

            DefRs = PBSdb.OpenRecordset("Info")
            ProdRs = PBSdb.OpenRecordset("Product")
            AltRs = PBSdb.OpenRecordset("ProdCsgn")
            OHdrRs = PBOdb.OpenRecordset("PbsTrans")
            OLinesRs = PBOdb.OpenRecordset("StkTrans")
            COInvRs = PBSdb.OpenRecordset("COInv")
            SOInvRs = PBSdb.OpenRecordset("SOInv")

            ' DAO Seek works only on a table-type recordset with an Index set, so every Seek below
            ' depends on these index names and on their key order. For example, ProdCsgn's Part
            ' index is sought with part then area, and COInv and SOInv are sought with three keys.
            ProdRs.Index = "Part"
            AltRs.Index = "Part"
            OHdrRs.Index = "ID"
            OLinesRs.Index = "UID"
            COInvRs.Index = "COPart"
            SOInvRs.Index = "SOPart"

            Dim xc As Integer
            Dim vUID As Double

            ' CsgnArea is declared once outside the loop. When consignment is on, it is reassigned
            ' from each line's FromArea. When consignment is off, it stays empty and the ProdCsgn
            ' updates are skipped.
            Dim CsgnArea As String = ""
            ' CsgnYN is read from the current row of Info and is converted to Boolean where it is
            ' tested in the loop.
            Dim doCsgn As String = DefRs.Fields("CsgnYN").Value
            For xc = 0 To vArr.Length - 1
                ' Val turns a blank or non-numeric entry into 0, and the > 0 test then skips it,
                ' so stray separators such as "12~~15" are ignored rather than causing a failure.
                vUID = Val(vArr(xc))
                If (vUID > 0) Then
                    ' A UID with no matching line is skipped, and nothing is reported back for it.
                    OLinesRs.Seek("=", vUID)
                    If Not OLinesRs.NoMatch Then
                        If doCsgn Then
                            CsgnArea = OLinesRs.Fields("FromArea").Value & ""
                        End If
                        ' Back-order lines reduce the product's back-order quantity and value by
                        ' the line's BkOrd quantity, valued at the line Price.
                        If OLinesRs.Fields("TrnType").Value = "BO" Then 'Reduce back-order
                            ProdRs.Seek("=", OLinesRs.Fields("Part").Value & "")
                            If Not ProdRs.NoMatch Then
                                EditRec(ProdRs)
                                ' Appending "" forces a string so Val can parse it, and a blank
                                ' field counts as 0. Example: BkOrdQty 5 less BkOrd 8 gives -3,
                                ' which is clamped to 0 below; BkordVal 50 less 8 × Price 10 = 80
                                ' gives -30, which is also clamped to 0.
                                ProdRs.Fields("BkOrdQty").Value = Val(ProdRs.Fields("BkOrdQty").Value & "") - Val(OLinesRs.Fields("BkOrd").Value & "")
                                ProdRs.Fields("BkordVal").Value = Val(ProdRs.Fields("BkordVal").Value & "") - Val(OLinesRs.Fields("BkOrd").Value & "") * Val(OLinesRs.Fields("Price").Value & "")
                                ' Clamping keeps the running totals from going negative when they
                                ' are already lower than this line's amount.
                                If Val(ProdRs.Fields("BkOrdQty").Value & "") < 0 Then ProdRs.Fields("BkOrdQty").Value = 0
                                If Val(ProdRs.Fields("BkordVal").Value & "") < 0 Then ProdRs.Fields("BkordVal").Value = 0
                                UpdateRec(ProdRs)
                                ' The consignment-area row (ProdCsgn, keyed by part and area) gets
                                ' the same reduction as the product row, but only when a FromArea
                                ' was captured.
                                If CsgnArea > "" Then
                                    AltRs.Seek("=", OLinesRs.Fields("Part").Value & "", CsgnArea)
                                    If Not AltRs.NoMatch Then
                                        EditRec(AltRs)
                                        AltRs.Fields("BkOrdQty").Value = Val(AltRs.Fields("BkOrdQty").Value & "") - Val(OLinesRs.Fields("BkOrd").Value & "")
                                        AltRs.Fields("BkordVal").Value = Val(AltRs.Fields("BkordVal").Value & "") - Val(OLinesRs.Fields("BkOrd").Value & "") * Val(OLinesRs.Fields("Price").Value & "")
                                        If Val(AltRs.Fields("BkOrdQty").Value & "") < 0 Then AltRs.Fields("BkOrdQty").Value = 0
                                        If Val(AltRs.Fields("BkordVal").Value & "") < 0 Then AltRs.Fields("BkordVal").Value = 0
                                        UpdateRec(AltRs)
                                    End If
                                End If
                            End If
                        End If
                        ' Supplier-order lines use the ordered quantity Ord rather than BkOrd. The
                        ' header and SOInv adjustments sit inside the product match, so if the
                        ' part is missing from Product they are not changed either.
                        If OLinesRs.Fields("TrnType").Value = "SO" Then 'Reduce suppl. o/r
                            ProdRs.Seek("=", OLinesRs.Fields("Part").Value & "")
                            If Not ProdRs.NoMatch Then
                                EditRec(ProdRs)
                                ProdRs.Fields("SuppOrdQty").Value = Val(ProdRs.Fields("SuppOrdQty").Value & "") - Val(OLinesRs.Fields("Ord").Value & "")
                                ProdRs.Fields("SuppOrdVal").Value = Val(ProdRs.Fields("SuppOrdVal").Value & "") - Val(OLinesRs.Fields("Ord").Value & "") * Val(OLinesRs.Fields("Price").Value & "")
                                If Val(ProdRs.Fields("SuppOrdQty").Value & "") < 0 Then ProdRs.Fields("SuppOrdQty").Value = 0
                                If Val(ProdRs.Fields("SuppOrdVal").Value & "") < 0 Then ProdRs.Fields("SuppOrdVal").Value = 0
                                UpdateRec(ProdRs)
                                If CsgnArea > "" Then
                                    AltRs.Seek("=", OLinesRs.Fields("Part").Value & "", CsgnArea)
                                    If Not AltRs.NoMatch Then
                                        EditRec(AltRs)
                                        AltRs.Fields("SuppOrdQty").Value = Val(AltRs.Fields("SuppOrdQty").Value & "") - Val(OLinesRs.Fields("Ord").Value & "")
                                        AltRs.Fields("SuppOrdVal").Value = Val(AltRs.Fields("SuppOrdVal").Value & "") - Val(OLinesRs.Fields("Ord").Value & "") * Val(OLinesRs.Fields("Price").Value & "")
                                        If Val(AltRs.Fields("SuppOrdQty").Value & "") < 0 Then AltRs.Fields("SuppOrdQty").Value = 0
                                        If Val(AltRs.Fields("SuppOrdVal").Value & "") < 0 Then AltRs.Fields("SuppOrdVal").Value = 0
                                        UpdateRec(AltRs)
                                    End If
                                End If
                                ' Header totals drop by the line's pre-tax extended amount and by
                                ' its tax. Example: SubTotal 200 with PreTaxPrice 12.5 and Ord 4
                                ' gives 150; Total 230 less 50 less SalesTax 7.5 gives 172.5. Both
                                ' SalesTax and GST are reduced by the line's SalesTax field.
                                OHdrRs.Seek("=", Trim(OLinesRs.Fields("ID").Value & ""))
                                If Not OHdrRs.NoMatch Then
                                    EditRec(OHdrRs)
                                    OHdrRs.Fields("SubTotal").Value = Val(OHdrRs.Fields("SubTotal").Value & "") - Val(OLinesRs.Fields("PreTaxPrice").Value & "") * Val(OLinesRs.Fields("Ord").Value & "")
                                    OHdrRs.Fields("SalesTax").Value = Val(OHdrRs.Fields("SalesTax").Value & "") - Val(OLinesRs.Fields("SalesTax").Value & "")
                                    OHdrRs.Fields("GST").Value = Val(OHdrRs.Fields("GST").Value & "") - Val(OLinesRs.Fields("SalesTax").Value & "")
                                    OHdrRs.Fields("Total").Value = Val(OHdrRs.Fields("Total").Value & "") - (Val(OLinesRs.Fields("PreTaxPrice").Value & "") * Val(OLinesRs.Fields("Ord").Value & "")) - Val(OLinesRs.Fields("SalesTax").Value & "")
                                    UpdateRec(OHdrRs)
                                End If
                                ' The matching supplier invoice row is marked "DEL" rather than
                                ' removed. Its key is Reference, OrderNo and Part, in that order.
                                SOInvRs.Seek("=", OLinesRs.Fields("Reference").Value, OLinesRs.Fields("OrderNo").Value, OLinesRs.Fields("Part").Value)
                                If Not SOInvRs.NoMatch Then
                                    EditRec(SOInvRs)
                                    SOInvRs.Fields("Status").Value = "DEL"
                                    UpdateRec(SOInvRs)
                                End If
                            End If
                        End If
                        If OLinesRs.Fields("TrnType").Value = "CO" Then 'Reduce cust order
                            ' chkFully stays True when the header is missing or its Paid is zero.
                            ' Any nonzero Paid leaves product totals, the header and COInv
                            ' untouched, though the line is still deleted at the end.
                            Dim chkFully As Boolean = True
                            OHdrRs.Seek("=", Trim(OLinesRs.Fields("ID").Value & ""))
                            If Not OHdrRs.NoMatch Then
                                If Not Val(OHdrRs.Fields("Paid").Value & "") = 0 Then
                                    chkFully = False
                                End If
                            End If
                            ' As in the SO branch, the header and COInv changes are nested inside
                            ' the product match, so a part missing from Product skips them.
                            If chkFully Then
                                ProdRs.Seek("=", OLinesRs.Fields("Part").Value & "")
                                If Not ProdRs.NoMatch Then
                                    EditRec(ProdRs)
                                    ProdRs.Fields("CustOrdQty").Value = Val(ProdRs.Fields("CustOrdQty").Value & "") - Val(OLinesRs.Fields("Ord").Value & "")
                                    ProdRs.Fields("CustOrdVal").Value = Val(ProdRs.Fields("CustOrdVal").Value & "") - Val(OLinesRs.Fields("Ord").Value & "") * Val(OLinesRs.Fields("Price").Value & "")
                                    If Val(ProdRs.Fields("CustOrdQty").Value & "") < 0 Then ProdRs.Fields("CustOrdQty").Value = 0
                                    If Val(ProdRs.Fields("CustOrdVal").Value & "") < 0 Then ProdRs.Fields("CustOrdVal").Value = 0
                                    UpdateRec(ProdRs)
                                    If CsgnArea > "" Then
                                        AltRs.Seek("=", OLinesRs.Fields("Part").Value & "", CsgnArea)
                                        If Not AltRs.NoMatch Then
                                            EditRec(AltRs)
                                            AltRs.Fields("CustOrdQty").Value = Val(AltRs.Fields("CustOrdQty").Value & "") - Val(OLinesRs.Fields("Ord").Value & "")
                                            AltRs.Fields("CustOrdVal").Value = Val(AltRs.Fields("CustOrdVal").Value & "") - Val(OLinesRs.Fields("Ord").Value & "") * Val(OLinesRs.Fields("Price").Value & "")
                                            If Val(AltRs.Fields("CustOrdQty").Value & "") < 0 Then AltRs.Fields("CustOrdQty").Value = 0
                                            If Val(AltRs.Fields("CustOrdVal").Value & "") < 0 Then AltRs.Fields("CustOrdVal").Value = 0
                                            UpdateRec(AltRs)
                                        End If
                                    End If
                                    OHdrRs.Seek("=", Trim(OLinesRs.Fields("ID").Value & ""))
                                    If Not OHdrRs.NoMatch Then
                                        EditRec(OHdrRs)
                                        OHdrRs.Fields("SubTotal").Value = Val(OHdrRs.Fields("SubTotal").Value & "") - Val(OLinesRs.Fields("PreTaxPrice").Value & "") * Val(OLinesRs.Fields("Ord").Value & "")
                                        OHdrRs.Fields("SalesTax").Value = Val(OHdrRs.Fields("SalesTax").Value & "") - Val(OLinesRs.Fields("SalesTax").Value & "")
                                        OHdrRs.Fields("GST").Value = Val(OHdrRs.Fields("GST").Value & "") - Val(OLinesRs.Fields("SalesTax").Value & "")
                                        OHdrRs.Fields("Total").Value = Val(OHdrRs.Fields("Total").Value & "") - (Val(OLinesRs.Fields("PreTaxPrice").Value & "") * Val(OLinesRs.Fields("Ord").Value & "")) - Val(OLinesRs.Fields("SalesTax").Value & "")
                                        UpdateRec(OHdrRs)
                                    End If
                                    ' COInv is keyed by customer (the line's Reference), PackSlip and Part, unlike
                                    ' SOInv, which uses OrderNo.
                                    COInvRs.Seek("=", OLinesRs.Fields("Reference").Value, OLinesRs.Fields("PackSlip").Value, OLinesRs.Fields("Part").Value)
                                    If Not COInvRs.NoMatch Then
                                        EditRec(COInvRs)
                                        COInvRs.Fields("Status").Value = "DEL"
                                        UpdateRec(COInvRs)
                                    End If
                                End If
                            End If
                        End If
                        ' Quotation lines only change the header totals, using the same formula as
                        ' the SO and CO branches. Product quantities are not touched.
                        If OLinesRs.Fields("TrnType").Value = "QT" Then
                            OHdrRs.Seek("=", Trim(OLinesRs.Fields("ID").Value & ""))
                            If Not OHdrRs.NoMatch Then
                                EditRec(OHdrRs)
                                OHdrRs.Fields("SubTotal").Value = Val(OHdrRs.Fields("SubTotal").Value & "") - Val(OLinesRs.Fields("PreTaxPrice").Value & "") * Val(OLinesRs.Fields("Ord").Value & "")
                                OHdrRs.Fields("SalesTax").Value = Val(OHdrRs.Fields("SalesTax").Value & "") - Val(OLinesRs.Fields("SalesTax").Value & "")
                                OHdrRs.Fields("GST").Value = Val(OHdrRs.Fields("GST").Value & "") - Val(OLinesRs.Fields("SalesTax").Value & "")
                                OHdrRs.Fields("Total").Value = Val(OHdrRs.Fields("Total").Value & "") - (Val(OLinesRs.Fields("PreTaxPrice").Value & "") * Val(OLinesRs.Fields("Ord").Value & "")) - Val(OLinesRs.Fields("SalesTax").Value & "")
                                UpdateRec(OHdrRs)
                            End If
                        End If
                        ' Deletion runs for every found line, whatever its TrnType and whatever
                        ' the outcome of the CO paid check.
                        DeleteRec(OLinesRs)
                    End If
                End If
            Next
            ' Recordsets close before their databases. This success path closes them directly,
            ' while closeRS and closeDB are used only on failure.
            DefRs.Close()
            ProdRs.Close()
            AltRs.Close()
            OHdrRs.Close()
            OLinesRs.Close()
            COInvRs.Close()
            SOInvRs.Close()
            PBSdb.Close()
            PBOdb.Close()

            Return "Success"
        Catch ex As Exception
            ' The error is logged with the class and method name before cleanup. Handles still
            ' Nothing after an early failure are passed to closeRS and closeDB as well.
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(DefRs)
            closeRS(ProdRs)
            closeRS(AltRs)
            closeRS(OHdrRs)
            closeRS(OLinesRs)
            closeRS(COInvRs)
            closeRS(SOInvRs)
            closeDB(PBSdb)
            closeDB(PBOdb)
            ' The "!" prefix matches the empty-list message, so callers can test a single
            ' character to detect any failure.
            Return "!" & ex.Message
        End Try
    End Function

#End Region

End Class
