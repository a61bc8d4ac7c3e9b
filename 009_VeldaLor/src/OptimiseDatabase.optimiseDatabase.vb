' Rebuilds the indexes of two pairs of .mdb databases by sending a sequence of function requests,
' either to a local object or to a remote endpoint, and checking each reply. For the PBS pair it
' lists the tables in pbsold.mdb, copies each index of every listed known table into pbsnew.mdb
' one at a time, and sends the remaining tables in a single request for default indexes. It then
' copies the indexes of every non-excluded PBO table in the same way. Any reply starting with "!"
' ends the run, and progress is reported through OptimiseDBEvent.
Option Compare Text

Partial Public Class OptimiseDatabase

    Public Async Function optimiseDatabase() As Task(Of String)
        Dim optdb As String = "Success"

        Dim tablenameresult As String = ""

        Dim errors As New List(Of String) From {}
        'pbs

        Dim result As String = ""
        ' The folder holding the old and new copies; it is sent as lcn and also prefixes the
        ' fromdb and todb paths.
        Dim localCopyName As String = DBLocation & "\optimise"

        Try

            param = "f=gettablenames&lcn=" & localCopyName & "&db=pbsold.mdb"
            ' Each request uses this same branch, and both paths must return a string in which a
            ' leading "!" marks failure.
            If Me.localServer Then
                tablenameresult = NetObj.GetSTAFunction(param)
            Else
                tablenameresult = Await getAsyncDXData(param, _uploadURL)
            End If

            ' Mid of an empty reply gives "", so an empty reply is not treated as an error and
            ' Split then yields a single empty name.
            If Mid(tablenameresult, 1, 1) = "!" Then
                Throw New Exception(tablenameresult)
            End If

            Dim maintableslist() As String = tablenameresult.Split(",")
            Dim t1Length As Integer = maintableslist.Length
            Dim t1code As String = ""
            For t1 = 0 To t1Length - 1
                Dim t1tbl As String = LCase(maintableslist(t1))
                ' Skips names starting with MS, import or paste error tables and ~tmp tables. And
                ' evaluates every test, unlike AndAlso.
                If (UCase(Mid(t1tbl, 1, 2)) <> "MS" And InStr(LCase(t1tbl), "import errors") = 0 And InStr(LCase(t1tbl), "paste errors") = 0 And InStr(LCase(t1tbl), "~tmp") = 0) Then
                    t1code = "customer_product_supplier_prodgrph_custgrph_suppgrph_prodcsgn_prodalt_prodstat_csgnstat_csgngrph_prodalt_pbstrans_stktrans_coinv_soinv_invpmt_gltrn"
                    ' InStr matches substrings, so "customer" is found at position 1 and takes the
                    ' per-index path, while "orders" returns 0 and goes to the default-index list.
                    ' A fragment such as "stat" would also match, inside "prodstat".
                    If InStr(t1code, t1tbl, CompareMethod.Text) > 0 Then

                        RaiseEvent OptimiseDBEvent("Creating PBS Indexes: " & t1tbl)

                        param = "f=getindexnames&lcn=" & localCopyName & "&db=pbsold.mdb&tblName=" & t1tbl

                        If Me.localServer Then
                            tablenameresult = NetObj.GetSTAFunction(param)
                        Else
                            tablenameresult = Await getAsyncDXData(param, _uploadURL)
                        End If

                        If Mid(tablenameresult, 1, 1) = "!" Then
                            Throw New Exception(tablenameresult)
                        End If

                        Dim indexlist() As String = tablenameresult.Split(",")
                        Dim xlen As Integer = indexlist.Length
                        Dim x As Integer = 0
                        For x = 0 To xlen - 1
                            RaiseEvent OptimiseDBEvent("Creating PBS Indexes: " & t1tbl & " : " & indexlist(x))
                            ' _reIndexDB is sent as text through CStr, so True is sent as "True".
                            param = "f=createpbstableindex&fromdb=" & localCopyName & "\pbsold.mdb&todb=" & localCopyName & "\pbsnew.mdb&tblName=" & t1tbl & "&indexName=" & indexlist(x) & "&primaryuid=" & CStr(_reIndexDB)

                            If Me.localServer Then
                                result = NetObj.GetSTAFunction(param)
                            Else
                                result = Await getAsyncDXData(param, _uploadURL)
                            End If

                            If Mid(result, 1, 1) = "!" Then
                                Throw New Exception(result)
                            End If
                        Next

                    Else
                        ' Despite its name, this list holds tables missing from the known list
                        ' rather than failures.
                        errors.Add(t1tbl)
                    End If
                End If
            Next

            'Now Create default table Indexes
            RaiseEvent OptimiseDBEvent("Finalising PBS Indexes: ")
            ' For example, {"orders","notes"} becomes "orders~|notes". An empty list gives an
            ' empty tblName, and the request is still sent.
            Dim strtbls As String = String.Join("~|", errors.ToArray)

            param = "f=createpbstableindexes&fromdb=" & localCopyName & "\pbsold.mdb&todb=" & localCopyName & "\pbsnew.mdb&tblName=" & strtbls & "&primaryuid=" & CStr(_reIndexDB)

            If Me.localServer Then
                result = NetObj.GetSTAFunction(param)
            Else
                result = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If

            'pbo

            param = "f=gettablenames&lcn=" & localCopyName & "&db=pbonew.mdb"
            If Me.localServer Then
                tablenameresult = NetObj.GetSTAFunction(param)
            Else
                tablenameresult = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(tablenameresult, 1, 1) = "!" Then
                Throw New Exception(tablenameresult)
            End If

            ' PBO has no known-table list, and its names are not lowercased as PBS names are, so
            ' every table that passes the filter gets per-index copying.
            Dim pbotableslist() As String = tablenameresult.Split(",")
            Dim pboTablesLength As Integer = pbotableslist.Length
            For p1 = 0 To pboTablesLength - 1
                Dim p1tbl As String = pbotableslist(p1)
                If (UCase(Mid(p1tbl, 1, 2)) <> "MS" And InStr(LCase(p1tbl), "import errors") = 0 And InStr(LCase(p1tbl), "paste errors") = 0 And InStr(LCase(p1tbl), "~tmp") = 0) Then

                    RaiseEvent OptimiseDBEvent("Creating PBO Indexes: " & p1tbl)

                    ' Index names are read from pboold.mdb, although the table names came from
                    ' pbonew.mdb.
                    param = "f=getindexnames&lcn=" & localCopyName & "&db=pboold.mdb&tblName=" & p1tbl

                    If Me.localServer Then
                        tablenameresult = NetObj.GetSTAFunction(param)
                    Else
                        tablenameresult = Await getAsyncDXData(param, _uploadURL)
                    End If

                    If Mid(tablenameresult, 1, 1) = "!" Then
                        Throw New Exception(tablenameresult)
                    End If

                    Dim pbotblidxlist() As String = tablenameresult.Split(",")
                    Dim t1Idxtlen As Integer = pbotblidxlist.Length
                    Dim i1 As Integer = 0
                    For i1 = 0 To t1Idxtlen - 1
                        RaiseEvent OptimiseDBEvent("Creating PBO Indexes: " & p1tbl & " : " & pbotblidxlist(i1))
                        ' This uses the same single-index function as PBS, with the PBO old and
                        ' new files.
                        param = "f=createpbstableindex&fromdb=" & localCopyName & "\pboold.mdb&todb=" & localCopyName & "\pbonew.mdb&tblName=" & p1tbl & "&indexName=" & pbotblidxlist(i1) & "&primaryuid=" & CStr(_reIndexDB)

                        If Me.localServer Then
                            result = NetObj.GetSTAFunction(param)
                        Else
                            result = Await getAsyncDXData(param, _uploadURL)
                        End If

                        If Mid(result, 1, 1) = "!" Then
                            Throw New Exception(result)
                        End If
                    Next
                End If
            Next


            optdb = "Success"

        Catch ex As Exception
            ' Every exception, including a thrown "!" reply, becomes "!" plus its message, so a
            ' reply of "!x" is returned as "!!x".
            optdb = "!" & ex.Message
        End Try

        ' Callers must test for a leading "!", because no exception escapes this function.
        Return optdb

    End Function

End Class
