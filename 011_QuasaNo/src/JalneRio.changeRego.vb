' Renames or merges a vehicle rego in pbs.mdb, provided a write lock can be had. A rename gives
' the Vehicle row the new rego and repoints transaction references and VhclGrph rows. A merge adds
' the old rego's monthly graph figures and quantity and value totals into the target, repoints
' transactions, then deletes the old rows. Both paths then take the next LastPostingUID and,
' unless a post log is being replayed, append a command line to the post log. The result is
' "Success" or a message starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Office.Interop.Access.Dao
Imports GemBox.Spreadsheet
Imports System.Web.HttpUtility
Imports QuasaNo.JalneRio
Imports QuasaNo.PeachData.BackgroundLoaderStreamclass
Imports System.Math

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService
    Friend Function changeRego(regoFrom As String, regoTo As String, ByVal mergeYN As Boolean, ByVal DBLocation As String) As String
        Dim sql As String = ""

        ' Callers send "&" as "^" and "<" as "`", so these are decoded first. The decoded raw
        ' values go to Seek, and the quote-doubled copies below go only into SQL text.
        regoFrom = regoFrom.Replace("^", "&").Replace("`", "<")
        regoTo = regoTo.Replace("^", "&").Replace("`", "<")
        Dim regoFromSql As String = regoFrom.Replace("'", "''")
        Dim regoToSql As String = regoTo.Replace("'", "''")
        Dim dbread As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim lockStatus As String = getLockStatus(DBLocation, "WRITE", "")

            ' A lock status starting with "!" is returned unchanged, and every failure from this
            ' function uses the same prefix.
            If Mid(lockStatus, 1, 1) = "!" Then
                changeRego = lockStatus
                Exit Function
            End If

            Dim dbname As String = "pbs.mdb"
            ' The location is lowercased, and a "./" prefix is resolved against the application
            ' base directory with backslashes. This rewritten form is also what gets logged.
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            dbread = DBEngine.OpenDatabase(DBLocation & "\" & dbname, False, False, ";pwd=" & dbPwd)

            Dim rstinfo As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rst As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim csgnYN As Object
            Dim pbsdate As Date
            rstinfo = dbread.OpenRecordset("Info")
            csgnYN = rstinfo.Fields("CsgnYN").Value
            pbsdate = rstinfo.Fields("PbsDate").Value
            rstinfo.Close()

            rst = dbread.OpenRecordset("Select Activated999 from BusInfo")
            Dim Activated999 As Boolean = rst.Fields("Activated999").Value
            rst.Close()

            Dim vhcl As Microsoft.Office.Interop.Access.Dao.Recordset
            vhcl = dbread.OpenRecordset("Vehicle")
            vhcl.Index = "Rego"
            ' The old rego must exist in both rename and merge modes.
            vhcl.Seek("=", regoFrom)
            If vhcl.NoMatch Then
                vhcl.Close()
                dbread.Close()
                changeRego = "!Rego: " & regoFrom & " not found..."
                Exit Function
            Else
                If Not mergeYN Then
                    ' Without merge, the new rego must not already exist in Vehicle.
                    vhcl.Seek("=", regoTo)
                    If Not vhcl.NoMatch Then
                        vhcl.Close()
                        dbread.Close()
                        changeRego = "!Rego: " & regoTo & " already exists and merge was not selected..."
                        Exit Function
                    Else
                        ' A Seek that finds no match leaves the current record undefined, so the
                        ' old rego is sought again before it is edited.
                        vhcl.Seek("=", regoFrom)
                        EditRec(vhcl)
                        vhcl.Fields("Rego").Value = regoTo
                        UpdateRec(vhcl)
                        ' The rego is stored in the CustCode and Reference columns of the
                        ' transaction tables. GI and SO transactions are left unchanged. The
                        ' qualified table names go through PBS.setDBOpenString before they are
                        ' executed.
                        sql = "UPDATE PBS.PbsTrans Set CustCode = '" & regoToSql & "' WHERE CustCode = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                        sql = PBS.setDBOpenString(sql, DBLocation)
                        dbread.Execute(sql)

                        sql = "UPDATE PBS.StkTrans Set Reference = '" & regoToSql & "' WHERE Reference = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                        sql = PBS.setDBOpenString(sql, DBLocation)
                        dbread.Execute(sql)

                        sql = "UPDATE PBO.PbsTrans Set CustCode = '" & regoToSql & "' WHERE CustCode = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                        sql = PBS.setDBOpenString(sql, DBLocation)
                        dbread.Execute(sql)

                        sql = "UPDATE PBO.StkTrans Set Reference = '" & regoToSql & "' WHERE Reference = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                        sql = PBS.setDBOpenString(sql, DBLocation)
                        dbread.Execute(sql)

                        sql = "UPDATE VhclGrph Set Rego = '" & regoToSql & "' WHERE Rego = '" & regoFromSql & "'"
                        sql = PBS.setDBOpenString(sql, DBLocation)
                        dbread.Execute(sql)

                    End If
                Else
                    ' A merge needs the target rego to exist already.
                    vhcl.Seek("=", regoTo)
                    If vhcl.NoMatch Then
                        vhcl.Close()
                        dbread.Close()
                        changeRego = "!Rego: " & regoTo & " not found..."
                        Exit Function
                    End If
                    ' Holds the old Vehicle row by field position, so the Vehicle table can have
                    ' at most 201 fields.
                    Dim vhclGraphFrom(200)
                    Dim vhclgrph As Microsoft.Office.Interop.Access.Dao.Recordset
                    vhclgrph = dbread.OpenRecordset("Vhclgrph")
                    vhclgrph.Index = "Rego"
                    ' Migrate any data from the old rego
                    Dim rstvhclgrph As Microsoft.Office.Interop.Access.Dao.Recordset
                    rstvhclgrph = dbread.OpenRecordset("Select * from Vhclgrph where Rego ='" & regoFromSql & "'")
                    ' RecordCount guards the loop when the old rego has no monthly rows.
                    If rstvhclgrph.RecordCount > 0 Then
                        While Not rstvhclgrph.EOF
                            Dim mnth As Integer = rstvhclgrph.Fields("Month").Value
                            Dim yr As Integer = rstvhclgrph.Fields("Year").Value
                            ' The Seek passes Rego, Year and Month in that order, so the Rego
                            ' index on Vhclgrph must have exactly those key columns in that order.
                            vhclgrph.Seek("=", regoTo, yr, mnth)
                            If vhclgrph.NoMatch Then
                                vhclgrph.AddNew()
                                vhclgrph.Fields("Rego").Value = regoTo
                                vhclgrph.Fields("Year").Value = yr
                                vhclgrph.Fields("Month").Value = mnth
                            Else
                                EditRec(vhclgrph)
                            End If
                            ' Every column from position 3 onward is summed. This assumes the
                            ' first three columns are the key columns and that the Select * result
                            ' has the table's column order. Val turns a Null or blank into 0, so
                            ' old 40 plus target 60 stores 100.
                            For i As Integer = 3 To vhclgrph.Fields.Count - 1
                                vhclgrph.Fields(i).Value = Val(rstvhclgrph.Fields(i).Value & "") + Val(vhclgrph.Fields(i).Value & "")
                            Next
                            UpdateRec(vhclgrph)

                            rstvhclgrph.MoveNext()
                        End While
                    End If

                    ' The old vehicle's values are copied before the recordset moves to the
                    ' target.
                    vhcl.Seek("=", regoFrom)
                    For i As Integer = 0 To vhcl.Fields.Count - 1
                        vhclGraphFrom(i) = vhcl.Fields(i).Value
                    Next
                    rstvhclgrph.Close()
                    vhclgrph.Close()

                    vhcl.Seek("=", regoTo)
                    EditRec(vhcl)
                    For i As Integer = 0 To vhcl.Fields.Count - 1
                        ' Only Single fields whose names contain QTY or VAL, in any case, are
                        ' summed. For example, 3 from the old rego plus 5 on the target stores 8.
                        ' All other target fields keep their own values.
                        If vhcl.Fields(i).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbSingle And (InStr(UCase(vhcl.Fields(i).Name), "QTY") + InStr(UCase(vhcl.Fields(i).Name), "VAL")) > 0 Then
                            vhcl.Fields(i).Value = Val(vhcl.Fields(i).Value & "") + Val(vhclGraphFrom(i) & "")
                        End If
                    Next
                    UpdateRec(vhcl)
                    ' update the transaction files
                    sql = "UPDATE PBS.PbsTrans Set CustCode = '" & regoToSql & "' WHERE CustCode = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    sql = PBS.setDBOpenString(sql, DBLocation)
                    dbread.Execute(sql)

                    sql = "UPDATE PBS.StkTrans Set Reference = '" & regoToSql & "' WHERE Reference = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    sql = PBS.setDBOpenString(sql, DBLocation)
                    dbread.Execute(sql)

                    sql = "UPDATE PBO.PbsTrans Set CustCode = '" & regoToSql & "' WHERE CustCode = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    sql = PBS.setDBOpenString(sql, DBLocation)
                    dbread.Execute(sql)

                    sql = "UPDATE PBO.StkTrans Set Reference = '" & regoToSql & "' WHERE Reference = '" & regoFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    sql = PBS.setDBOpenString(sql, DBLocation)
                    dbread.Execute(sql)

                    ' The old rows are deleted only after every reference has been moved. The old
                    ' VhclGrph rows are removed because their figures were already summed into the
                    ' target.
                    sql = "DELETE from Vehicle WHERE Rego = '" & regoFromSql & "'"
                    dbread.Execute(sql)

                    sql = "DELETE from VhclGrph WHERE Rego = '" & regoFromSql & "'"
                    dbread.Execute(sql)
                End If

            End If
            ' Reached from both branches, so the Vehicle recordset is closed once here.
            vhcl.Close()

            ' Each change takes the next LastPostingUID, which becomes the sequence number of its
            ' log line.
            Dim LastPostingUID As Double = 0
            rst = dbread.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rst)
            rst.Fields("LastPostingUID").Value = Val(rst.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rst.Fields("LastPostingUID").Value
            UpdateRec(rst)
            rst.Close()

            dbread.Close()

            ' When this call is itself replaying the post log, no line is written, so a replayed
            ' change is not logged twice.
            If Not processingPBSPostLog Then
                ' Str gives a positive number a leading space, and RSet right-aligns it in 10
                ' characters, so 42 becomes eight spaces followed by 42.
                Dim remDate As String = Str(LastPostingUID)
                remDate = RSet(remDate, 10)

                Dim UID As String = LSet("FX", 10)

                ' "&" in the regos is encoded again as "^" so that it cannot split the
                ' query-string command.
                Dim [rem] As String = "f=changerego&regofrom=" & regoFrom.Replace("&", "^") & "&regoto=" & regoTo.Replace("&", "^") & "&mergeyn=" & mergeYN & "&dblocation=" & DBLocation

                ' The line is the timestamp, FNX, the UID, the padded FX, then the command. CR and
                ' LF are stripped so each entry stays on one line.
                Dim tranline As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & remDate & " " & UID & " " & [rem].Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, tranline)
            End If
            changeRego = "Success"
        Catch ex As Exception
            Dim strerror As String
            strerror = ex.Message
            ' The error is logged and the database closed before the message is returned with a
            ' "!" prefix. No transaction is opened, so updates that ran before the failure stay
            ' applied.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(dbread)
            changeRego = "!" & ex.Message
        End Try
    End Function


End Class
