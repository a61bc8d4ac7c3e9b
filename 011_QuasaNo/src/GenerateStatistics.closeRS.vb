' Closes DAO recordsets and databases while ignoring any errors, and appends a "\12\" segment to a
' path when the Access version is 12.
Imports Microsoft.Office.Interop
Partial Public Class GenerateStatistics



#Region " Close and dispose db and recordsets."

    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            ' Any exception from Close is swallowed, so the caller always gets True.
            rs.Close()
        Catch e As Exception
        End Try
        Return True
    End Function

    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch e As Exception
        End Try
        Return True
    End Function


#End Region

    Private Function setDBLcn(ByVal strValue As String) As String
        ' Zero means the version is not yet known, so accessVersion() fills it in.
        If AccessDB = 0 Then AccessDB = accessVersion()
        If AccessDB = 12 Then
            If InStr(strValue, "\12", vbBinaryCompare) = 0 Then
                strValue = strValue & "\12\"
                ' A trailing backslash would double here, e.g. "C:\db\" becomes "C:\db\\12\" and
                ' is then collapsed to "C:\db\12\".
                strValue = strValue.Replace("\\12\", "\12\")
            End If

        End If

        Return strValue

    End Function

End Class
