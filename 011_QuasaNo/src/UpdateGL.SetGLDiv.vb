' Maps general ledger codes to divisional variants and posts amounts into a monthly graph table.
' SetGLDiv and genDivision both probe the shared GLSet index and fall back to the plain code when
' the divisional code is absent. PostGraph positions GLSet on the account and finds or creates the
' GLGrphSet row for its code, month and year. It then uses the account's type row in GLTypeSet to
' decide the sign of Nett and Balance. Failures are logged, kept in errorMessage and reported as
' False.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop.Access

Partial Friend Class UpdateGL


    Public Function SetGLDiv(ByVal GCode As Object) As String
        ' possibly alter gl code based on divisional cost centers
        Dim CCode As String
        Dim GCode2 As String
        CCode = CStr(GCode)
        If Len(GLDivision) > 0 And Len(GCode) > 3 Then
            GCode2 = CStr(GCode)
            ' Overwrites the trailing characters with the division and keeps the length, so code
            ' 4000AA with division BB becomes 4000BB.
            Mid$(GCode2, Len(GCode) - Len(GLDivision) + 1, Len(GLDivision)) = GLDivision
            GCode = GCode2
            GLSet.Seek("=", GCode)
            If GLSet.NoMatch Then
                ' Falls back to the unaltered code when the divisional account does not exist.
                GCode = CCode
            End If
        End If
        SetGLDiv = CStr(GCode)
    End Function


    Public Function genDivision(ByVal Glcode As String, ByVal DivCode As String) As String
        ' Unlike SetGLDiv this appends, so 4000 with division 12 tries 400012, and uses it only if
        ' that account exists in GLSet.
        If DivCode > "" Then
            GLSet.Seek("=", Glcode & DivCode)
            If Not GLSet.NoMatch Then
                genDivision = Glcode & DivCode
                Exit Function
            End If
        End If
        genDivision = Glcode
    End Function

    Public Function PostGraph(ByVal GLCode As String, ByVal Dte As Date, ByVal GType As String, ByVal Amount As Double, ByVal debit As Integer) As Boolean
        Dim Month1 As Integer
        Dim Inverter As Integer
        Dim RunYear As Integer
        Try
            ' A zero amount counts as success without touching any record.
            If Amount = 0 Then Return True
            ' Positions GLSet on the account so its Type field can be read further down.
            GLSet.Seek("=", GLCode)
            RunYear = Year(Dte)
            Month1 = Month(Dte)
            If RunYear < 1980 Or Month1 < 1 Or Month1 > 12 Then Throw New Exception("Incorrect Date")
            GLGrphSet.Seek("=", GLCode, Month1, RunYear)
            If Not GLGrphSet.NoMatch Then
                ' Find year entry in graph table
                If EditRec(GLGrphSet) = False Then Throw New Exception(CStr(errorMessage))
            Else
                ' No row exists yet for this code, month and year, so a new one is created with
                ' its key fields set.
                If AddNewRec(GLGrphSet) = False Then Throw New Exception(CStr(errorMessage))
                GLGrphSet.Fields("GLCode").Value = GLCode
                GLGrphSet.Fields("Year").Value = RunYear
                GLGrphSet.Fields("Month").Value = Month1
            End If

            ' A value of -1, the VB True value, marks a debit entry; any other value is treated as
            ' a credit.
            If debit = -1 Then Inverter = 1 Else Inverter = -1

            GLTypeSet.Seek("=", GLSet.Fields("Type").Value & "")

            If GLTypeSet.NoMatch Or Trim(GLSet.Fields("Type").Value & "") = "" Then

                Throw New Exception("Incorrect General Ledger Type ... not updated.")
            End If

            ' Monthly Total Cost This Year

            GLGrphSet.Fields(GType).Value = Val(GLGrphSet.Fields(GType).Value & "") + Amount

            ' Debit-type accounts grow with debits and others shrink, so a credit of 100 on a
            ' debit-type account gives Inverter -1 and lowers Nett and Balance by 100.
            If GLTypeSet.Fields("Debit").Value = True Then
                GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") + Amount * Inverter
                GLGrphSet.Fields("Balance").Value = Val(GLGrphSet.Fields("Balance").Value & "") + Amount * Inverter
            Else
                GLGrphSet.Fields("Nett").Value = Val(GLGrphSet.Fields("Nett").Value & "") - Amount * Inverter
                GLGrphSet.Fields("Balance").Value = Val(GLGrphSet.Fields("Balance").Value & "") - Amount * Inverter
            End If
            If UpdateRec(GLGrphSet) = False Then Throw New Exception(CStr(errorMessage))
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' The message goes into errorMessage, the same field whose text is thrown above when
            ' EditRec, AddNewRec or UpdateRec fails.
            errorMessage = ex.Message
            Return False
        End Try
    End Function


End Class
