Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Partial Public Class WelriNia

    Friend Function RefreshDB(ByVal fromDB As String, ByVal toDB As String) As String
        Try

            Dim ftd, ttd As TableDef
            Dim qdf, ndf As Microsoft.Office.Interop.Access.Dao.Field
            Dim ind, indf As Index
            Dim inf As Microsoft.Office.Interop.Access.Dao.Field
            Dim TableList As New List(Of String)
            Dim fieldlist As New List(Of String)
            Dim indexlist As New List(Of String)
            Dim fdb As Microsoft.Office.Interop.Access.Dao.Database
            Dim tdb As Microsoft.Office.Interop.Access.Dao.Database
            Dim opendone As Boolean = False

            fdb = DBEngine.OpenDatabase(setDBLcn(fromDB), False, True, ";pwd=" & dbPwd)
            tdb = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            opendone = True
            'table loop
            TableList.Clear()
            For Each ttd In tdb.TableDefs
                TableList.Add(LCase(ttd.Name))
            Next
            For Each ftd In fdb.TableDefs
                Dim tbname As String = LCase(ftd.Name)
                If Not Mid$(tbname, 1, 2) = "ms" And (InStr(LCase(toDB), "pbs.mdb") > 0 Or tbname = "stktrans" Or tbname = "pbstrans" Or InStr(LCase(toDB), "myrpt.mdb") > 0 Or InStr(LCase(toDB), "pbsref.mdb") > 0 Or InStr(LCase(toDB), "pbst2") > 0) Then
                    Dim csglist As Boolean = True
                    If InStr(LCase(toDB), "pbst2") > 0 Then
                        csglist = False
                        If InStr(LCase(tbname), "pbstrans") > 0 Or InStr(LCase(tbname), "stktrans") > 0 Or InStr(LCase(tbname), "gltrn") > 0 Then csglist = True
                        If InStr(LCase(tbname), "coinv") > 0 Or InStr(LCase(tbname), "soinv") > 0 Or LCase(tbname) = "invpmt" Then csglist = True
                        If InStr(LCase(tbname), "prodgrph") > 0 Or InStr(LCase(tbname), "custgrph") > 0 Or InStr(LCase(tbname), "suppgrph") > 0 Then csglist = True
                        If InStr(LCase(tbname), "csgngrph") > 0 Or InStr(LCase(tbname), "glgrph") > 0 Then csglist = True
                    End If
                    If csglist Then
                        If Not TableList.Contains(LCase(ftd.Name)) Then
                            tdb.Execute("CREATE TABLE [" & ftd.Name & "] ( UID COUNTER, Constraint UID PRIMARY KEY(UID))")
                            tdb.TableDefs.Refresh()
                        End If
                        ttd = tdb.TableDefs(ftd.Name)
                        'fields
                        fieldlist.Clear()
                        For Each ndf In ttd.Fields
                            fieldlist.Add(LCase(ndf.Name))
                        Next
                        For Each qdf In ftd.Fields
                            If Not fieldlist.Contains(LCase(qdf.Name)) Then
                                If Not LCase(qdf.Name) = "uid" Then
                                    ttd.Fields.Append(ttd.CreateField(qdf.Name, qdf.Type, qdf.Size))
                                Else
                                    If InStr(LCase(ftd.Name), "info") = 0 Then
                                        Try
                                            tdb.Execute("ALTER TABLE " & ftd.Name & " ADD COLUMN UID COUNTER ")
                                        Catch sysex As Exception
                                            Dim msg As String = ""
                                        End Try
                                        tdb.TableDefs.Refresh()
                                    End If
                                End If
                            End If
                        Next qdf
                        'indexes
                        indexlist.Clear()
                        For Each indf In ttd.Indexes
                            indexlist.Add(LCase(indf.Name))
                        Next
                        For Each ind In ftd.Indexes
                            If Not indexlist.Contains(LCase(ind.Name)) Then
                                If Not LCase(ind.Name) = "uid" Then
                                    Dim pind As Index
                                    pind = ttd.CreateIndex
                                    With pind
                                        .Name = ind.Name
                                        .Primary = ind.Primary
                                        .Required = ind.Required
                                        .IgnoreNulls = ind.IgnoreNulls
                                        .Unique = ind.Unique
                                    End With

                                    For Each inf In ind.Fields
                                        Dim pfld As Microsoft.Office.Interop.Access.Dao.Field = pind.CreateField(inf.Name)
                                        pind.Fields.append(pfld)
                                    Next
                                    ttd.Indexes.Append(pind)
                                Else
                                    If InStr(LCase(ftd.Name), "info") = 0 Then
                                        Try
                                            tdb.Execute("CREATE INDEX UID On " & ftd.Name & " (UID)")
                                        Catch sysex As Exception
                                            Dim msg As String = ""
                                        End Try
                                        tdb.TableDefs.Refresh()
                                    End If
                                End If
                            End If
                        Next ind
                    End If
                End If
            Next ftd
            If InStr(LCase(toDB), "pbs.mdb") > 0 Then
                Dim toRs, fromRS As Microsoft.Office.Interop.Access.Dao.Recordset
                Dim fromDate, toDate As Date
                toRs = tdb.OpenRecordset("Info")
                toDate = CDate(toRs.Fields("LastDate").Value)
                fromRS = fdb.OpenRecordset("Info")
                fromDate = CDate(fromRS.Fields("LastDate").Value)
                toRs.Edit()
                toRs.Fields("LastDate").Value = fromRS.Fields("LastDate").Value
                toRs.Update()
                fromRS.Close()
                toRs.Close()
            End If
            tdb.Close()
            fdb.Close()
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    Public Function refreshPBSSQL(ByVal fromLcn As String, ByVal toLcn As String) As String
        If isSQLConnection(toLcn, "") Then
            If Left$(fromLcn, 2) = "./" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid$(fromLcn, 3, Len(fromLcn) - 2)
                fromLcn = fromLcn.Replace("/", "\")
            End If
            If fromLcn = "" Then fromLcn = AppDomain.CurrentDomain.BaseDirectory
            'convert '.' to '\' if '.' inside path (as opposed to extension
            If InStr(fromLcn, "\") = 0 Then
                If InStr(fromLcn, ".") = 0 Then fromLcn = "\" & fromLcn
                fromLcn = fromLcn.Replace(".", "\")
            End If
            If Not Right(fromLcn, 1) = "\" Then fromLcn = fromLcn & "\"
            fromLcn = setDBLcn(fromLcn)

            If Not RefreshPBSTablesSQL(fromLcn, toLcn) Then
                Return errorMessage
            Else
                sqldb.open(fromLcn, "pbz.mdb")
                Dim fromdate As Date = CDate(sqldb.getData("Select lastdate from info", "").Tables(0).Rows(0)("lastdate"))
                sqldb.close()

                sqldb.open(toLcn, "")
                sqldb.UpdateData("Update Info set lastdate ='" & fromdate.ToString("dd/MMM/yyyy") & "'")
                sqldb.close()
                Return "Success"
            End If
        Else
            Return "!No Connection found..."
        End If
    End Function

    Private Function RefreshPBSTablesSQL(ByVal fromLcn As String, ByVal toLcn As String) As Boolean
        Dim strTable, strFld, strIndex, strDataType, strCharLen As String
        Dim sSkip As Boolean = False
        Dim i As Integer

        Dim sb As New System.Text.StringBuilder("")
        fromLcn = setDBLcn(fromLcn)
        Try
            Dim fromschema As DataTable = getOLEDBSchema(fromLcn, "pbz.mdb", "Tables", "")
            Dim toschema As DataTable
            If isSQLServer Or isMYSQL Then
                sqldb.open(toLcn, "pbs.mdb")
                toschema = sqldb.getData("select table_name from INFORMATION_SCHEMA.TABLES", "").Tables(0)
                sqldb.close()
            Else
                toschema = getOLEDBSchema(toLcn, "pbs.mdb", "Tables", "")
            End If
            'Table Loop
            Dim fromView As DataView = fromschema.DefaultView
            fromView.Sort = "Table_Name"
            For i = 0 To fromView.Count - 1
                strTable = fromView.Item(i).Item("Table_Name")
                If InStr(LCase(strTable), "msys") = 0 Then
                    Dim rows As DataRow() = toschema.Select("Table_Name ='" & strTable & "'")
                    If rows.Length = 0 Then
                        sb.Append("CREATE TABLE [" & strTable & "]" & cmdSep)
                    End If
                End If
            Next
            'Column Loop
            fromschema = getOLEDBSchema(fromLcn, "pbz.mdb", "Columns", "")
            If isSQLServer Or isMYSQL Then
                sqldb.open(toLcn, "pbs.mdb")
                toschema = sqldb.getData("select Table_Name,Ordinal_Position,Column_Name,Data_Type,Character_Maximum_Length from INFORMATION_SCHEMA.COLUMNS", "").Tables(0)
                sqldb.close()
            Else
                toschema = getOLEDBSchema(toLcn, "pbs.mdb", "Columns", "")
            End If
            fromView = fromschema.DefaultView
            fromView.Sort = "Table_Name,Ordinal_Position,Column_Name"
            For i = 0 To fromView.Count - 1
                strTable = fromView.Item(i).Item("Table_Name")
                strFld = fromView.Item(i).Item("Column_Name")
                strDataType = fromView.Item(i).Item("Data_Type")
                strCharLen = fromView.Item(i).Item("Character_Maximum_Length") & ""
                If InStr(LCase(strTable), "msys") = 0 Then
                    Dim rows As DataRow() = toschema.Select("Table_Name ='" & strTable & "' and Column_Name ='" & strFld & "'")
                    If rows.Length = 0 Then
                        If isOLEDB Then
                            If strDataType = "2" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] integer NULL" & cmdSep) 'int16(2)
                            If strDataType = "3" Then
                                If LCase(strFld) = "uid" Then
                                    sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] counter" & cmdSep)
                                Else
                                    sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] long NULL" & cmdSep) 'int32(3)
                                End If

                            End If
                            If strDataType = "4" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] single NULL" & cmdSep) 'real single(4)
                            If strDataType = "5" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] double NULL" & cmdSep)  'real double(5)
                            If strDataType = "6" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] currency NULL" & cmdSep) ' money(6)
                            If strDataType = "7" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] datetime NULL" & cmdSep) ' datetime(7)
                            If strDataType = "11" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] yesno NULL" & cmdSep) 'bit boolean yesno(11)
                            If strDataType = "130" Or strDataType = "202" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] text(" & strCharLen & ") NULL" & cmdSep) 'text varchar(130,202)
                        End If
                        If isSQLServer Then
                            If strDataType = "2" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] int null" & cmdSep) 'int16(2)
                            If strDataType = "3" Then
                                If LCase(strFld) = "uid" Then
                                    sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] int identity(1,1) NOT NULL" & cmdSep)
                                Else
                                    sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] bigint null" & cmdSep) 'int32(3)
                                End If
                            End If
                            If strDataType = "4" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] money NULL" & cmdSep) 'real single(4)
                            If strDataType = "5" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] money NULL" & cmdSep)  'real double(5)
                            If strDataType = "6" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] money NULL" & cmdSep) ' money(6)
                            If strDataType = "7" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] datetime NULL" & cmdSep) ' datetime(7)
                            If strDataType = "11" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] bit NULL" & cmdSep) 'bit boolean yesno(11)
                            If strDataType = "130" Or strDataType = "202" Then sb.Append("ALTER TABLE [" & strTable & "] ADD [" & strFld & "] varchar(" & strCharLen & ") NULL" & cmdSep) 'text varchar(130,202)
                        End If
                    End If
                End If
            Next
            'Index Loop
            fromschema = getOLEDBSchema(fromLcn, "pbz.mdb", "Indexes", "")
            If isSQLServer Then
                sqldb.open(toLcn, "pbs.mdb")
                toschema = sqldb.getData("SELECT o.name AS Table_Name, i.name AS Index_Name, i.type_desc AS Index_Type FROM sys.indexes i INNER JOIN sys.objects o ON i.object_id = o.object_id WHERE i.name IS NOT NULL and i.name not like 'PK_%' AND o.type = 'U' ORDER BY o.name", "").Tables(0)
                sqldb.close()
            ElseIf isMYSQL Then
                sqldb.open(toLcn, "pbs.mdb")
                toschema = sqldb.getData("select Table_Name,Index_Name,Ordinal_Position,Column_Name from INFORMATION_SCHEMA.INDEXES", "").Tables(0)
                sqldb.close()
            Else
                toschema = getOLEDBSchema(toLcn, "pbs.mdb", "Indexes", "")
            End If
            fromView = fromschema.DefaultView
            fromView.Sort = "Table_Name,Index_Name,Ordinal_Position,Column_Name"
            Dim toView As DataView = toschema.DefaultView
            toView.Sort = "Table_Name,Index_Name"
            Dim IndexSkip As String = ""
            For i = 0 To fromView.Count - 1
                strTable = fromView.Item(i).Item("Table_Name")
                strFld = fromView.Item(i).Item("Column_Name")
                strIndex = fromView.Item(i).Item("Index_Name")
                If InStr(LCase(strTable), "msys") = 0 Then
                    If Not (strTable & "_" & strIndex) = IndexSkip Then
                        Dim rows As DataRow() = toschema.Select("Table_Name ='" & strTable & "'  and Index_Name ='" & strIndex & "'")
                        If rows.Length = 0 Then
                            Dim rows2 As DataRow() = fromschema.Select("Table_Name ='" & strTable & "'  and Index_Name ='" & strIndex & "'")
                            Dim thisSchema As DataTable = fromschema.Copy
                            Dim thisView As DataView = thisSchema.DefaultView
                            thisView.Sort = "Table_Name,Ordinal_Position,Index_Name"
                            thisView.RowFilter = "Table_Name ='" & strTable & "'  and Index_Name ='" & strIndex & "'"
                            Dim Colstring As String = ""
                            Dim j As Integer
                            For j = 0 To thisView.Count - 1
                                If Colstring > "" Then Colstring = Colstring & ","
                                Colstring = Colstring & "[" & thisView.Item(j).Item("Column_Name") & "]"
                            Next
                            sb.Append("Create Index [" & strIndex & "] on [" & strTable & "] (" & Colstring & ")" & cmdSep)
                            IndexSkip = strTable & "_" & strIndex
                        End If
                    End If
                End If
            Next
            If sb.ToString > "" Then
                sqldb.open(toLcn, "")
                Dim i2 As Integer = sqldb.UpdateData(sb.ToString)
                sqldb.close()
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = "!" & ex.Message
            Return False
        End Try
    End Function

End Class
