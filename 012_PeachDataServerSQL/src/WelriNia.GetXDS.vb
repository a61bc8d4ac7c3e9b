' Fills rows of an in-memory table from a password-protected Access database by keyed lookup
' through DAO. GetXDS walks the first table of the supplied DataSet and seeks each row's key
' values on a named index of the Access table. When that index finds nothing, it falls back to a
' second index. On a hit it overwrites every column of the row with the same-named field from the
' database, and it retries blank key parts as Null so rows with partly empty keys can still match.
' The DataSet is updated in place and returned, and failures are logged and flagged through its
' DataSetName.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Reflection
Imports Microsoft.Office.Interop

Partial Public Class WelriNia

#Region "GetXDS"

    ''' <summary>
    ''' Updates ds.Tables(0) in place and returns the same DataSet. db is the database name passed
    ''' to OpenDatabase together with the class's dbPwd, and Index1 and Index2 name indexes on
    ''' TableName. Index2 may be empty to skip the fallback, and only indexes of one to four fields
    ''' can produce a match.
    ''' </summary>
    Friend Function GetXDS( _
                        ByVal ds As DataSet, _
                        ByVal db As String, _
                        ByVal TableName As String, _
                        ByVal Index1 As String, _
                        ByVal Index2 As String) As DataSet

        Dim ServerMessage As New DataTable("ServerMessage")
        Dim Column1 As New DataColumn("Success", GetType(Boolean))
        Dim Column2 As New DataColumn("Note", GetType(String))
        Dim Column3 As New DataColumn("SQL", GetType(String))
        Dim Column4 As New DataColumn("Records", GetType(Integer))
        ' Only the first table is used, and its column names must also be field names in the
        ' Access table, because the copy-back below reads each of them by name.
        Dim dtTable As DataTable = ds.Tables(0)
        Dim db1 As Access.Dao.Database = Nothing
        Dim rs As Access.Dao.Recordset = Nothing

        Try
            ' Opens shared and writable, with the exclusive and read-only arguments both False,
            ' and passes the password in the connect string.
            db1 = DBEngine.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            ' In DAO, a plain table name gives a table-type recordset by default, which is the
            ' kind that Seek and the Index property need.
            rs = db1.OpenRecordset(TableName)
            Dim dx1, dx2 As Access.Dao.Index
            Dim q, i, dx3Count, dx4Count As Integer
            dx1 = Nothing
            dx2 = Nothing
            ' The index definitions are read once before the loop, and their field lists supply
            ' both the key column names and how many values each Seek passes. A name that is not
            ' an index of the table fails here, before any row is changed.
            dx1 = db1.TableDefs(TableName).Indexes(Index1)
            dx3Count = dx1.Fields.count
            ' dx2 is only fetched when a second index is named, and the fallback below checks
            ' Index2 again before it touches dx2.
            If Index2 > "" Then
                dx2 = db1.TableDefs(TableName).Indexes(Index2)
                dx4Count = dx2.Fields.count
            End If
            Dim Matched As Integer = 0
            For i = 0 To dtTable.Rows.Count - 1
                Matched = 0
                ' Reset on every row because a failed lookup switches the recordset to Index2
                ' further down.
                rs.Index = Index1
                If Trim(Index1) > "" Then
                    ' Appending an empty string turns a DBNull cell into an empty string, so a
                    ' Null or blank first key value skips the Index1 lookup for this row.
                    If Trim(dtTable.Rows(i).Item(dx1.Fields(0).Name) & "") > "" Then
                        If dx3Count = 1 Then
                            rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name))
                        End If
                        If dx3Count = 2 Then
                            rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), dtTable.Rows(i).Item(dx1.Fields(1).Name))
                        End If
                        If dx3Count = 3 Then
                            rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), dtTable.Rows(i).Item(dx1.Fields(1).Name), dtTable.Rows(i).Item(dx1.Fields(2).Name))
                            ' When the full-key seek misses and exactly one of the two later parts
                            ' is blank, the seek is repeated with DBNull in place of that part.
                            ' For example, keys (A, "", X) that miss are retried as (A, Null, X),
                            ' while two blank parts get no retry.
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" > "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), DBNull.Value, dtTable.Rows(i).Item(dx1.Fields(2).Name))
                            End If
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" = "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), dtTable.Rows(i).Item(dx1.Fields(1).Name), DBNull.Value)
                            End If
                        End If

                        If dx3Count = 4 Then
                            rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), dtTable.Rows(i).Item(dx1.Fields(1).Name), dtTable.Rows(i).Item(dx1.Fields(2).Name), dtTable.Rows(i).Item(dx1.Fields(3).Name))
                            ' The six conditions below cover every mix of blank and filled parts
                            ' among fields 1 to 3 except all-filled and all-blank. They exclude
                            ' one another, so at most one retry runs, and it puts DBNull in place
                            ' of each blank part; for example, (A, B, "", "") that misses is
                            ' retried as (A, B, Null, Null).
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" > "" And dtTable.Rows(i).Item(dx1.Fields(3).Name) & "" = "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), dtTable.Rows(i).Item(dx1.Fields(1).Name), dtTable.Rows(i).Item(dx1.Fields(2).Name), DBNull.Value)
                            End If
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" = "" And dtTable.Rows(i).Item(dx1.Fields(3).Name) & "" > "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), dtTable.Rows(i).Item(dx1.Fields(1).Name), DBNull.Value, dtTable.Rows(i).Item(dx1.Fields(3).Name))
                            End If
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" > "" And dtTable.Rows(i).Item(dx1.Fields(3).Name) & "" > "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), DBNull.Value, dtTable.Rows(i).Item(dx1.Fields(2).Name), dtTable.Rows(i).Item(dx1.Fields(3).Name))
                            End If
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" = "" And dtTable.Rows(i).Item(dx1.Fields(3).Name) & "" = "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), dtTable.Rows(i).Item(dx1.Fields(1).Name), DBNull.Value, DBNull.Value)
                            End If
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" = "" And dtTable.Rows(i).Item(dx1.Fields(3).Name) & "" > "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), DBNull.Value, DBNull.Value, dtTable.Rows(i).Item(dx1.Fields(3).Name))
                            End If
                            If rs.NoMatch And dtTable.Rows(i).Item(dx1.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx1.Fields(2).Name) & "" > "" And dtTable.Rows(i).Item(dx1.Fields(3).Name) & "" = "" Then
                                rs.Seek("=", dtTable.Rows(i).Item(dx1.Fields(0).Name), DBNull.Value, dtTable.Rows(i).Item(dx1.Fields(2).Name), DBNull.Value)
                            End If
                        End If
                        ' The count check stops an index of five or more fields, for which no Seek
                        ' ran on this row, from taking a NoMatch result left over from an earlier
                        ' row.
                        If dx3Count <= 4 And Not rs.NoMatch Then Matched = -1
                    End If
                End If
                '
                'If Not found then try looking at the index2
                '
                If Matched = 0 Then
                    ' The second index is only tried when the first one missed or was skipped and
                    ' a second index was named, and its own first key value must also be
                    ' non-blank.
                    If Trim(Index2) > "" Then
                        If Trim(dtTable.Rows(i).Item(dx2.Fields(0).Name) & "") > "" Then
                            If Trim(Index2) > "" Then

                                ' Seek always searches on the current Index, so it is switched
                                ' before seeking, and it stays on Index2 until the next row resets
                                ' it.
                                rs.Index = Index2
                                If dx4Count = 1 Then
                                    rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name))
                                End If
                                If dx4Count = 2 Then
                                    rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), dtTable.Rows(i).Item(dx2.Fields(1).Name))
                                End If
                                If dx4Count = 3 Then
                                    rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), dtTable.Rows(i).Item(dx2.Fields(1).Name), dtTable.Rows(i).Item(dx2.Fields(2).Name))
                                    ' These are the same Null retries as for the first index,
                                    ' applied to the fallback index's key parts.
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" > "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), DBNull.Value, dtTable.Rows(i).Item(dx2.Fields(2).Name))
                                    End If
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" = "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), dtTable.Rows(i).Item(dx2.Fields(1).Name), DBNull.Value)
                                    End If
                                End If
                                If dx4Count = 4 Then
                                    rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), dtTable.Rows(i).Item(dx2.Fields(1).Name), dtTable.Rows(i).Item(dx2.Fields(2).Name), dtTable.Rows(i).Item(dx2.Fields(3).Name))
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" > "" And dtTable.Rows(i).Item(dx2.Fields(3).Name) & "" = "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), dtTable.Rows(i).Item(dx2.Fields(1).Name), dtTable.Rows(i).Item(dx2.Fields(2).Name), DBNull.Value)
                                    End If
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" = "" And dtTable.Rows(i).Item(dx2.Fields(3).Name) & "" > "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), dtTable.Rows(i).Item(dx2.Fields(1).Name), DBNull.Value, dtTable.Rows(i).Item(dx2.Fields(3).Name))
                                    End If
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" > "" And dtTable.Rows(i).Item(dx2.Fields(3).Name) & "" > "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), DBNull.Value, dtTable.Rows(i).Item(dx2.Fields(2).Name), dtTable.Rows(i).Item(dx2.Fields(3).Name))
                                    End If
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" > "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" = "" And dtTable.Rows(i).Item(dx2.Fields(3).Name) & "" = "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), dtTable.Rows(i).Item(dx2.Fields(1).Name), DBNull.Value, DBNull.Value)
                                    End If
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" = "" And dtTable.Rows(i).Item(dx2.Fields(3).Name) & "" > "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), DBNull.Value, DBNull.Value, dtTable.Rows(i).Item(dx2.Fields(3).Name))
                                    End If
                                    If rs.NoMatch And dtTable.Rows(i).Item(dx2.Fields(1).Name) & "" = "" And dtTable.Rows(i).Item(dx2.Fields(2).Name) & "" > "" And dtTable.Rows(i).Item(dx2.Fields(3).Name) & "" = "" Then
                                        rs.Seek("=", dtTable.Rows(i).Item(dx2.Fields(0).Name), DBNull.Value, dtTable.Rows(i).Item(dx2.Fields(2).Name), DBNull.Value)
                                    End If
                                End If

                                ' This is the same five-or-more-fields guard used for the first
                                ' index.
                                If dx4Count <= 4 And Not rs.NoMatch Then Matched = -1
                            End If
                        End If
                    End If
                End If

                ' On a hit the recordset sits on the found record, and every column of the row,
                ' key columns included, is overwritten with that record's field of the same name.
                ' A column with no matching field, or a value the column's type cannot take,
                ' raises an error that ends the whole run in the Catch below.
                If Matched = -1 Then
                    For q = 0 To dtTable.Columns.Count - 1
                        'get fieldnames from Excel-exported datatable
                        Dim Fieldname As String = dtTable.Columns(q).ColumnName
                        'go to the recordset and get the data by fieldName into the row
                        dtTable.Rows(i)(Fieldname) = rs.Fields(Fieldname).Value
                    Next
                End If

            Next
            ' The recordset is closed before its database, and both stay open if the loop throws,
            ' which the Catch block handles.
            rs.Close()
            db1.Close()

            ' Returns the same DataSet object that came in, now with matched rows filled, and
            ' DataSetName is left untouched on success.
            GetXDS = ds

        Catch ex As Exception
            ' Any failure, including a bad index name or a missing field, is logged with the class
            ' and method name. It is then flagged by setting DataSetName to "!" followed by at
            ' most the first 99 characters of the message.
            PBS.LogError(Me.GetType().Name + " : " + MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim s As String = ex.Message
            ds.DataSetName = "!" + Mid(s, 1, 99)
            ' The recordset is released before the database, as on the success path, and either
            ' object may still be Nothing if opening failed.
            closeRS(rs)
            closeDB(db1)
            ' The DataSet is returned instead of rethrowing, and any rows updated before the error
            ' keep their new values.
            Return ds
        End Try


    End Function
#End Region

End Class
