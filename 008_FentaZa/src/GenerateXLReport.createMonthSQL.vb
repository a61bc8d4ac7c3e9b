' Rebuilds a report query from an existing SQL string and a table of report columns. The original
' query is cut into its FROM, WHERE, GROUP BY and ORDER BY tails by keyword position, and the
' tails are peeled off one another. A new select list is then built from the column rows. Option
' Compare Text makes the `> ""` tests text comparisons.
Option Compare Text

Imports System.Data.SqlClient
Imports PeachOnlineServer.DataCode
Imports System.Text.RegularExpressions
Imports GemBox.Spreadsheet
Imports PSXReports.PXSReport
Imports PeachOnlineServer.DevExpress.Spreadsheet


Partial Public Class GenerateXLReport

    Public Function createMonthSQL(ByVal orgSQL As String, ByVal dtRpt As DataTable) As String
        Dim wFromSQL As String = ""
        Dim myCW As DataRow
        Dim wSelectSQL As String
        Dim wWhereSQL As String = ""
        Dim wOrderbySQL As String = ""
        Dim wGroupBySQL As String = ""
        wOrderbySQL = ""
        wGroupBySQL = ""
        ' Each Mid starts at the keyword's leading space and runs to the end, so every part still
        ' holds all later clauses. For example, "SELECT a FROM t WHERE x=1 ORDER BY a" gives FROM
        ' part " FROM t WHERE x=1 ORDER BY a".
        If InStr(LCase(orgSQL), " from ") > 0 Then
            wFromSQL = Mid(orgSQL, InStr(LCase(orgSQL), " from "), orgSQL.Length)
        End If

        If InStr(LCase(orgSQL), " where ") > 0 Then wWhereSQL = Mid(orgSQL, InStr(LCase(orgSQL), " where "), orgSQL.Length)
        If InStr(LCase(wFromSQL), " group by ") > 0 Then
            wGroupBySQL = Mid(wFromSQL, InStr(LCase(wFromSQL), " group by "), wFromSQL.Length)
        End If
        If InStr(LCase(wFromSQL), " order by ") > 0 Then
            wOrderbySQL = Mid(wFromSQL, InStr(LCase(wFromSQL), " order by "), wFromSQL.Length)
        End If

        ' The order of removal matters: ORDER BY comes out of GROUP BY before GROUP BY comes out
        ' of WHERE. The example ends with WHERE " WHERE x=1" and FROM " FROM t".
        If wOrderbySQL > "" Then wGroupBySQL = wGroupBySQL.Replace(wOrderbySQL, "")
        If wOrderbySQL > "" Then wWhereSQL = wWhereSQL.Replace(wOrderbySQL, "")
        If wGroupBySQL > "" Then
            wWhereSQL = wWhereSQL.Replace(wGroupBySQL, "")
        End If

        If wOrderbySQL > "" Then wFromSQL = wFromSQL.Replace(wOrderbySQL, "")
        If wGroupBySQL > "" Then wFromSQL = wFromSQL.Replace(wGroupBySQL, "")
        If wWhereSQL > "" Then wFromSQL = wFromSQL.Replace(wWhereSQL, "")

        wSelectSQL = ""
        For i As Integer = 0 To dtRpt.Rows.Count - 1
            myCW = dtRpt.Rows(i)
            Dim wQueryStr As String = ""
            ' Rows whose field starts with "!" add nothing. "@" rows add their Formula only when
            ' it is non-empty, and other rows add the field text itself.
            If Mid(myCW("field"), 1, 1) = "!" Then
            Else
                If Mid(myCW("field"), 1, 1) = "@" Then
                    If myCW("Formula") & "" > "" Then
                        wQueryStr = myCW("Formula")
                    End If
                Else
                    wQueryStr = myCW("field")
                End If
                If wQueryStr > "" Then
                    If wSelectSQL > "" Then
                        wSelectSQL &= ","
                    Else
                        wSelectSQL = "Select "
                    End If
                    wSelectSQL &= wQueryStr
                End If
            End If
        Next

        ' GROUP BY and ORDER BY are not put back. With no usable rows, the result starts with
        ' spaces and has no select list.
        createMonthSQL = wSelectSQL & " " & wFromSQL & " " & wWhereSQL
    End Function

End Class
