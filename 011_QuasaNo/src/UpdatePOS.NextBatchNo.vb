' Reads and updates batch counters, tax rates, stock quantities and bin-location records held in
' DAO recordsets for the UpdatePOS class. NextBatchNo and updateLcnDAO change records through
' EditRec, AddNewRec and UpdateRec. Those helpers retry a failing operation with a pause of about
' a second between attempts, and they report failure through PBS.errorMessage instead of throwing.
' The stock lookup seeks on shared recordsets (Prodset, CsgnSet, CsgnAreaSet) without setting
' Index here, so their indexes must already be set. Recordsets opened here are closed through
' closeRS, while shared ones stay open.
Imports System.Runtime.InteropServices.Marshal
Imports System.Threading
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports System.Math

Partial Friend Class UpdatePOS
    Delegate Sub StatusChangedEventHandler(ByVal value As String)

    '----------------------------- Load record batch number ------------------------------------------
    Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        ' Returns the next batch number. The counter comes from the consignment area when CsgnIE
        ' is set and CsgnInvoiceNumbers is on, otherwise from Infoset's Recbatchno. For example, a
        ' stored value of 41 gives 42. The shared recBatchNo field is also left holding the
        ' result.
        recBatchNo = 0                                                           'Assume first
        Dim CsgnArea As DAO.Recordset
        ' CsgnIE > "" is true for any non-empty string, so a blank area always falls through to
        ' the Infoset counter.
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then              'Consignment Controlled
            CsgnArea = pbsdb.OpenRecordset("CsgnArea")                        'Load A/C number from Area
            Try
            CsgnArea.Index = "Area"
            ' If the area is not found, the method returns 0 and no counter is changed.
            CsgnArea.Seek("=", CsgnIE)
            If Not CsgnArea.NoMatch Then
                ' Prefixing "" makes a Null field read as 0, so an empty counter yields 1.
                recBatchNo = Val("" & CsgnArea.Fields("Batchno").Value) + 1      'Our Invoice Numbers
                ' UpdateCounter is an Integer compared with True, which converts to -1. Only -1
                ' writes the counter back and reserves the number; any other value just previews
                ' it.
                If UpdateCounter = True Then
                    If EditRec(CsgnArea) = False Then
                        Throw New System.Exception("Error EditRec Csgnarea - " & PBS.errorMessage)
                    End If
                    CsgnArea.Fields("Batchno").Value = recBatchNo           'Take invoice/credit note
                    If UpdateRec(CsgnArea) = False Then
                        Throw New System.Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                    End If
                End If
            Else : recBatchNo = 0
            End If
            Finally
                ' The recordset is closed even when an exception is thrown, and the exception then
                ' propagates to the caller.
                closeRS(CsgnArea)
            End Try
        Else
            recBatchNo = Val("" & Infoset.Fields("Recbatchno").Value) + 1                        'Else our invoice numbers
            If UpdateCounter = True Then
                If EditRec(Infoset) = False Then
                    Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                End If
                Infoset.Fields("Recbatchno").Value = recBatchNo             'Take invoice/credit note
                If UpdateRec(Infoset) = False Then
                    Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
                End If
            End If
        End If
        Return CLng(recBatchNo)
    End Function
    ''' <summary>
    ''' Maps a tax code "A" to "H" onto the matching TaxRate field of Pbsinfoset. Any other code,
    ''' including empty, gives "0". The Single is returned as text, so a rate of 12.5 comes back as
    ''' "12.5".
    ''' </summary>
    Function Taxpc(ByVal Cde As String) As String
        Dim Rate As Single = 0
        If Cde = "A" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateH").Value)
        Return CStr(Rate)
    End Function
    ''' <summary>
    ''' For non-consignment stock, returns Prodset's InStkQty for the part. For consignment stock,
    ''' it either sums across areas or reads one area. A part that is not found gives 0.
    ''' </summary>
    Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        getInStkQtyDAO = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Prodset.NoMatch = False Then getInStkQtyDAO = Val("" & Prodset("InStkQty").Value)
        Else
            If UCase(Area) = "ALL" Then           'Total for all areas
                ' Seeking >= with the part and a Null area positions on the first record of that
                ' part, whatever its area.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    ' The loop stops at the first record of a different part. If the seek landed
                    ' on another part, nothing is added.
                    Do While Trim$("" & CsgnSet.Fields("Part").Value) = Trim$(CGPart)     'Not Let start match
                        ' Areas containing "#" are skipped, as are areas missing from CsgnAreaSet
                        ' or flagged Exclude. For example, North 5, South#1 3 and an excluded area
                        ' with 2 give a total of 5.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not CsgnAreaSet.NoMatch Then
                                If CsgnAreaSet.Fields("Exclude").Value = False Then
                                    getInStkQtyDAO = getInStkQtyDAO + Val("" & CsgnSet.Fields("InStkQty").Value)
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        ' Checking EOF right after MoveNext stops the next pass from reading past
                        ' the last record.
                        If CsgnSet.EOF = True Then Exit Do
                    Loop
                End If
            ElseIf Area > "" Then
                ' A blank area other than "ALL" skips this and returns 0.
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then getInStkQtyDAO = Val("" & CsgnSet.Fields("InStkQty").Value)
            End If
        End If
    End Function
    ''' <summary>
    ''' Adds qty, which may be negative, to the stock of one part, area and location, creating the
    ''' record if it is missing. A blank location returns True without touching the table. Errors
    ''' are logged and return False.
    ''' </summary>
    Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Dim LcnSet As DAO.Recordset = Nothing
        Try
            If Trim(lcn) = "" Then Return (True)
            LcnSet = pbsdb.OpenRecordset("ProdLcn")
            LcnSet.Index = "Part"
            LcnSet.Seek("=", Part, Area, lcn)
            ' With a blank area, a record stored with a Null area also counts as a match.
            If LcnSet.NoMatch And Area = "" Then                            'Try part, DBNull 
                LcnSet.Seek("=", Part, DBNull.Value, lcn)
            End If
            If Not LcnSet.NoMatch Then
                If EditRec(LcnSet) = False Then
                    Throw New System.Exception("Error EditRec ProdLcn - " & PBS.errorMessage)
                End If
            Else
                If AddNewRec(LcnSet) = False Then                           'Create a new record if not found
                    Throw New System.Exception("Error AddNewRec ProdLcn - " & PBS.errorMessage)
                End If
                LcnSet.Fields("Part").Value = Part
                LcnSet.Fields("CsgnArea").Value = Area
                LcnSet.Fields("Location").Value = lcn
            End If
            ' A new record has a Null InStkQty, which reads as 0, so its stock starts at qty.
            LcnSet.Fields("InStkQty").Value = Val("" & LcnSet.Fields("InStkQty").Value) + qty
            ' LastUpdated is written as text in day, month-name, year form.
            LcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")

            If UpdateRec(LcnSet) = False Then
                Throw New System.Exception("Error UpdateRec ProdLcn - " & PBS.errorMessage)
            End If
            LcnSet.Close()
            Return True
        Catch ex As Exception
            closeRS(LcnSet)
            ' The failure message is left in PBS.errorMessage for the caller instead of being
            ' rethrown.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same lookup and result as Taxpc.
    ''' </summary>
    Function TaxpcDAO(ByVal Cde As String) As String
        Dim Rate As Single = 0
        If Cde = "A" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then Rate = Val("" & Pbsinfoset.Fields("TaxRateH").Value)
        Return CStr(Rate)
    End Function
    '---------------------------- DAO Record Locks - turn off error handler to stop loops --------------------------
    Private Function UpdateRec(ByRef tbl As DAO.Recordset)
        Dim Loopctr As Integer, err As System.Exception
        Loopctr = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)     'Can cause deadlock?
                Return True
            Catch ex As System.Exception
                err = ex
                If Loopctr > 3 Then
                    PBS.errorMessage = err.Message
                    Return False
                End If
                Delay()
                ' DBEngine.Idle gives the DAO engine time to finish pending work and release locks
                ' before the retry.
                DBEngine.Idle()
            End Try
            Loopctr += 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, applied to AddNew.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As DAO.Recordset)
        Dim Loopctr As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As System.Exception
                If Loopctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            Loopctr += 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt retry, applied to Edit. A record must be in edit or add mode before its
    ''' fields are assigned and UpdateRec is called.
    ''' </summary>
    Private Function EditRec(ByRef tbl As DAO.Recordset)
        Dim Loopctr As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As System.Exception
                If Loopctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            Loopctr += 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt retry, applied to Delete.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As DAO.Recordset)
        Dim Loopctr As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As System.Exception
                If Loopctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            Loopctr += 1
        Loop
    End Function

    Private Sub Delay()
        Dim Start As Integer
        ' wait(1) sleeps about 1.1 seconds with Thread.Sleep, so this thread pauses without a
        ' UI-based wait.
        wait(1)                                     'Replacement for hangon, as we are not on main thread
        Start = Now.TimeOfDay.TotalSeconds
        Do Until Start <> Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    Private Sub wait(ByVal seconds As Integer)
        ' The range is inclusive, so wait(1) runs 11 sleeps of 100 ms each.
        For intCounter As Integer = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Any error from Close is swallowed, and True is always returned. That lets the Finally and
    ''' Catch blocks call it on a recordset that is already closed or Nothing.
    ''' </summary>
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
            Return True
        End Try
        Return True
    End Function
    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
            Return True
        End Try
        Return True
    End Function
    Private Sub Qtrn(ByRef tbl As DAO.Recordset, ByVal fld As String, ByVal Tvalue As String)
        ' Type 10 is DAO's text field type. Text values are cut to the field size and trimmed, and
        ' blank text is stored as Null. Other types get the raw string for DAO to convert.
        If tbl.Fields(fld).Type = 10 Then           'String
            If Trim(Tvalue) > "" Then
                ' Left runs before Trim. With a size of 5, "  ABCDEFG" becomes "  ABC" and then
                ' "ABC".
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else : tbl.Fields(fld).Value = System.DBNull.Value
            End If
        Else : tbl.Fields(fld).Value = Tvalue
        End If
    End Sub
    Private Sub Qrec(ByVal tbl As DAO.Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        ' A Null field reads as 0, so adding 3 to an empty field stores 3.
        tbl.Fields(fld).Value = Val("" & tbl.Fields(fld).Value) + qty
    End Sub

End Class
