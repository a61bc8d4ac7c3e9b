' Opens the PBS and PBO Access databases that sit in one folder and share one password, opens the
' table recordsets that the rest of the class reads, and closes them again. The Activated999 flag
' in BusInfo decides which database holds the PbsTrans and Stktrans recordsets, and trn999DB names
' that file. OpenRecordsets must run before any code that uses these recordsets or calls
' CloseRecordsets. InfoUpdateSQL also needs recBatchNo to build trnID.
Partial Class UpdateSupplierCsgn

    Private Sub OpenRecordsets()

        ' Both databases open as not exclusive and not read-only, with the same password from
        ' PBS.dbPwd.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")

        ' The flag does two jobs: it names the journal file in trn999DB, and below it picks which
        ' database supplies PbsSet and GIStkSet.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = True Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If

        If Activated999 = False Then
            'these ones are always from the main file or if the journal is not activated
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            GIStkSet = Pbodb.OpenRecordset("Stktrans")
        End If

        'these ones are always in the main file
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")

        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")

        ' PboSet and StkOrderSet always come from PBO. When Activated999 is True they open the
        ' same two tables as PbsSet and GIStkSet, through separate recordsets.
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        KitInvSet = Pbsdb.OpenRecordset("Kit")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        suppcsgnset = Pbsdb.OpenRecordset("SuppCsgn")

        ' Each Index sets the key that Seek uses on a table-type recordset. It can only be set
        ' once that recordset is open, so these lines follow the OpenRecordset calls.
        suppcsgnset.Index = "PartSuppCode"
        csgnareaset.Index = "Area"
        StkOrderSet.Index = "UID"
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        GIStkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        SGrphset.Index = "SuppCode"

        Altset.Index = "ProdSupp"
        KitInvSet.Index = "KitCode"
        InvPmtSet.Index = "Reference"

        ' These three are read by position rather than by Seek, so they get no index and are just
        ' moved to their first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        'gl system recordsets
        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        GLSet.Index = "GLCode"
        GLTrnset = Pbsdb.OpenRecordset("GlTrn")
        GLTrnset.Index = "ID"
        GLGrphset = Pbsdb.OpenRecordset("GlGrph")
        GLGrphset.Index = "GLCode"
        GLTypeSet = Pbsdb.OpenRecordset("GLType")
        GLTypeSet.Index = "GLType"


    End Sub
    ''' <summary>
    ''' Recordsets are closed before the databases that own them. If any Close fails, the remaining
    ''' recordsets are skipped, both databases are still closed, the error is logged and False is returned.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try

            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()

            PbsSet.Close()
            GIStkSet.Close()

            PGrphSet.Close()
            CsgnGrphSet.Close()
            SGrphset.Close()

            Altset.Close()
            CsgnSet.Close()
            InvPmtSet.Close()
            SOInvSet.Close()

            PboSet.Close()
            StkOrderSet.Close()
            KitInvSet.Close()

            csgnareaset.Close()
            suppcsgnset.Close()


            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()

            Pbsdb.Close()
            Pbodb.Close()

            Return True

        Catch ex As Exception

            ' The class and method name go in as the log source, and the message is also kept in
            ' PBS.errorMessage so callers can read it after getting False.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            ' Closing a database also closes any of its recordsets that are still open.
            Try
                Pbsdb.Close()
            Catch
            End Try
            Try
                Pbodb.Close()
            Catch
            End Try
            Return False

        End Try

    End Function
    Private Function InfoUpdateDAO() As Boolean

        Try

            ' When DelDocket is 2, no new batch number is taken and recBatchNo keeps whatever
            ' value it already had.
            If DelDocket = 2 Then
                Return True
            End If

            ' Unlike InfoUpdateSQL, this version sets only recBatchNo and leaves trnID unchanged.
            recBatchNo = NextBatchNoDAO(-1)

            Return True

        Catch ex As Exception

            PBS.errorMessage = ex.Message
            Return False

        End Try

    End Function
    Private Function InfoUpdateSQL() As Boolean

        Try

            ' With DelDocket 2 the SQL path still falls through and builds trnID from the existing
            ' recBatchNo.
            If DelDocket = 2 Then
            Else
                recBatchNo = NextBatchNoSQL(-1)
            End If

            ' Str puts a leading space before positive numbers, and Trim removes it. For example,
            ' recBatchNo 42 gives " 42", then "42", so trnID becomes "SC42".
            trnID = "SC" & Trim(Str(recBatchNo))

            Return True

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message

            Return False

        End Try

    End Function
    ''' <summary>
    ''' The only step is returning True; the Catch follows the same pattern as the other update
    ''' methods.
    ''' </summary>
    Public Function SuppUpdateDAO() As Boolean


        Try

            Return True

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Like SuppUpdateDAO, this returns True without doing any other work.
    ''' </summary>
    Public Function SuppUpdateSQL() As Boolean

        Try

            Return True

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message

            Return False

        End Try

    End Function

End Class
