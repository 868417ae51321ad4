' Stand-in for the KCommon FTP client, which no registry serves: it hands the FTP work on to FluentFTP.
Imports FluentFTP

Namespace KCommon.Net.FTP
    Public Class Session
        Public Property Server As String
        Public Property Port As Integer
        Public Property CurrentDirectory As RemoteDirectory
        Private mClient As FtpClient

        Public Sub Connect(ByVal user As String, ByVal pass As String)
            mClient = New FtpClient(Server, user, pass, Port)
            mClient.Connect()
            CurrentDirectory = New RemoteDirectory(mClient)
        End Sub

        ' Logs out and closes the connection.
        Public Sub Close()
            mClient.Dispose()
        End Sub
    End Class

    Public Class RemoteDirectory
        Private ReadOnly mClient As FtpClient

        Public Sub New(ByVal client As FtpClient)
            mClient = client
        End Sub

        ' Throws when the remote file is missing.
        Public Sub RemoveFile(ByVal name As String)
            mClient.DeleteFile(name)
        End Sub

        ' Uploads the local file under its own name.
        Public Sub PutFile(ByVal localPath As String)
            mClient.UploadFile(localPath, IO.Path.GetFileName(localPath))
        End Sub
    End Class
End Namespace
