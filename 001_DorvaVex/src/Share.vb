Imports System.IO
Module Share
    Public Version As String = "Version 14.1 - 19th Nov 2021 (Ace12)"
    Public PeachProActive As Boolean = False
    Public AutoStart As Boolean = False
    Public isSplitDB As Boolean = False
    Public dtPBSSuppliers As New DataTable
    Public dtRefSuppliers As New DataTable
    Public pbsSuppKey(1) As DataColumn
    Public refSuppKey(1) As DataColumn
    Public DbLocation As String
    Public FullPath As String
    Public IP, URL, File_Location As String
    Public SuppCode, SuppName, Catalog, HostIP As String
    Public CompanyName As String
    Public Backup As String
    Public StoreCode, StoreName, PbsVersion As Object
    Public ServerIP, ServerLocation As String



    ''' <summary>
    ''' In AutoStart mode the message goes to the log file, and an error also ends the application.
    ''' Otherwise it is shown in a message box. Any exception here, such as an unwritable log path,
    ''' is swallowed, but an error in AutoStart mode still ends the application.
    ''' </summary>
    Public Sub WriteAction(ByVal str As String, ByVal isError As Boolean)
        Try
            If AutoStart = True Then
                Dim filePath As String = "\Pbsvb\ABSync\DorvaVexLog.pbs"

                ' A log file next to the executable takes precedence. The fallback path is rooted
                ' on the current drive.
                If File.Exists(Application.StartupPath & "\DorvaVexLog.pbs") Then
                    filePath = Application.StartupPath & "\DorvaVexLog.pbs"
                End If

                Dim fs As New FileStream(filePath, FileMode.Append)
                Dim sw As New StreamWriter(fs)
                ' The "f" format gives the long date with short time in the current culture.
                sw.WriteLine(Now.ToString("f") & " : " & str)
                sw.Close()
                fs.Close()
                If isError = True Then
                    Application.Exit()
                End If
            Else
                If isError = True Then
                    MsgBox(str, MsgBoxStyle.Exclamation)
                Else
                    MsgBox(str, MsgBoxStyle.Information)
                End If
            End If
        Catch ex As Exception
            If AutoStart = True AndAlso isError = True Then
                Application.Exit()
            End If
        End Try
    End Sub


    Friend Function accessVersion() As Integer

        Dim acVer As Integer = 2
        ' Only the presence of the file matters; its content is never read.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            acVer = 12
        End If
        Return acVer

    End Function

End Module
