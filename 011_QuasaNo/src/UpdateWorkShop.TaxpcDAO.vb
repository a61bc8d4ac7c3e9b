' Reads and writes stock and order data through DAO recordsets and databases that the class keeps
' elsewhere (Pbsinfoset, PboSet, Prodset, CsgnSet, CsgnAreaSet, Pbodb, Pbsdb), for tax rates,
' order line matching, transit checks, posting deletion and stock quantities. Changes to records
' go through the EditRec, AddNewRec, UpdateRec and DeleteRec retry wrappers, which leave the last
' failure text in PBS.errorMessage. Methods with a Try block log through PBS.LogError and return
' False on error. Seek works only with an index already current on the recordset; PbsDeleteDAO and
' updateLcnDAO set theirs, while the other seeking methods depend on one set beforehand.
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.OleDb
Imports GemBox.Spreadsheet


Partial Friend Class UpdateWorkShop

    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)


    ''' <summary>
    ''' Maps codes "A" to "H" to the matching TaxRate field of the current Pbsinfoset record; any
    ''' other code gives 0. The Single is returned as a String, so a rate of 17.5 comes back as
    ''' "17.5".
    ''' </summary>
    Function TaxpcDAO(ByVal Cde As String) As String
        TaxpcDAO = ""
        Dim Taxpc As Single = 0
        ' Appending "" turns a Null field into an empty string, which Val reads as 0.
        If Cde = "A" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        TaxpcDAO = Taxpc
    End Function

    ''' <summary>
    ''' Clears the UID of every stkO entry from index 1 on, then gives each stktrans line for the
    ''' ID, in lne order, to the first entry with the same trimmed StoredPart whose UID is still 0.
    ''' Two entries and two lines for part X therefore pair up in order: first line to first entry,
    ''' second to second.
    ''' </summary>
    Function MatchOrdersDAO(ByVal ID As String) As Boolean
        MatchOrdersDAO = False
        Try
            'clear uids
            For s As Integer = 1 To stkO.Length - 1
                PBS.putO(stkO, s, "UID", "0")
            Next
            ' Single quotes are doubled so the ID stays inside the SQL string literal.
            Dim SQL = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID & "", "'", "''") & "' order by lne asc"
            Dim lines As Recordset = Pbodb.OpenRecordset(SQL)
            ' Skipping MoveFirst on an empty recordset avoids the error it raises when there is no
            ' current record.
            If lines.RecordCount > 0 Then
                lines.MoveFirst()
                Do While Not lines.EOF
                    For s As Integer = 1 To stkO.Length - 1
                        If Trim(PBS.getO(stkO, s, "StoredPart")) = Trim(lines.Fields("Part").Value & "") And Val(PBS.getO(stkO, s, "UID")) = 0 Then
                            PBS.putO(stkO, s, "UID", Trim(Val(lines.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    lines.MoveNext()
                Loop
            End If
            lines.Close()
            MatchOrdersDAO = True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns -1 only when both areas are found in CsgnAreaSet and both have UseTransitArea set;
    ''' an area that is not found counts as not transit. It leaves CsgnAreaSet on a different
    ''' record.
    ''' </summary>
    Function isTransitAreaDAO(ByVal FromTArea As String, ByVal ToTArea As String) As Integer
        isTransitAreaDAO = 0
        Dim FromTA As Boolean = False
        Dim ToTA As Boolean = False
        CsgnAreaSet.Seek("=", FromTArea)
        If Not CsgnAreaSet.NoMatch Then FromTA = CsgnAreaSet.Fields("UseTransitArea").Value
        CsgnAreaSet.Seek("=", ToTArea)
        If Not CsgnAreaSet.NoMatch Then ToTA = CsgnAreaSet.Fields("UseTransitArea").Value
        If FromTA And ToTA Then Return -1
    End Function

    ''' <summary>
    ''' Does nothing and returns True when the pbsO UID is below 1 or stkO has no entry past index
    ''' 0. It finds the header by ID (the text of stkO(1) idline before the first ":", so "ABC:3"
    ''' gives "ABC") when posting, otherwise by UID. It deletes only a CO or QT record whose
    ''' CustCode matches.
    ''' </summary>
    Private Function PbsDeleteDAO() As Boolean
        PbsDeleteDAO = False
        Dim IDstr As String
        Try
            IDstr = ""
            If Val(PBS.getO(pbsO, 1, "UID")) < 1 Or stkO.Length < 2 Then Return True
            ' Trim(...) > "" is a string comparison that is true for any non-blank idline.
            If _PostingUID > 0 And Trim(PBS.getO(stkO, 1, "idline")) > "" Then
                IDstr = Trim(PBS.getO(stkO, 1, "idline")).Split(":")(0)
                PboSet.Index = "ID"
                PboSet.Seek("=", IDstr)
            Else
                PboSet.Index = "UID"
                PboSet.Seek("=", Val(PBS.getO(pbsO, 1, "UID")))
            End If
            If Not PboSet.NoMatch Then
                If Trim(PboSet.Fields("CustCode").Value & "") = Trim(PBS.getO(pbsO, 1, "CustCode")) And (Trim(PboSet.Fields("TrnType").Value & "") = "CO" Or Trim(PboSet.Fields("TrnType").Value & "") = "QT") Then
                    ' Without BOSystem the header is removed only once no stktrans lines remain
                    ' for its ID.
                    If Infoset.Fields("BOSystem").Value = False Then
                        Dim Lines As Recordset = Pbodb.OpenRecordset("Select * from stktrans where ID = '" & Replace(Trim(PboSet.Fields("ID").Value & ""), "'", "''") & "'")
                        If Lines.RecordCount = 0 Then
                            If DeleteRec(PboSet) = False Then
                                closeRS(Lines)
                                Throw New Exception("Error PbsDelete " + PBS.errorMessage)
                            End If
                        End If
                        Lines.Close()
                    Else
                        If DeleteRec(PboSet) = False Then
                            Throw New Exception("Error PbsDelete " + PBS.errorMessage)
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Without consignment, returns the part's Prodset InStkQty, or 0 when the part is missing.
    ''' With consignment, "ALL" (any case) totals the part's rows across areas, a named area returns
    ''' that single row, and an empty area returns 0.
    ''' </summary>
    Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        getInStkQtyDAO = 0

        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then Return Val(Prodset.Fields("InStkQty").Value & "")
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking ">=" with Null as the area places the cursor on the part's first row, so
                ' the loop below reads that part's rows in index order until the part changes.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Areas containing "#", areas missing from CsgnAreaSet and areas flagged
                        ' Exclude are left out of the total.
                        If InStr(CsgnSet.Fields("Area").Value & "", "#") = 0 Then
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not CsgnAreaSet.NoMatch Then
                                If CsgnAreaSet.Fields("Exclude").Value = False Then getInStkQtyDAO = getInStkQtyDAO + Val(CsgnSet.Fields("InStkQty").Value & "")
                            End If
                        End If
                        CsgnSet.MoveNext()
                        ' Stops at the end of the table, where the While test would otherwise read
                        ' fields with no current record.
                        If CsgnSet.EOF Then Exit While
                    End While
                End If
            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then
                    Return Val(CsgnSet.Fields("InStkQty").Value & "")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds qty, which may be negative, to the ProdLcn row for part, area and location, creating
    ''' the row if none exists. A blank location is a no-op that returns True. The method opens its
    ''' own ProdLcn recordset and closes it on every path.
    ''' </summary>
    Public Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        updateLcnDAO = False
        Dim ProdLcn As Recordset = Nothing

        Try
            If Trim(lcn) = "" Then Return True
            ProdLcn = Pbsdb.OpenRecordset("ProdLcn")
            ProdLcn.Index = "Part"
            ProdLcn.Seek("=", Part, Area, lcn)
            ' With an empty area and no match, a second seek with a Null area finds rows stored
            ' without a consignment area.
            If ProdLcn.NoMatch And Area = "" Then 'no stock record assume null casignment
                ProdLcn.Seek("=", Part, DBNull.Value, lcn)
            End If
            If Not ProdLcn.NoMatch Then
                With ProdLcn
                    EditRec(ProdLcn)
                End With
            Else
                With ProdLcn
                    AddNewRec(ProdLcn)
                    .Fields("Part").Value = Part
                    .Fields("CsgnArea").Value = Area
                    .Fields("Location").Value = lcn
                End With
            End If
            With ProdLcn
                ' A new row has a Null quantity, which Val reads as 0, so it starts at qty.
                .Fields("InStkQty").Value = Val(.Fields("InStkQty").Value & "") + qty
                .Fields("LastUpdated").Value = Now().Date.ToString("dd/MMM/yyyy")
            End With
            If UpdateRec(ProdLcn) = False Then
                Throw New Exception("Error updateLcn " + PBS.errorMessage)
            End If
            ProdLcn.Close()
            Return True

        Catch ex As Exception
            ' closeRS swallows errors, so this is also fine when the exception came before ProdLcn
            ' was opened.
            closeRS(ProdLcn)
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends a comma only to a value that is not blank, so "" or "  " comes back unchanged.
    ''' </summary>
    Private Function fnComma(ByVal strFld As String) As String
        If Len(Trim(strFld)) > 0 Then
            Return strFld & ","
        Else
            Return strFld
        End If
    End Function

    Public Function generateIntercoIE(ByVal ID As String, ByVal fromFolder As String, ByVal ToFolder As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Makes up to five attempts (i from 0 to 4); after each of the first four failures it waits
    ''' through Delay and DBEngine.Idle before trying again. PBS.errorMessage is cleared first, so
    ''' callers see only this call's error. AddNewRec, EditRec and DeleteRec follow the same
    ''' pattern.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If i > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            i = i + 1
        Loop
    End Function

    Private Function AddNewRec(ByRef tbl As Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If i > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            i = i + 1
        Loop
    End Function

    Private Function EditRec(ByRef tbl As Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If i > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            i = i + 1
        Loop
    End Function

    Private Function DeleteRec(ByRef tbl As Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If i > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            i = i + 1
        Loop
    End Function
    ''' <summary>
    ''' Pauses for a little over a second, giving record locks held by other users time to clear
    ''' between retries.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim s As Integer = Now.TimeOfDay.TotalSeconds
        Do
        Loop Until s <> Now.TimeOfDay.TotalSeconds
    End Sub

    ''' <summary>
    ''' The loop bounds include both ends, so it makes seconds*10+1 sleeps of 100 ms: 1.1 s for 1.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        For i As Integer = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Ignores any error from Close, so it can run on error paths where the recordset is Nothing or
    ''' already closed; it always returns True.
    ''' </summary>
    Private Function closeRS(ByVal rs As Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Like closeRS, it ignores errors from Close and always returns True.
    ''' </summary>
    Private Function closeDB(ByVal db As Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Type 10 is the DAO text type. For such a field the value is cut to the field size, then
    ''' trimmed, and a blank value is stored as Null. With size 5, "  ABCDEFG" becomes "  ABC", then
    ''' "ABC". Other field types receive the string unchanged.
    ''' </summary>
    Private Sub Qtrn(ByRef tbl As Recordset, ByVal fld As String, ByVal Tvalue As String)
        If tbl.Fields(fld).Type = 10 Then
            If Trim(Tvalue) > "" Then
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else
                tbl.Fields(fld).Value = DBNull.Value
            End If
        Else
            tbl.Fields(fld).Value = Tvalue
        End If
    End Sub

    ''' <summary>
    ''' Adds qty to the field's current value, with Null read as 0.
    ''' </summary>
    Private Sub Qrec(ByVal tbl As Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty
    End Sub


End Class
