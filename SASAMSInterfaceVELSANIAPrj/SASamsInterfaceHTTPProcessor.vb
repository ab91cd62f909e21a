Imports System
Imports System.IO
Imports System.Net
Imports System.Text

Public Class SASamsInterfaceHTTPProcessor
    Private request As HttpWebRequest
    Private response As HttpWebResponse
    Private protocolVersion As Version

    Public Sub New(ByVal hostURL As String, ByVal hostAction As String)
        ' Trailing slashes are stripped so the join adds exactly one; "base//" with "act" becomes
        ' "base/act".
        While hostURL.EndsWith("/")
            hostURL = hostURL.Remove(hostURL.LastIndexOf("/"), 1)
        End While

        Try
            ' This is a process-wide setting, so the POST body is sent without waiting for a 100
            ' Continue reply.
            ServicePointManager.Expect100Continue = False
            ' An HttpWebRequest can be sent only once, so each instance serves one sendFile or
            ' receiveFile call.
            request = HttpWebRequest.Create(hostURL & "/" & hostAction)
            protocolVersion = HttpVersion.Version11
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub sendFile(ByVal userId As String, ByVal userPassword As String, ByVal fileName As String, ByVal filePath As String, ByVal emisNumber As String)
        Dim sb As New StringBuilder()
        Dim requestStream As Stream
        Dim binaryReader As BinaryReader = New BinaryReader(File.OpenRead(filePath))
        Dim utf8 As New UTF8Encoding
        Dim FileBuffer As Byte()
        Dim requestBody() As Byte
        Dim totalBytesSent As Object = 0
        Dim chunkSize As Object = 0
        Dim bytesToWrite As Object = 0
        Dim headBuf() As Byte
        Dim tailBuf() As Byte

        Try
            'Currently, we need this setting to enable other proxy servers to properly post files
            'Because Of this, We explicitly set it to true
            'later versions of .NET have a way allow a programmer to link to system proxy servers in the config file
            'Once we work with an updated version Of .NET that provides this (easier) solution, we will modify our solution
            request.AllowAutoRedirect = True

            request.Accept = "*/*"
            request.ProtocolVersion = protocolVersion
            request.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1; .NET CLR 1.0.3705)"
            request.KeepAlive = False
            request.Timeout = 3 * 60000
            request.Method = "POST"
            request.ContentType = "multipart/form-data; boundary=7cf2a327f01ae"
            request.Proxy = WebRequest.GetSystemWebProxy()
            request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials


            ' Each part opens with "--" plus the boundary from ContentType, then its headers, then
            ' an empty line, then the value.
            sb.Append("--7cf2a327f01ae" & vbCrLf)
            sb.Append("Content-Disposition: form-data; name=""content""" & vbCrLf)
            sb.Append(vbCrLf)
            sb.Append("xml/enc/cmp" & vbCrLf)

            sb.Append("--7cf2a327f01ae" & vbCrLf)
            sb.Append("Content-Disposition: form-data; name=""userId""" & vbCrLf)
            sb.Append(vbCrLf)
            sb.Append(userId & vbCrLf)

            sb.Append("--7cf2a327f01ae" & vbCrLf)
            sb.Append("Content-Disposition: form-data; name=""password""" & vbCrLf)
            sb.Append(vbCrLf)
            sb.Append(userPassword & vbCrLf)

            sb.Append("--7cf2a327f01ae" & vbCrLf)
            sb.Append("Content-Disposition: form-data; name=""fileName""" & vbCrLf)
            sb.Append(vbCrLf)
            sb.Append(fileName & vbCrLf)

            sb.Append("--7cf2a327f01ae" & vbCrLf)
            sb.Append("Content-Disposition: form-data; name=""uniqueDirectory""" & vbCrLf)
            sb.Append(vbCrLf)
            sb.Append(emisNumber & vbCrLf)

            sb.Append("--7cf2a327f01ae" & vbCrLf)
            ' localFileName was necessary to include because SAS can't interface with files placed in ramdrive:
            sb.Append("Content-Disposition: form-data; name=""file""; localFileName=""" & filePath & """" & vbCrLf)
            sb.Append("Content-Type: application/xml" & vbCrLf)
            sb.Append(vbCrLf)
            ' The headers are encoded apart from the file so the file bytes are appended
            ' unchanged.
            headBuf = utf8.GetBytes(sb.ToString)
            ' The whole file is held in memory, so it must fit there.
            FileBuffer = binaryReader.ReadBytes(binaryReader.BaseStream.Length)
            binaryReader.Close()
            ' The leading CRLF belongs to the delimiter, so the file content ends at its own last
            ' byte; the trailing "--" closes the body.
            tailBuf = utf8.GetBytes(vbCrLf & "--7cf2a327f01ae--" & vbCrLf)
            requestBody = New Byte(headBuf.Length + FileBuffer.Length + tailBuf.Length - 1) {}
            System.Buffer.BlockCopy(headBuf, 0, requestBody, 0, headBuf.Length)
            System.Buffer.BlockCopy(FileBuffer, 0, requestBody, headBuf.Length, FileBuffer.Length)
            System.Buffer.BlockCopy(tailBuf, 0, requestBody, headBuf.Length + FileBuffer.Length, tailBuf.Length)

            'Open request stream
            request.ContentLength = requestBody.Length
            requestStream = request.GetRequestStream()

            'Loop through the buffer until the buffer is empty
            chunkSize = Math.Max(requestBody.Length \ 100, 51200)
            totalBytesSent = 0

            While totalBytesSent < requestBody.Length
                ' Math.Min caps the last write at the bytes left, so adding a full chunkSize
                ' afterwards only ends the loop.
                bytesToWrite = Math.Min(chunkSize, requestBody.Length - totalBytesSent)
                requestStream.Write(requestBody, totalBytesSent, bytesToWrite)
                totalBytesSent = totalBytesSent + chunkSize
            End While

            'Close request stream
            requestStream.Close()

            response = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim streamReader As StreamReader = New StreamReader(responseStream)
            streamReader.ReadToEnd()
            responseStream.Close()
            streamReader.Close()
            If (response.StatusCode = HttpStatusCode.ExpectationFailed) Then
                'set the protocol to 1.0 and try again
                'for some reason, the receiving side gets a 417 misc client error if it gets a 100 continue from 
                'asp.net which xml spy doesn't
                'if this didn't work, look at one or more 100 continue responses:
                'on getting one, clear out the socket, get the next line, and see if it's a 100 continue or the final response.

                protocolVersion = HttpVersion.Version10
                sendFile(userId, userPassword, fileName, filePath, emisNumber)
            End If
        Catch ex As Exception
            ' Callers get a plain Exception with only the original message; the original type and
            ' stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when a non-empty body was saved to filePath\fileName. An empty body writes
    ''' nothing and returns False.
    ''' </summary>
    Public Function receiveFile(ByVal userId As String, ByVal userPassword As String, ByVal fileName As String, ByVal filePath As String, ByVal requestType As String, ByVal emisNumber As String) As Boolean
        Dim readBytes As Integer
        Dim outputFile As FileStream
        Dim encoder As ASCIIEncoding
        Dim formData As String = ""
        Dim byteData As Byte()
        Dim postStream As Stream
        Dim responseStream As Stream
        Dim tempBuffer(4096) As Byte
        Dim MemStream As New MemoryStream
        Dim responseBuffer() As Byte

        Try
            request.KeepAlive = False
            request.Timeout = 3 * 60000
            request.AllowWriteStreamBuffering = True
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.Proxy = WebRequest.GetSystemWebProxy()
            request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials

            ' Values are sent as given, so each must already be form-encoded; the leading "&"
            ' makes an empty first pair.
            formData = "&userId=" & userId & "&password=" & userPassword & "&fileName=" & fileName & "&requestType=" & requestType & "&uniqueDirectory=" & emisNumber

            ' ASCIIEncoding turns any non-ASCII character into "?".
            encoder = New ASCIIEncoding

            ' Encode the form data and perform a synchronous post.
            byteData = encoder.GetBytes(formData)
            request.ContentLength = byteData.Length

            'Prepare  PostStream 
            postStream = request.GetRequestStream()
            postStream.Write(byteData, 0, byteData.Length)
            postStream.Close()

            response = request.GetResponse()
            responseStream = response.GetResponseStream
            ' The body is read until Read returns 0, so a response without a length is still taken
            ' in full.
            Do
                readBytes = responseStream.Read(tempBuffer, 0, 4096)
                If readBytes > 0 Then MemStream.Write(tempBuffer, 0, readBytes)
            Loop While readBytes > 0

            response.Close()
            responseStream.Close()

            If MemStream.ToArray().Length > 0 Then
                ' FileMode.Create overwrites an existing file, and FileShare.None blocks other
                ' access while it is written.
                outputFile = New FileStream(filePath + "\" + fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                MemStream.Position = 0
                ReDim responseBuffer(MemStream.Length - 1)
                Call MemStream.Read(responseBuffer, 0, responseBuffer.Length)
                outputFile.Write(responseBuffer, 0, responseBuffer.Length)
                MemStream.Close()
                outputFile.Close()
                receiveFile = True
            Else
                receiveFile = False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
