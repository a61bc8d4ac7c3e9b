' Opens the PBS.Mdb database and a fixed set of its tables into shared class fields, with key
' indexes set for lookups and the GL date read out. When Trading is True, it also opens PBO.Mdb
' and the customer, supplier and area tables. closeRecordSets then releases them and should get
' the same Trading value. Both log failures, keep the message and return False.
Option Explicit On

Partial Friend Class UpdateGL

    ''' <summary>
    ''' Holds the message of the last exception from either method; it is never cleared on success.
    ''' </summary>
    Private errorMessage As Object

    Private Function OpenRecordsets(ByVal GLLocation As String, ByVal Trading As Boolean) As Boolean
        Try

            Pbsdb = DBEngine.OpenDatabase(GLLocation + "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            Infoset = Pbsdb.OpenRecordset("Info")
            ' MoveFirst positions on the first record for later field reads; on an empty table it
            ' raises an error, so the open fails through the Catch.
            Infoset.MoveFirst()
            Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
            Pbsinfoset.MoveFirst()
            Businfoset = Pbsdb.OpenRecordset("BusInfo")
            Businfoset.MoveFirst()
            GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
            ' GLInfo is opened twice, giving two independent cursors over the same table.
            GLCTRLInfoSet = Pbsdb.OpenRecordset("GLInfo")
            GLSet = Pbsdb.OpenRecordset("Gledger")
            ' Setting Index on these table recordsets picks the key that later Seek calls use.
            GLSet.Index = "GLCode"
            GLTrnSet = Pbsdb.OpenRecordset("GlTrn")
            GLTrnSet.Index = "IDGlCode"
            GLGrphSet = Pbsdb.OpenRecordset("GlGrph")
            GLGrphSet.Index = "GLCode"
            GLTypeSet = Pbsdb.OpenRecordset("GLType")
            GLTypeSet.Index = "GLType"

            ' Reads GLDate from the record GLInfoSet sits on right after opening; CDate throws on
            ' a null or non-date value.
            PBSDateDT = CDate(GLInfoSet.Fields("GLDate").Value)

            If Trading = True Then
                Pbodb = DBEngine.OpenDatabase(GLLocation + "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
                CustSet = Pbsdb.OpenRecordset("Customer")
                CustSet.Index = "CustCode"
                SuppSet = Pbsdb.OpenRecordset("Supplier")
                SuppSet.Index = "SuppCode"
                CsgnSet = Pbsdb.OpenRecordset("CsgnArea")
                CsgnSet.Index = "Area"
                Activated999 = CBool(Businfoset.Fields("Activated999").Value)
            End If

            ' Set only after every open succeeded; a failure partway leaves earlier recordsets
            ' open and this flag unchanged.
            recordsetsOpened = True
            Return True

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False

        End Try

    End Function

    Private Function closeRecordSets(ByVal Trading As Boolean) As Boolean
        Try

            ' Recordsets are closed before their database, with Pbsdb closed last.
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            GLInfoSet.Close()
            GLTrnSet.Close()
            GLSet.Close()
            GLGrphSet.Close()
            GLTypeSet.Close()
            GLCTRLInfoSet.Close()

            ' The trading sets are closed only for the same flag that opened them; an exception
            ' here skips Pbsdb.Close.
            If Trading = True Then
                CustSet.Close()
                SuppSet.Close()
                CsgnSet.Close()
                Pbodb.Close()
            End If

            Pbsdb.Close()
            ' Cleared only when every close above succeeded.
            recordsetsOpened = False
            Return True

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False

        End Try
    End Function

End Class
