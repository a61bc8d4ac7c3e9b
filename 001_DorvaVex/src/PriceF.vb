' Flags the current preferred supplier's products (SuppCode) to use the F retail price and stamps
' their price-update date. It does this with two SQL updates sent through NetObj.UpdateSQL to the
' database at Share.DbLocation. Both statements share the same filters: a positive Price6,
' optionally Price6 above Price1, and optional location and group codes. The date stamp runs only
' if the first update's result does not start with "!". The load handler labels a checkbox with
' the supplier code.
Imports System.Data.OleDb
Imports PeachOnlineServer.PBS
Public Class PriceF

    Dim peachdb As String = Share.DbLocation

    Private Sub btnUpdatePriceFTick_Click(sender As Object, e As EventArgs) Handles btnUpdatePriceFTick.Click
        Try
            Me.Cursor = Cursors.WaitCursor

            Dim strNetSQL As String = ""
            ' With both filters blank, every product of the supplier with a positive Price6 is
            ' flagged, so the user must confirm first.
            If Trim(txtGrpCode.Text & "") = "" And Trim(txtLocation.Text & "") = "" Then
                If MsgBox("No Filter detected, Update all Products.....?", MsgBoxStyle.YesNo) = vbNo Then
                    Exit Try
                End If
            End If

            ' Doubling single quotes keeps a code such as O'Neil inside the SQL literal.
            strNetSQL = "Update product set PriceFRetail = True where Price6 > 0 and PrefSupp = '" & Replace(SuppCode, "'", "''") & "' "
            If chkFHigherA.Checked = True Then
                strNetSQL = strNetSQL & " and Price6 > Price1"
            End If
            If Trim(txtLocation.Text & "") > "" Then
                strNetSQL = strNetSQL & " and location = '" & Replace(Trim(txtLocation.Text & ""), "'", "''") & "'"
            End If
            If Trim(txtGrpCode.Text & "") > "" Then
                strNetSQL = strNetSQL & " and GrpCode = '" & Replace(Trim(txtGrpCode.Text & ""), "'", "''") & "'"
            End If
            Dim Result As String = ""
            ' Call Module updatesql from netobj
            Result = NetObj.UpdateSQL(strNetSQL, peachdb, "pbs.mdb", "", False, "")
            ' A failure comes back as text starting with "!". Stopping here keeps the date stamp
            ' from running after a failed flag update.
            If Mid(Result, 1, 1) = "!" Then
                MsgBox("Update Failed: " & Result, MsgBoxStyle.Exclamation)
                Exit Try
            End If

            strNetSQL = ""
            ' The date is written as text in the current culture's short date format.
            strNetSQL = "Update product set PriceUpdated = '" & Today.ToShortDateString & "'"
            ' Rows flagged by an earlier run also match, because the test is on PriceFRetail
            ' rather than on this run's changes.
            strNetSQL = strNetSQL & " where PriceFRetail = True and Price1 <> Price6 and PrefSupp = '" & Replace(SuppCode, "'", "''") & "' "
            If chkFHigherA.Checked = True Then
                strNetSQL = strNetSQL & " and Price6 > Price1"
            End If
            If Trim(txtLocation.Text & "") > "" Then
                strNetSQL = strNetSQL & " and location = '" & Replace(Trim(txtLocation.Text & ""), "'", "''") & "'"
            End If
            If Trim(txtGrpCode.Text & "") > "" Then
                strNetSQL = strNetSQL & " and GrpCode = '" & Replace(Trim(txtGrpCode.Text & ""), "'", "''") & "'"
            End If
            Result = ""
            ' Call Module updatesql from netobj
            Result = NetObj.UpdateSQL(strNetSQL, peachdb, "pbs.mdb", "", False, "")
            If Mid(Result, 1, 1) = "!" Then
                MsgBox("Update Failed: " & Result, MsgBoxStyle.Exclamation)
                Exit Try
            End If
            MsgBox("Completed...", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Update Failed: " & ex.Message)
        End Try
        ' Execution reaches this line after Exit Try and after the Catch, so the wait cursor is
        ' reset on every path.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub PriceF_Load(sender As Object, e As EventArgs) Handles Me.Load
        chkOnlyAB.Text = "Only where PrefSupp is " & SuppCode
    End Sub

End Class
