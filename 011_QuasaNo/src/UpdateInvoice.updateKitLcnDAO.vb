' Moves stock records between Access databases through DAO recordsets. updateKitLcnDAO takes a
' quantity off a part's on-hand count at one area and location, and adds the location row if it is
' missing. generateIntercoTI copies one stock transaction's not-yet-copied lines from a source
' company's databases into a target's as a "TI" transaction: one header row, then a line per
' source row. For each line it lowers the target's product and area stock and flags the source
' line as InterCo. Writes go through EditRec, AddNewRec and UpdateRec, and both methods report
' failure by logging, setting errorMessage and returning False.
Imports System.Data.OleDb
Imports Microsoft.office.Interop
Imports GemBox.Spreadsheet

Partial Class UpdateInvoice

    ''' <summary>
    ''' Looks up ProdLcn by part, area and location, editing the row it finds or adding one, then
    ''' subtracts qty from its InStkQty. For example, 10 on hand and qty 3 leaves 7, and a negative
    ''' qty adds stock.
    ''' </summary>
    Public Function updateKitLcnDAO(Part As String, Area As String, lcn As String, qty As Single) As Boolean
        Dim rs As Access.Dao.Recordset = Nothing
        Try
            ' A blank or all-space location touches no row and still counts as success.
            If Trim(lcn) = "" Then Return True
            rs = Pbsdb.OpenRecordset("ProdLcn")
            rs.Index = "Part"
            ' The "Part" index is seeked with three values, so it is a compound key over part,
            ' area and location in that order.
            rs.Seek("=", Part, Area, lcn)
            ' Rows stored with a null area do not match an empty string, so an empty Area gets a
            ' second lookup with DBNull before a new row is added.
            If rs.NoMatch And Area = "" Then rs.Seek("=", Part, DBNull.Value, lcn)
            If rs.NoMatch = False Then
                EditRec(rs)
            Else
                AddNewRec(rs)
                rs("Part").Value = Part
                rs("CsgnArea").Value = Area
                rs("Location").Value = lcn
            End If
            ' Appending "" before Val turns a null count into 0, so a newly added row with qty 3
            ' ends at -3.
            rs("InStkQty").Value = Val(rs("InStkQty").Value & "") - qty
            ' The date is written as formatted text in day/month-name/year form, not as a date
            ' value.
            rs("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            UpdateRec(rs)
            rs.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            closeRS(rs)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends a comma only when the field has non-space content: "a" gives "a," while "  " is
    ''' returned unchanged, spaces included.
    ''' </summary>
    Private Function fnComma(strFld As String) As String
        If Len(Trim(strFld)) > 0 Then
            Return strFld & ","
        Else
            Return strFld
        End If
    End Function
    ''' <summary>
    ''' Leaves the recordset switched to its "ID" index and positioned on the match, if any, so
    ''' later seeks by the caller use that index.
    ''' </summary>
    Private Function headerExists(hdr As Access.Dao.Recordset, id As String) As Boolean
        hdr.Index = "ID"
        hdr.Seek("=", id)
        Return Not hdr.NoMatch
    End Function
    Public Function generateIntercoIE(ID As String, fromFolder As String, ToFolder As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Copies the lines of transaction ID not yet marked InterCo into the target folder's databases
    ''' as TI records and reduces the target's stock by each line's supplied quantity. The four
    ''' databases are opened before the Try, so a failure to open one reaches the caller as an
    ''' exception instead of a False return.
    ''' </summary>
    Public Function generateIntercoTI(ID As String, fromFolder As String, ToFolder As String) As Boolean ' generate the interco TI 
        Dim fromdb As Access.Dao.Database
        Dim staff As Access.Dao.Database
        fromdb = DBEngine.OpenDatabase(fromFolder & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
        staff = DBEngine.OpenDatabase(fromFolder & "\pbo.mdb", False, False, ";pwd=" & dbPwd)
        Dim todb As Access.Dao.Database
        Dim staffto As Access.Dao.Database
        todb = DBEngine.OpenDatabase(ToFolder & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
        staffto = DBEngine.OpenDatabase(ToFolder & "\pbo.mdb", False, False, ";pwd=" & dbPwd)
        Dim qry As String
        Dim ptmp As Access.Dao.Recordset
        Dim stmp As Access.Dao.Recordset
        Dim prodtmp As Access.Dao.Recordset
        Dim csgntmp As Access.Dao.Recordset
        Dim rec As Access.Dao.Recordset
        Dim part As String
        Dim supp As Single
        Dim finalqty As Single
        Dim area As String
        Dim bkord As Single
        Try
            ' Apostrophes in ID are doubled for the SQL literal, and only lines still flagged
            ' interco=false are read, so a rerun skips lines already copied.
            qry = "Select * from stktrans where id = '" & Replace(ID, "'", "''") & "' and interco=false"
            ' Activated999 decides whether source lines and target transaction tables come from
            ' pbs.mdb or pbo.mdb. Product and consignment stock below are always taken from the
            ' target pbs.mdb.
            If Activated999 = False Then
                rec = fromdb.OpenRecordset(qry)
                ptmp = todb.OpenRecordset("Pbstrans")
                ptmp.Index = "UID"
                stmp = todb.OpenRecordset("Stktrans")
                stmp.Index = "UID"
            Else
                rec = staff.OpenRecordset(qry)
                ptmp = staffto.OpenRecordset("Pbstrans")
                ptmp.Index = "UID"
                stmp = staffto.OpenRecordset("Stktrans")
                stmp.Index = "UID"
            End If
            prodtmp = todb.OpenRecordset("Product")
            prodtmp.Index = "Part"
            csgntmp = todb.OpenRecordset("ProdCsgn")
            csgntmp.Index = "Part"
            Dim ct As Integer = 0
            ' With no matching lines, nothing is written and the method closes everything and
            ' returns True.
            If rec.RecordCount > 0 Then
                rec.MoveFirst()
                Do While Not rec.EOF
                    ct = ct + 1
                    finalqty = 0
                    ' The header row is written once, from the first line, since every line of the
                    ' invoice carries the same header fields; a rerun finds it already there.
                    If ct = 1 AndAlso Not headerExists(ptmp, "TI" & rec("Invno").Value & "") Then 'get primary info from 1st transaction record - all records have same info
                        If AddNewRec(ptmp) = False Then
                            Throw New Exception("Error GenerateTI " & errorMessage)
                        End If
                        ' The header ID is "TI" followed by the invoice number, e.g. invoice 1234
                        ' gives "TI1234". Each line written below gets the same value, which links
                        ' the lines to this header.
                        ptmp("ID").Value = "TI" & rec("Invno").Value
                        ptmp("Trntype").Value = "TI"
                        ptmp("DueDate").Value = rec("DueDate").Value
                        ' Text fields are assigned only when the source holds non-blank text, so
                        ' otherwise the target keeps its field defaults.
                        If Trim(rec("Reference").Value & "") > "" Then ptmp("CustCode").Value = Trim(rec("Reference").Value & "")
                        If Trim(rec("Reference").Value & "") > "" Then ptmp("BillTo").Value = Trim(rec("Reference").Value & "")
                        If Trim(rec("InvNo").Value & "") > "" Then ptmp("InvNo").Value = Trim(rec("InvNo").Value & "")
                        If Trim(rec("OrderNo").Value & "") > "" Then ptmp("OrderNo").Value = Trim(rec("OrderNo").Value & "")
                        If Trim(rec("Salesman").Value & "") > "" Then ptmp("Salesman").Value = Trim(rec("Salesman").Value & "")
                        If Trim(rec("FromArea").Value & "") > "" Then ptmp("Area").Value = Trim(rec("FromArea").Value & "")
                        If Trim(rec("PackSlip").Value & "") > "" Then ptmp("PackSlip").Value = Trim(rec("PackSlip").Value & "")
                        If UpdateRec(ptmp) = False Then
                            Throw New Exception("Error GenerateTI " & errorMessage)
                        End If
                    End If
                    ' Part, supplied quantity and source area are kept for the stock update after
                    ' the line is filled in.
                    part = Trim(rec("Part").Value & "")
                    supp = Val(rec("Supp").Value & "")
                    area = Trim(rec("FromArea").Value & "")
                    If AddNewRec(stmp) = False Then
                        Throw New Exception("Error GenerateTI " & errorMessage)
                    End If
                    stmp("ID").Value = "TI" & rec("Invno").Value
                    stmp("TrnType").Value = "TI"
                    stmp("EnteredFrom").Value = "TI"
                    stmp("DueDate").Value = rec("DueDate").Value
                    If Trim(rec("Reference").Value & "") > "" Then stmp("Reference").Value = Trim(rec("Reference").Value & "")
                    If Trim(rec("PackSlip").Value & "") > "" Then stmp("PackSlip").Value = Trim(rec("PackSlip").Value & "")
                    If Trim(rec("FromArea").Value & "") > "" Then stmp("FromArea").Value = Trim(rec("FromArea").Value & "")
                    If Trim(rec("ToArea").Value & "") > "" Then stmp("ToArea").Value = Trim(rec("ToArea").Value & "")
                    If Trim(rec("Part").Value & "") > "" Then stmp("Part").Value = Trim(rec("Part").Value & "")
                    If Trim(rec("PartsLabour").Value & "") > "" Then stmp("PartsLabour").Value = Trim(rec("PartsLabour").Value & "")
                    If Trim(rec("Desc").Value & "") > "" Then stmp("Desc").Value = Trim(rec("Desc").Value & "")
                    If Trim(rec("InvNo").Value & "") > "" Then stmp("InvNo").Value = Trim(rec("InvNo").Value & "")
                    If Trim(rec("Salesman").Value & "") > "" Then stmp("Salesman").Value = Trim(rec("Salesman").Value & "")
                    If Trim(rec("Orderno").Value & "") > "" Then stmp("Orderno").Value = Trim(rec("Orderno").Value & "")
                    ' Numeric fields go through Val, so a null or non-numeric source value is
                    ' stored as 0.
                    stmp("Ord").Value = Val(rec("Ord").Value & "")
                    stmp("Supp").Value = Val(rec("Supp").Value & "")
                    stmp("BkOrd").Value = Val(rec("BkOrd").Value & "")
                    stmp("RefPrice").Value = Val(rec("RefPrice").Value & "")
                    stmp("Price").Value = Val(rec("Price").Value & "")
                    ' The discount is copied as trimmed text, not converted through Val as the
                    ' other amounts are.
                    If Trim(rec("Disc").Value & "") > "" Then stmp("Disc").Value = Trim(rec("Disc").Value & "")
                    stmp("TaxPerc").Value = Val(rec("TaxPerc").Value & "")
                    stmp("Nett").Value = Val(rec("Nett").Value & "")
                    stmp("PreTaxPrice").Value = Val(rec("PreTaxPrice").Value & "")
                    stmp("TaxPrice").Value = Val(rec("TaxPrice").Value & "")
                    stmp("GST").Value = Val(rec("GST").Value & "")
                    stmp("SalesTax").Value = Val(rec("SalesTax").Value & "")
                    stmp("Cost").Value = Val(rec("Cost").Value & "")
                    stmp("Profit").Value = Val(rec("Profit").Value & "")
                    If Trim(rec("UserID").Value & "") > "" Then stmp("UserID").Value = Trim(rec("UserID").Value & "")
                    stmp("Lne").Value = Val(rec("Lne").Value & "")
                    stmp("BatchNo").Value = Val(rec("BatchNo").Value & "")
                    If Trim(rec("DeptCode").Value & "") > "" Then stmp("DeptCode").Value = Trim(rec("DeptCode").Value & "")
                    stmp("Hour").Value = Val(rec("Hour").Value & "")
                    ' Blank part codes and "." fail this string comparison and get no stock
                    ' update.
                    If part > "." Then  'update product qty
                        prodtmp.Seek("=", part)
                        If prodtmp.NoMatch = False Then
                            If EditRec(prodtmp) = False Then
                                Throw New Exception("Error GenerateTI " & errorMessage)
                            End If
                            ' The product's total stock drops by the supplied quantity, e.g. 20 -
                            ' 5 = 15, and that balance is kept for the transaction line.
                            prodtmp("InStkQty").Value = prodtmp("InStkQty").Value - supp
                            finalqty = Val(prodtmp("InStkQty").Value & "")
                            If UpdateRec(prodtmp) = False Then
                                Throw New Exception("Error GenerateTI " & errorMessage)
                            End If
                            ' The area-level stock row is found by part and source area, or added
                            ' if absent, and then reduced by the same quantity.
                            csgntmp.Seek("=", part, area)
                            If csgntmp.NoMatch = False Then
                                If EditRec(csgntmp) = False Then
                                    Throw New Exception("Error GenerateTI " & errorMessage)
                                End If
                            Else
                                If AddNewRec(csgntmp) = False Then
                                    Throw New Exception("Error GenerateTI " & errorMessage)
                                End If
                                csgntmp("Part").Value = part
                                csgntmp("Area").Value = area
                            End If
                            csgntmp("InStkQty").Value = csgntmp("InStkQty").Value - supp
                            bkord = Val(csgntmp("InStkQty").Value & "")
                            If UpdateRec(csgntmp) = False Then
                                Throw New Exception("Error GenerateTI " & errorMessage)
                            End If
                        End If
                    End If
                    ' finalqty is reset per line, so a line whose part is skipped or not found
                    ' in Product records 0.
                    stmp("InStkQty").Value = finalqty 'allows stock query on one tran input per part 
                    ' The warehouse quantity receives the product-wide balance, not the area
                    ' balance computed above.
                    stmp("WHQty").Value = finalqty
                    If UpdateRec(stmp) = False Then
                        Throw New Exception("Error GenerateTI " & errorMessage)
                    End If
                    ' Marking the source line InterCo is what keeps the query above from selecting
                    ' it again.
                    If EditRec(rec) = False Then
                        Throw New Exception("Error GenerateTI " & errorMessage)
                    End If
                    rec("InterCo").Value = True
                    If UpdateRec(rec) = False Then
                        Throw New Exception("Error GenerateTI " & errorMessage)
                    End If
                    rec.MoveNext()
                Loop
            End If
            ' This is reached only when every line succeeds; the catch path closes these
            ' recordsets and databases as well.
            rec.Close()
            ptmp.Close()
            stmp.Close()
            csgntmp.Close()
            prodtmp.Close()
            fromdb.Close()
            staff.Close()
            todb.Close()
            staffto.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' There is no enclosing transaction, so lines copied in earlier passes stay written
            ' and flagged. A retry then processes only the remaining lines. The message's leading
            ' "!" is part of the text returned to callers.
            errorMessage = "!The primary invoice has updated but the TI transaction was not processed..." & ex.Message
            closeRS(rec)
            closeRS(ptmp)
            closeRS(stmp)
            closeRS(csgntmp)
            closeRS(prodtmp)
            closeDB(fromdb)
            closeDB(staff)
            closeDB(todb)
            closeDB(staffto)
            Return False
        End Try
    End Function
End Class
