' Closes the shared recordsets and databases that UpdateGL keeps open, closing CustSet, SuppSet,
' CsgnSet and Pbodb only when Trading is set. Any failure is logged and stored in errorMessage,
' and the function returns False.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports GemBox.Spreadsheet
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGL

    'Recordsets

    Private Function closeRecordSets(Trading As Boolean) As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            GLInfoSet.Close()
            GLTrnSet.Close()
            GLSet.Close()
            GLGrphSet.Close()
            GLTypeSet.Close()
            GLCTRLInfoSet.Close()
            ' Trading should match how the sets were opened.
            If Trading Then
                CustSet.Close()
                SuppSet.Close()
                CsgnSet.Close()
                Pbodb.Close()
            End If
            Pbsdb.Close()
            ' If any Close throws, later objects stay open and this flag stays True.
            recordsetsOpened = False
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
