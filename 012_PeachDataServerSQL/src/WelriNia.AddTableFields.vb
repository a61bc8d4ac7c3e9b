' Copies column definitions between Access databases and deletes product, customer or supplier
' master records from a pbs.mdb after checking that they are no longer in use. Every method opens
' its databases through DBEngine with the shared dbPwd password. Each returns "Success", or "!"
' followed by the error message after logging it through LogError. The three delete methods follow
' the same order: normalise the folder, read PbsDate and Activated999, seek the record by its
' index, reject nonzero balances, reject open orders, reject transactions in the last 24 months,
' and only then delete.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports Gembox.Spreadsheet
Partial Public Class WelriNia

    ''' <summary>
    ''' The table must exist under the same name in both databases. Fields are appended to the
    ''' target table's definition; no data rows are copied.
    ''' </summary>
    Friend Function AddTableFields(fromDB As String, toDB As String, tableName As String, fieldNames As String) As String
        Dim dbf As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim dbt As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim dbfFields As Integer
            Dim dbtFields As Integer
            Dim tfFields As Integer
            Dim i As Integer
            Dim j As Integer
            Dim fieldName As String
            Dim found As Boolean
            Dim newF As Microsoft.Office.Interop.Access.Dao.Field
            dbf = DBEngine.OpenDatabase(fromDB, False, False, ";pwd=" & dbPwd)
            dbt = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            ' An empty list also means every field, because UCase("") is "".
            If UCase(fieldNames) = "ALL" Or UCase(fieldNames) = "" Then
                ' Both counts are read once before the loop, so fields appended during the loop
                ' are not rescanned in the target.
                dbfFields = dbf.TableDefs(tableName).Fields.Count
                dbtFields = dbt.TableDefs(tableName).Fields.Count
                For i = 0 To dbfFields - 1
                    found = False
                    fieldName = dbf.TableDefs(tableName).Fields(i).Name
                    For j = 0 To dbtFields - 1
                        ' Names match case-insensitively, so a target field "qty" counts as
                        ' present for a source field "Qty" and is not added.
                        If UCase(dbt.TableDefs(tableName).Fields(j).Name) = UCase(fieldName) Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        ' A UID field missing from the target is never copied.
                        If UCase(dbf.TableDefs(tableName).Fields(i).Name) <> "UID" Then
                            tfFields = tfFields + 1
                            ' Only Name, Type and Size are taken from the source field.
                            newF = New Microsoft.Office.Interop.Access.Dao.Field
                            newF.Name = dbf.TableDefs(tableName).Fields(i).Name
                            newF.Type = dbf.TableDefs(tableName).Fields(i).Type
                            newF.Size = dbf.TableDefs(tableName).Fields(i).Size
                            dbt.TableDefs(tableName).Fields.Append(newF)
                        End If
                    End If
                Next
            Else
                ' Spaces are stripped before splitting, so "Qty, Price" becomes "Qty" and "Price".
                ' Each name is looked up in the source table, so an unknown name raises an error
                ' that is returned as "!" plus the message.
                Dim fields() As String = fieldNames.Replace(" ", "").Split(",")
                Dim nf As Integer = fields.Length
                For j = 0 To nf - 1
                    newF = New Microsoft.Office.Interop.Access.Dao.Field
                    newF.Name = dbf.TableDefs(tableName).Fields(fields(j)).Name
                    newF.Type = dbf.TableDefs(tableName).Fields(fields(j)).Type
                    newF.Size = dbf.TableDefs(tableName).Fields(fields(j)).Size
                    dbt.TableDefs(tableName).Fields.Append(newF)

                Next
            End If
            ' Reaching this point means every append succeeded; the Finally block closes both
            ' databases on success and on failure.
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        Finally
            closeDB(dbt)
            closeDB(dbf)
        End Try

    End Function


    ''' <summary>
    ''' Deletes a product by part code, together with its status, location, consignment, picture and
    ''' alternate rows, but only when it has no stock, no open orders and no recent orders.
    ''' </summary>
    Friend Function deleteProduct(dbLocation As String, part As String) As String
        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim lcn As String = ""
            Dim rs2 As Microsoft.Office.Interop.Access.Dao.Recordset, rs0 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Folder rules, for example: "." becomes the application base directory, and
            ' "./data/x" becomes the base directory plus "data\x".
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            ' A non-empty value without a backslash is treated as dotted: "a.b" becomes "a\b", and
            ' a plain "pbs" becomes "\pbs". An empty value falls back to "c:\pbsvb".
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            ' A trailing backslash is added so that "pbs.mdb" can be appended directly.
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            dbs = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' The three info tables are joined without a condition, and only the first row's
            ' PbsDate and Activated999 are used.
            rs0 = dbs.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
            Dim active999 As Boolean = rs0.Fields("Activated999").Value
            Dim pbsdate As Date = rs0.Fields("PbsDate").Value
            rs0.Close()
            ' The table is opened by name so that Index and Seek can locate the part directly.
            rs2 = dbs.OpenRecordset("Product")
            rs2.Index = "Part"
            rs2.Seek("=", part)
            If rs2.NoMatch Then
                rs2.Close()
                dbs.Close()
                Throw New Exception("Product:" & part & "  not found..")
            End If

            ' Appending "" to a Null value lets Val turn it into 0. A nonzero stock,
            ' customer-order, supplier-order or back-order quantity blocks the delete.
            If Val(rs2.Fields("InStkQty").Value & "") <> 0.0# Or Val(rs2.Fields("CustOrdQty").Value & "") <> 0.0# Or Val(rs2.Fields("SuppOrdQty").Value & "") <> 0.0# Or Val(rs2.Fields("BkOrdQty").Value & "") <> 0.0# Then
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete a product with stock on hand or active orders...")
            End If
            Dim rs3 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Single quotes are doubled for the SQL literals below, so O'Brien becomes O''Brien.
            Dim partSql As String = Replace(part, "'", "''")
            ' Open CO, BO and SO order lines are always read from the pbo schema, whatever
            ' Activated999 is.
            Dim sql0 As String = "Select * from pbo.stktrans where Part ='" & partSql & "' and ord <>0 and (trntype = 'CO' or trntype = 'BO' or trntype ='SO')"
            sql0 = setDBOpenString(sql0, dbLocation)
            rs3 = dbs.OpenRecordset(sql0)
            If rs3.RecordCount > 0 Then
                rs3.Close()
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete a product with active orders...")
            End If
            rs3.Close()
            Dim rs5 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' The cutoff is PbsDate minus 24 months, with its day set to 01. For example, day 15
            ' of a month becomes 01 of the same month two years earlier. Writing over the first
            ' two characters works because "dd" always gives two digits.
            Dim fromdate As String = Format(DateAdd("m", -24, pbsdate), "dd/MMM/yyyy")
            Mid(fromdate, 1, 2) = "01"
            ' Activated999 selects whether the pbo or the pbs stktrans table is searched.
            If active999 Then
                sql0 = "Select * from PBO.stktrans where Part ='" & partSql & "' and duedate >= #" & fromdate & "# and ord > 0"
            Else
                sql0 = "Select * from PBS.stktrans where Part ='" & partSql & "' and duedate >= #" & fromdate & "# and ord > 0"
            End If
            sql0 = setDBOpenString(sql0, dbLocation)
            rs5 = dbs.OpenRecordset(sql0)
            ' Any matching row is enough to refuse the delete.
            If rs5.RecordCount > 0 Then
                rs5.Close()
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete Product as there are active transactions for this part within past 24 months.")
            End If
            rs5.Close()
            ' OK to delete
            dbs.Execute("Delete * from Prodstat where Part = '" & partSql & "'")
            dbs.Execute("Delete * from ProdLcn where Part = '" & partSql & "'")
            dbs.Execute("Delete * from ProdCsgn where Part = '" & partSql & "'")
            dbs.Execute("Delete * from ProdPict where Part = '" & partSql & "'")
            dbs.Execute("Delete * from ProdAlt where SuppProd = '" & partSql & "'")
            ' DeleteRec receives rs2 while it is still positioned on the row found by Seek.
            DeleteRec(rs2)
            rs2.Close()
            dbs.Close()
            Return "Success"

        Catch ex As Exception
            ' Every failure, including the guard exceptions thrown above, is logged and returned
            ' as text rather than rethrown.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(dbs)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Deletes a customer row only; unlike deleteProduct, it removes no related rows from other
    ''' tables.
    ''' </summary>
    Friend Function deleteCustomer(dbLocation As String, custcode As String) As String
        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database, rs2 As Microsoft.Office.Interop.Access.Dao.Recordset, RS0 As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            ' The folder is normalised exactly as in deleteProduct, ending with a trailing
            ' backslash before "pbs.mdb".
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            dbs = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            RS0 = dbs.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
            Dim active999 As Boolean = RS0.Fields("Activated999").Value
            Dim pbsdate As Date = RS0.Fields("PbsDate").Value
            RS0.Close()
            rs2 = dbs.OpenRecordset("Customer")
            rs2.Index = "CustCode"
            rs2.Seek("=", custcode)
            If rs2.NoMatch Then
                rs2.Close()
                dbs.Close()
                Throw New Exception("Customer:" & custcode & "  not found..")
            End If

            ' A nonzero Total, SalValYtd or RecYtd blocks the delete, and a Null value counts as
            ' 0.
            If Val(rs2.Fields("Total").Value & "") <> 0.0# Or Val(rs2.Fields("SalValYtd").Value & "") <> 0.0# Or Val(rs2.Fields("RecYtd").Value & "") <> 0.0# Then
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete a customer with a balance or active statistics ...")
            End If
            Dim rs3 As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim custSql As String = Replace(custcode, "'", "''")
            ' Open customer orders and quotes (CO, BO and QT) are matched on the reference column,
            ' not on a customer-code column.
            Dim sql0 As String = "Select * from pbo.stktrans where reference ='" & custSql & "' and ord <>0 and (trntype = 'CO' or trntype = 'BO' or trntype ='QT')"
            sql0 = setDBOpenString(sql0, dbLocation)
            rs3 = dbs.OpenRecordset(sql0)
            If rs3.RecordCount > 0 Then
                rs3.Close()
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete a customer with active orders...")
            End If
            rs3.Close()
            Dim rs5 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' The cutoff is computed the same way as in deleteProduct: the first day of the month
            ' 24 months before PbsDate.
            Dim fromdate As String = Format(DateAdd("m", -24, pbsdate), "dd/MMM/yyyy")
            Mid(fromdate, 1, 2) = "01"
            If active999 Then
                ' Recent IE, CR and TI transactions in pbstrans for this customer block the
                ' delete.
                sql0 = "Select * from PBO.pbstrans where Custcode ='" & custSql & "' and duedate >= #" & fromdate & "# and (trntype = 'IE' or trntype ='CR' or trntype = 'TI')"
            Else
                sql0 = "Select * from PBS.pbstrans where Custcode ='" & custSql & "' and duedate >= #" & fromdate & "# and (trntype = 'IE' or trntype ='CR' or trntype = 'TI')"
            End If
            sql0 = setDBOpenString(sql0, dbLocation)
            rs5 = dbs.OpenRecordset(sql0)
            If rs5.RecordCount > 0 Then
                rs5.Close()
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete Customer as there are active transactions within past 24 months.")
            End If
            rs5.Close()
            ' Only the customer row found by Seek is removed.
            DeleteRec(rs2)
            rs2.Close()
            dbs.Close()
            Return "Success"

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(dbs)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Deletes a supplier row by code after the same checks, using purchase-side fields and
    ''' transaction types in place of the customer-side ones.
    ''' </summary>
    Friend Function deleteSupplier(dbLocation As String, suppcode As String) As String
        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database, rs2 As Microsoft.Office.Interop.Access.Dao.Recordset, RS0 As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            ' The folder is normalised exactly as in deleteProduct.
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            dbs = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            RS0 = dbs.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
            Dim active999 As Boolean = RS0.Fields("Activated999").Value
            Dim pbsdate As Date = RS0.Fields("PbsDate").Value
            RS0.Close()
            rs2 = dbs.OpenRecordset("Supplier")
            rs2.Index = "SuppCode"
            rs2.Seek("=", suppcode)
            If rs2.NoMatch Then
                rs2.Close()
                dbs.Close()
                Throw New Exception("Supplier:" & suppcode & "  not found..")
            End If

            ' Only Total and PurValYtd are checked here, and a Null value counts as 0.
            If Val(rs2.Fields("Total").Value & "") <> 0.0# Or Val(rs2.Fields("PurValYtd").Value & "") <> 0.0# Then
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete a supplier with a balance or active statistics ...")
            End If
            Dim rs3 As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim suppSql As String = Replace(suppcode, "'", "''")
            ' Only open SO lines whose reference equals the supplier code count as active supplier
            ' orders.
            Dim sql0 As String = "Select * from pbo.stktrans where reference ='" & suppSql & "' and ord <>0 and (trntype = 'SO')"
            sql0 = setDBOpenString(sql0, dbLocation)
            rs3 = dbs.OpenRecordset(sql0)
            If rs3.RecordCount > 0 Then
                rs3.Close()
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete a supplier with active orders...")
            End If
            rs3.Close()
            Dim rs5 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' The cutoff is the first day of the month 24 months before PbsDate.
            Dim fromdate As String = Format(DateAdd("m", -24, pbsdate), "dd/MMM/yyyy")
            Mid(fromdate, 1, 2) = "01"
            If active999 Then
                ' Recent GI and SP transactions matched on SuppCode block the delete.
                sql0 = "Select * from PBO.pbstrans where SuppCode ='" & suppSql & "' and duedate >= #" & fromdate & "# and (trntype = 'GI' or trntype ='SP')"
            Else
                sql0 = "Select * from PBS.pbstrans where SuppCode ='" & suppSql & "' and duedate >= #" & fromdate & "# and (trntype = 'GI' or trntype ='SP')"
            End If
            sql0 = setDBOpenString(sql0, dbLocation)
            rs5 = dbs.OpenRecordset(sql0)
            If rs5.RecordCount > 0 Then
                rs5.Close()
                rs2.Close()
                dbs.Close()
                Throw New Exception("Cannot delete Supplier as there are active transactions within past 24 months.")
            End If
            rs5.Close()
            ' After every check has passed, only the supplier row that Seek positioned on is
            ' deleted.
            DeleteRec(rs2)
            rs2.Close()
            dbs.Close()
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(dbs)
            Return "!" & ex.Message
        End Try

    End Function
End Class
