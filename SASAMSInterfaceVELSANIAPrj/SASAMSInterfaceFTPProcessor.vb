Imports System
Imports System.IO
Imports System.Net

Public Class SASAMSInterfaceFTPProcessor
    Private baseURL As String
    Private credentials As NetworkCredential

    Public Sub New(ByVal host As String, ByVal rootDirectory As String, ByVal userId As String, ByVal password As String, ByVal port As Integer)
        ' rootDirectory is taken relative to the login directory. Backslashes count as
        ' separators, and leading and trailing ones are dropped, so "\in\" and "/in" both give
        ' "ftp://host:port/in/".
        rootDirectory = rootDirectory.Replace("\", "/").Trim("/"c)
        baseURL = "ftp://" & host & ":" & port & "/"
        If rootDirectory <> "" Then
            baseURL = baseURL & rootDirectory & "/"
        End If
        credentials = New NetworkCredential(userId, password)
    End Sub

    Private Function newRequest(ByVal url As String, ByVal method As String) As FtpWebRequest
        Dim request As FtpWebRequest = WebRequest.Create(url)
        request.Method = method
        request.Credentials = credentials
        request.UseBinary = True
        request.UsePassive = True
        request.KeepAlive = False
        Return request
    End Function

    ''' <summary>
    ''' Connects and logs in, then asks for the current directory. True when that works; False
    ''' on any failure, such as an unknown host or a wrong password. rootDirectory is not checked
    ''' here, a missing one makes UploadFile throw.
    ''' </summary>
    Public Function Login() As Boolean
        Dim host As String = baseURL.Substring(0, baseURL.IndexOf("/", "ftp://".Length) + 1)
        Try
            Dim response As FtpWebResponse = newRequest(host, WebRequestMethods.Ftp.PrintWorkingDirectory).GetResponse()
            response.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads localPath into rootDirectory under its own name, the part after the last "\" or
    ''' "/", so "C:\data\sending\a.xml" is stored as "a.xml". Throws when the file cannot be read
    ''' or the server refuses it.
    ''' </summary>
    Public Sub UploadFile(ByVal localPath As String)
        Dim fileName As String = localPath.Substring(Math.Max(localPath.LastIndexOf("\"), localPath.LastIndexOf("/")) + 1)
        Dim content As Byte() = File.ReadAllBytes(localPath)

        Dim request As FtpWebRequest = newRequest(baseURL & fileName, WebRequestMethods.Ftp.UploadFile)
        request.ContentLength = content.Length
        Dim requestStream As Stream = request.GetRequestStream()
        Try
            requestStream.Write(content, 0, content.Length)
        Finally
            requestStream.Close()
        End Try
        Dim response As FtpWebResponse = request.GetResponse()
        response.Close()
    End Sub
End Class
