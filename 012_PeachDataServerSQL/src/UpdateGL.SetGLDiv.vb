' Resolves general ledger account codes against the division in GLDivision and adds posted amounts
' to per-month graph totals. SetGLDiv and genDivision seek the account recordset GLSet and return
' a division-specific code only when that account exists. PostGraph uses GLSet, the account-type
' recordset GLTypeSet and the graph recordset GLGrphSet, and reports failure through errorMessage
' and a False result.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.Odbc
Imports Microsoft.Reporting.WebForms
Imports Microsoft.VisualBasic
Partial Friend Class UpdateGL

    Public Function SetGLDiv(ByVal GCode) As String
        Dim GLTemp As String = GCode
        ' Codes of three characters or fewer never receive a division.
        If Len(GLDivision) > 0 And Len(GCode) > 3 Then
            Dim GLCodeTemp As String = GCode
            ' Overwrites the code's last characters with the division: code 4000 with division 01
            ' writes from position 4-2+1=3, giving 4001.
            Mid(GLCodeTemp, Len(GCode) - Len(GLDivision) + 1, Len(GLDivision)) = GLDivision
            GCode = GLCodeTemp
            GLSet.Seek("=", GCode)
            ' Falls back to the unchanged code when the divisional account is not on file.
            If GLSet.NoMatch Then
                GCode = GLTemp
            End If
        End If
        Return GCode
    End Function

    Public Function genDivision(ByVal Glcode As String, ByVal DivCode As String) As String
        ' Any non-empty division is tried as a suffix; an empty one returns the base code.
        If DivCode > "" Then
            GLSet.Seek("=", Glcode & DivCode)
            If Not GLSet.NoMatch Then
                Return (Glcode & DivCode)
            End If
        End If
        Return Glcode
    End Function
    Public Function PostGraph(ByVal GLCode As String, ByVal Dte As Date, ByVal GType As String, ByVal Amount As Double, ByVal debit As Integer) As Boolean
        Try
            Dim Fact As Integer
            ' Zero amounts succeed without touching any record.
            If Amount = 0.0 Then Return True
            GLSet.Seek("=", GLCode)
            Dim Ry As Integer = Year(Dte)
            Dim Mth As Integer = Month(Dte)
            If Ry < 1980 Or Mth < 1 Or Mth > 12 Then Throw New Exception("Incorrect Date")
            ' One graph row is kept per account, month and year; a missing row is created with its
            ' key fields set.
            GLGrphSet.Seek("=", GLCode, Mth, Ry)
            If Not GLGrphSet.NoMatch Then
                EditRec(GLGrphSet)
            Else
                AddNewRec(GLGrphSet)
                GLGrphSet.Fields.Item("GLCode").Value = GLCode
                GLGrphSet.Fields.Item("Year").Value = Ry
                GLGrphSet.Fields.Item("Month").Value = Mth
            End If
            ' -1 is the VB value of True, so debits count positive and anything else negative.
            If debit = -1 Then
                Fact = 1
            Else
                Fact = -1
            End If
            GLTypeSet.Seek("=", GLSet.Fields.Item("Type").Value & "")
            If GLTypeSet.NoMatch Or Trim(GLSet.Fields.Item("Type").Value & "") = "" Then
                Throw New Exception("Incorrect General Ledger Type ... not updated.")
            End If
            ' The GType column accumulates the unsigned amount; Val turns a null field into 0.
            GLGrphSet.Fields.Item(GType).Value = Val(GLGrphSet.Fields.Item(GType).Value & "") + Amount
            ' Debit-natured types add the signed amount and others subtract it: a 100 credit gives
            ' Fact -1, so Nett falls by 100 on a debit type and rises by 100 otherwise.
            If GLTypeSet.Fields.Item("Debit").Value = True Then
                GLGrphSet.Fields.Item("Nett").Value = Val(GLGrphSet.Fields.Item("Nett").Value & "") + Amount * Fact
                GLGrphSet.Fields.Item("Balance").Value = Val(GLGrphSet.Fields.Item("Balance").Value & "") + Amount * Fact
            Else
                GLGrphSet.Fields.Item("Nett").Value = Val(GLGrphSet.Fields.Item("Nett").Value & "") - Amount * Fact
                GLGrphSet.Fields.Item("Balance").Value = Val(GLGrphSet.Fields.Item("Balance").Value & "") - Amount * Fact
            End If
            UpdateRec(GLGrphSet)
        Catch ex As Exception
            ' On any failure UpdateRec is skipped, the message is logged and kept in errorMessage,
            ' and False is returned.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
