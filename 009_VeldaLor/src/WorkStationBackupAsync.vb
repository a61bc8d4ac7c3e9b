Option Compare Text
Imports System.IO
Imports System.Threading

''' <summary>
''' Copies one database file of the server to this workstation in blocks of bufferLength bytes
''' (NetObj.getbinarydata), then to the USB drive when one is named. Progress goes out through
''' WorkStationBackupEvent as "type:property:value", type from the file: primary (pbs.mdb),
''' transaction (pbo.mdb), reference (pbsref.mdb), custom (any other).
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
            Dim block As Double = If(bufferLength > 0, bufferLength, 1048576)
            Using fs As New FileStream(target, FileMode.Create, FileAccess.Write)
                Dim pos As Double = 0
                Do While pos < localFileSize
                    If cancelProcess Then
                        RaiseEvent WorkStationBackupEvent(type & ":cancel:0")
                        Exit Sub
                    End If
                    Dim data As Byte() = NetObj.getbinarydata(serverFolderName, serverFileName, pos, block, compressData)
                    If compressData AndAlso data IsNot Nothing Then data = NetObj.DecompressByteArrayData(data)
                    If data Is Nothing OrElse data.Length = 0 Then Exit Do
                    fs.Write(data, 0, data.Length)
                    pos += data.Length
                    RaiseEvent WorkStationBackupEvent(type & ":increment:" & data.Length)
                Loop
            End Using
            If USBDrive > "" Then File.Copy(target, Path.Combine(USBDrive, localFileName), True)
            RaiseEvent WorkStationBackupEvent(type & ":completed:" & localFileName)
        Catch ex As Exception
            RaiseEvent WorkStationBackupEvent(type & ":error:" & ex.Message.Replace(":", " "))
        End Try
    End Sub
End Class
