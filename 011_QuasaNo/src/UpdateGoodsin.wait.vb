' Helpers for DAO recordsets from Access: pausing, closing recordsets and databases while ignoring
' errors, writing text values cut to the field's size, adding quantities to numeric fields, and
' copying a whole recordset into a typed DataTable. The field helpers write to the current record,
' so the caller must have a record ready for editing.
Imports Microsoft.Office.Interop
Partial Friend Class UpdateGoodsin

    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

    Private Sub wait(ByVal seconds As Integer)
        Dim secs As Integer = 0
        ' The loop runs limit+1 times at 100 ms each, so seconds=2 gives 21 sleeps, about 2.1 s,
        ' and seconds=0 still sleeps once.
        Dim limit As Integer = seconds * 10
        For secs = secs To limit
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        ' Any error from Close is swallowed and the result is always True, so callers can call
        ' this on a recordset that is already closed.
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    Private Sub Qtrn(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal fld As String, ByVal Tvalue As String)
        If tbl.Fields(fld).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbText Then
            ' Text fields get the trimmed value cut to the field's Size, and blank or all-space
            ' input is stored as Null. Other field types get the raw string, leaving conversion to
            ' DAO.
            If Trim(Tvalue) > "" Then
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else
                tbl.Fields(fld).Value = DBNull.Value
            End If
        Else
            tbl.Fields(fld).Value = Tvalue
        End If
    End Sub

    Private Sub Qrec(ByVal tbl As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        ' Appending "" turns a Null field into "", which Val reads as 0, so a Null quantity plus 3
        ' gives 3.
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty
    End Sub

    Friend Function CreateDataTableFromRecordset(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal tblName As String) As DataTable
        Dim retTable As New DataTable(tblName)
        Dim sw As Stopwatch
        sw = New Stopwatch
        sw.Start()
        With rs
            Dim fld
            Dim dRow As DataRow
            Dim ft As Integer
            Dim fn As String
            Dim newCol As DataColumn
            For Each fld In .Fields
                ft = fld.type
                fn = fld.name
                newCol = New DataColumn(fn)
                ' String is the default, so DAO types not listed below come through as strings.
                newCol.DataType = System.Type.GetType("System.String")
                If ft = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbText Then
                    newCol.DataType = System.Type.GetType("System.String")
                ElseIf ft = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
                    newCol.DataType = System.Type.GetType("System.DateTime")
                ElseIf ft = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong Or ft = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbCurrency Or ft = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbSingle Or ft = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDouble Then
                    newCol.DataType = System.Type.GetType("System.Double")
                ElseIf ft = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                    newCol.DataType = System.Type.GetType("System.Boolean")
                End If
                newCol.ColumnName = fn
                retTable.Columns.Add(newCol)
            Next
            If .RecordCount > 0 Then
                ' Moving to the last record makes DAO fill in the true RecordCount before the full
                ' count of rows is fetched.
                .MoveLast()
                .MoveFirst()
                Dim dObjRows As New Object
                Dim recs As Integer
                recs = .RecordCount
                Dim flds As Integer = .Fields.Count
                If recs > 0 Then
                    Dim y As Integer
                    Dim x As Integer
                    .MoveFirst()
                    dObjRows = .GetRows(recs)
                    For y = 0 To recs - 1
                        dRow = retTable.NewRow
                        For x = 0 To flds - 1
                            ' GetRows returns a two-dimensional array indexed by field first, then
                            ' row.
                            dRow(x) = dObjRows(x, y)
                        Next
                        retTable.Rows.Add(dRow)
                    Next
                Else
                End If
            End If
        End With
        sw.Stop()
        Return retTable
    End Function

End Class
