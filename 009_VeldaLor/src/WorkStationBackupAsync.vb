Option Compare Text
Imports System.IO
Imports System.Threading

''' <summary>
''' Copies one database file of the server to this workstation in blocks of bufferLength bytes
''' (appendBinarydata), encrypts the copy (.mdb to .edb) when asked, then copies it to the USB drive
''' when one is named. Progress goes out through WorkStationBackupEvent as "type:property:value", one
''' increment a block, type from the file: primary (pbs.mdb), transaction (pbo.mdb), reference
''' (pbsref.mdb), custom (any other).
''' </summary>
Public Class WorkStationBackupAsync
    Public Event WorkStationBackupEvent(ByVal status As String)

    Public Property serverIP As String
    Public Property serverFolderName As String
    Public Property serverFileName As String
    Public Property localFolderName As String
    Public Property localFileName As String
    Public Property localFileSize As Double
    Public Property bufferLength As Double
    Public Property pbsDateDt As Date
    Public Property BusName As String
    Public Property cancelProcess As Boolean
    Public Property encryptLocalFile As Boolean
    Public Property compressData As Boolean
    Public Property USBDrive As String

    Private Function fileType() As String
        Select Case LCase(serverFileName)
            Case "pbs.mdb" : Return "primary"
            Case "pbo.mdb" : Return "transaction"
            Case "pbsref.mdb" : Return "reference"
            Case Else : Return "custom"
        End Select
    End Function

    Public Sub downloadServerBackup()
        Dim t As New Thread(AddressOf copyFile)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub copyFile()
        Dim type As String = fileType()
        Try
            Directory.CreateDirectory(localFolderName)
            Dim target As String = Path.Combine(localFolderName, localFileName)
            File.Delete(target)
            Dim block As Double = If(bufferLength > 0, bufferLength, 1048576)
            Dim pbsServer As New PeachOnlineServer.PeachOnlineServer
            Dim pos As Double = 0
            Do While pos < localFileSize
                If cancelProcess Then
                    RaiseEvent WorkStationBackupEvent(type & ":cancel:0")
                    Exit Sub
                End If
                Dim result As String = pbsServer.appendBinarydata(serverIP, serverFolderName, serverFileName, localFolderName, localFileName, pos, block, compressData)
                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                pos += block
                RaiseEvent WorkStationBackupEvent(type & ":increment:1")
            Loop
            ' A compressed last block comes back padded to the block size: the copy is cut back to the server file's size.
            Using fs As New FileStream(target, FileMode.OpenOrCreate)
                fs.SetLength(CLng(localFileSize))
            End Using
            Dim savedName As String = localFileName
            If encryptLocalFile Then
                savedName = LCase(localFileName).Replace(".mdb", ".edb")
                File.Delete(Path.Combine(localFolderName, savedName))
                Dim result As String = pbsServer.encryptDatabaseObj({localFolderName, localFileName})
                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            End If
            If USBDrive > "" Then File.Copy(Path.Combine(localFolderName, savedName), Path.Combine(USBDrive, savedName), True)
            RaiseEvent WorkStationBackupEvent(type & ":completed:" & savedName)
        Catch ex As Exception
            RaiseEvent WorkStationBackupEvent(type & ":error:" & ex.Message.Replace(":", " "))
        End Try
    End Sub
End Class
