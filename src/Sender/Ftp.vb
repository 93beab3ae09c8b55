Imports System.IO
Imports System.Net

Namespace Sender

Public Class Ftp

    Public Shared Sub UploadFile(fileToUpload As String, ftpSettings As AppSettings.RootSettings.SendersSettings.FtpSettings)

        Dim request As FtpWebRequest = CType(WebRequest.Create(New Uri($"ftp://{ftpSettings.Host}/{If(ftpSettings.Folder.Length>0, ftpSettings.Folder & "/", "")}{Path.GetFileName(fileToUpload)}")), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.UploadFile
        request.UseBinary = True
        ' Credentials are sent only when a user name is set; the stored password is decrypted
        ' through the application settings handler.
        If ftpSettings.Username.Length > 0 Then
            request.Credentials = New NetworkCredential(ftpSettings.Username, Main.Settings.Handler.Decrypt(ftpSettings.Password))
        End If
        Dim fileContents() As Byte = IO.File.ReadAllBytes(fileToUpload)
        Using requestStream As Stream = request.GetRequestStream()
            requestStream.Write(fileContents, 0, fileContents.Length)
            requestStream.Close()
        End Using

    End Sub

End Class

End Namespace
