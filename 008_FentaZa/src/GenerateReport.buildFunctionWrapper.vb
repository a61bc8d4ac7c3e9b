' Two string helpers for report generation: one wraps source text in a compilable VB class, the
' other adds a join to a FROM clause at most once.
Option Compare Text
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Text
Imports System.Web.HttpContext

Partial Public Class GenerateReport


    ''' <summary>
    ''' sFunction is placed unchanged inside class EvalRunTime in namespace ReportFunctions, so it
    ''' must consist of complete member declarations.
    ''' </summary>
    Public Function buildFunctionWrapper(ByVal sFunction As String) As String
        Dim sCode As New StringBuilder("")
        sCode.Append("Imports System" & vbCrLf)
        sCode.Append("Imports System.Xml" & vbCrLf)
        sCode.Append("Imports System.Data" & vbCrLf)
        sCode.Append("Imports Microsoft.VisualBasic" & vbCrLf)
        sCode.Append("Namespace ReportFunctions" & vbCrLf)
        sCode.Append("Class EvalRunTime " & vbCrLf)
        sCode.Append(sFunction & vbCrLf)
        sCode.Append("End Class " & vbCrLf)
        sCode.Append("End Namespace" & vbCrLf)
        Return sCode.ToString
    End Function
    Public Function addJoin(ByVal fromSQL As String, ByVal joinSQL As String) As String
        fromSQL = fromSQL.Replace(" from ", "")
        ' A case-insensitive match skips a join already present; for example " from a" plus " join
        ' b on x" gives " from (a join b on x) ".
        If InStr(fromSQL, joinSQL, CompareMethod.Text) = 0 Then
            fromSQL = "(" & fromSQL & joinSQL & ") "
        End If
        Return " from " & fromSQL
    End Function
 

End Class
