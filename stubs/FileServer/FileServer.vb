' A stand-in for the remote file server, for running here. It answers the two actions that
' SASamsInterfaceHTTPProcessor posts to, keeps the files in a local folder, and checks no password.
' Start: mono FileServer.exe <port> <folder>; it listens on http://127.0.0.1:<port>/ until killed.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module FileServer
    Dim storageFolder As String

    Function Main(ByVal args As String()) As Integer
        Dim listener As New HttpListener
        Dim context As HttpListenerContext

        If args.Length <> 2 Then
            Console.Error.WriteLine("Usage: FileServer.exe <port> <folder>")
            Return 2
        End If
        storageFolder = Path.GetFullPath(args(1))
        Directory.CreateDirectory(storageFolder)

        ' Any path is taken, so the client's base URL may hold its own path before the action.
        listener.Prefixes.Add("http://127.0.0.1:" & CInt(args(0)) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & CInt(args(0)) & "/, storing in " & storageFolder)

        Do
            context = listener.GetContext()
            Try
                handleRequest(context)
            Catch ex As Exception
                Console.WriteLine("ERROR  " & ex.Message)
                Try
                    context.Response.StatusCode = 500
                    context.Response.Close()
                Catch
                End Try
            End Try
        Loop
    End Function

    Sub handleRequest(ByVal context As HttpListenerContext)
        Dim body As Byte()
        Dim fields As Dictionary(Of String, Byte())
        Dim action As String = context.Request.Url.AbsolutePath
        Dim target As String
        Dim answer As Byte() = New Byte() {}

        Using ms As New MemoryStream
            context.Request.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using

        If context.Request.HttpMethod <> "POST" Then
            context.Response.StatusCode = 405
        ElseIf action.EndsWith("/UpdateFileSystemAction") Then
            fields = readMultipart(body, context.Request.ContentType)
            target = storagePath(fieldText(fields, "uniqueDirectory"), fieldText(fields, "fileName"))
            If target Is Nothing OrElse Not fields.ContainsKey("file") Then
                context.Response.StatusCode = 400
            Else
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.WriteAllBytes(target, fields("file"))
                Console.WriteLine("STORED  " & target & " (" & fields("file").Length & " bytes)")
            End If
        ElseIf action.EndsWith("/DownloadFileSystemAction") Then
            fields = readForm(body)
            target = storagePath(fieldText(fields, "uniqueDirectory"), fieldText(fields, "fileName"))
            If target Is Nothing Then
                context.Response.StatusCode = 400
            ElseIf File.Exists(target) Then
                answer = File.ReadAllBytes(target)
                Console.WriteLine("SENT  " & target & " (" & answer.Length & " bytes)")
            Else
                ' No such file: 200 with an empty body, which receiveFile turns into False.
                Console.WriteLine("MISSING  " & target)
            End If
        Else
            context.Response.StatusCode = 404
        End If

        If context.Response.StatusCode <> 200 Then
            Console.WriteLine("REFUSED  " & context.Request.HttpMethod & " " & action & " (" & context.Response.StatusCode & ")")
        End If
        context.Response.ContentType = "application/octet-stream"
        context.Response.ContentLength64 = answer.Length
        context.Response.OutputStream.Write(answer, 0, answer.Length)
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' Returns storage\uniqueDirectory\fileName, or Nothing when either is empty or is not a plain
    ''' name (a separator or "..") so nothing is read or written outside the storage folder.
    ''' </summary>
    Function storagePath(ByVal uniqueDirectory As String, ByVal fileName As String) As String
        For Each name As String In New String() {uniqueDirectory, fileName}
            If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." OrElse
               name.IndexOfAny(New Char() {"/"c, "\"c}) >= 0 OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                Return Nothing
            End If
        Next
        Return Path.Combine(storageFolder, uniqueDirectory, fileName)
    End Function

    Function fieldText(ByVal fields As Dictionary(Of String, Byte()), ByVal name As String) As String
        If Not fields.ContainsKey(name) Then Return Nothing
        Return Encoding.UTF8.GetString(fields(name))
    End Function

    ''' <summary>
    ''' Reads an application/x-www-form-urlencoded body. Empty pairs are skipped, as the client's
    ''' body starts with "&".
    ''' </summary>
    Function readForm(ByVal body As Byte()) As Dictionary(Of String, Byte())
        Dim fields As New Dictionary(Of String, Byte())
        Dim i As Integer

        For Each pair As String In Encoding.ASCII.GetString(body).Split("&"c)
            If pair = "" Then Continue For
            i = pair.IndexOf("=")
            If i < 0 Then
                fields(WebUtility.UrlDecode(pair)) = New Byte() {}
            Else
                fields(WebUtility.UrlDecode(pair.Substring(0, i))) = Encoding.UTF8.GetBytes(WebUtility.UrlDecode(pair.Substring(i + 1)))
            End If
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Reads a multipart/form-data body into part name and value bytes. A part's value ends where
    ''' CRLF "--" boundary begins, and the "--boundary--" close ends the body. A part that has
    ''' headers but no delimiter after it runs to the end of the body.
    ''' </summary>
    Function readMultipart(ByVal body As Byte(), ByVal contentType As String) As Dictionary(Of String, Byte())
        Dim fields As New Dictionary(Of String, Byte())
        Dim boundary As Match = Regex.Match(If(contentType, ""), "boundary=(""([^""]*)""|[^;\s]+)", RegexOptions.IgnoreCase)
        Dim delimiter As Byte()
        Dim data As Byte()
        Dim partStart As Integer
        Dim partEnd As Integer
        Dim headersEnd As Integer
        Dim headers As String
        Dim name As Match

        If Not boundary.Success Then Return fields
        delimiter = Encoding.ASCII.GetBytes(vbCrLf & "--" & If(boundary.Groups(2).Success, boundary.Groups(2).Value, boundary.Groups(1).Value))

        ' A CRLF is put in front so the first delimiter, at the very start, is found like the others.
        data = New Byte(body.Length + 1) {}
        data(0) = 13
        data(1) = 10
        System.Buffer.BlockCopy(body, 0, data, 2, body.Length)

        partStart = indexOf(data, delimiter, 0)
        While partStart >= 0
            partStart += delimiter.Length
            ' "--" right after the boundary closes the body.
            If partStart + 1 < data.Length AndAlso data(partStart) = 45 AndAlso data(partStart + 1) = 45 Then Exit While
            partStart = indexOf(data, Encoding.ASCII.GetBytes(vbCrLf), partStart)
            If partStart < 0 Then Exit While
            partStart += 2
            headersEnd = indexOf(data, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), partStart - 2)
            If headersEnd < 0 Then Exit While
            headers = Encoding.UTF8.GetString(data, partStart, Math.Max(headersEnd - partStart, 0))
            partEnd = indexOf(data, delimiter, headersEnd + 4)

            name = Regex.Match(headers, "^Content-Disposition:.*?(?:;|:)\s*name=""([^""]*)""", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If name.Success Then
                fields(name.Groups(1).Value) = New Byte(If(partEnd < 0, data.Length, partEnd) - (headersEnd + 4) - 1) {}
                System.Buffer.BlockCopy(data, headersEnd + 4, fields(name.Groups(1).Value), 0, fields(name.Groups(1).Value).Length)
            End If
            partStart = partEnd
        End While
        Return fields
    End Function

    Function indexOf(ByVal data As Byte(), ByVal pattern As Byte(), ByVal start As Integer) As Integer
        For i As Integer = Math.Max(start, 0) To data.Length - pattern.Length
            Dim j As Integer = 0
            While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            End While
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function
End Module
