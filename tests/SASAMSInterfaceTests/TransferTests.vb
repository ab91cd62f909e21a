Imports System.IO
Imports System.Security.Cryptography
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

Public Class TransferTests

    <Fact>
    Public Sub HTTPFilesAreSentAndReceivedBack()
        Dim port As Integer = FreePort()
        Dim storage As String = NewFolder()
        Dim local As String = NewFolder()
        ' The port and storage folder are passed unquoted and separated by spaces.
        Dim server = StartServer("mono", StubProgram("FileServer") & " " & port & " " & storage, port)
        Try
            Dim firstFile As String = Path.Combine(local, "SASAMSInterface_500123456_Tx03_20261215_1000.xml")
            Dim secondFile As String = Path.Combine(local, "SASAMSInterface_500123456_Tx04_20261215_1000.xml")
            ' This is a short binary file, far below the chunk size.
            File.WriteAllBytes(firstFile, New Byte() {31, 139, 8, 0, 13, 10, 45, 45, 0, 255})
            ' Over 5,120,000 bytes and no multiple of 100, so the body is sent in rounded chunks.
            File.WriteAllBytes(secondFile, Enumerable.Range(0, 5300001).Select(Function(i) CByte(i Mod 251)).ToArray())
            ' The second file's bytes cycle through 0 to 250, so a chunk written in the wrong
            ' place would change the content.
            For Each sentFile As String In {firstFile, secondFile}
                ' A new processor is made for each file. The upload URL ends in "/", while the
                ' download URLs below do not.
                Dim sender As New SASamsInterfaceHTTPProcessor("http://127.0.0.1:" & port & "/", "UpdateFileSystemAction")
                sender.sendFile("school", "secret", Path.GetFileName(sentFile), sentFile, "500123456")
            Next

            Dim target As String = NewFolder()
            Dim receiver As New SASamsInterfaceHTTPProcessor("http://127.0.0.1:" & port, "DownloadFileSystemAction")
            ' receiveFile returns True and writes the file into the target folder.
            Assert.True(receiver.receiveFile("school", "secret", Path.GetFileName(firstFile), target, "sending", "500123456"))
            Assert.Equal(File.ReadAllBytes(firstFile), File.ReadAllBytes(Path.Combine(target, Path.GetFileName(firstFile))))
            ' The large file is checked in the server's storage, in a subfolder named after the
            ' EMIS number, rather than downloaded back.
            Assert.Equal(File.ReadAllBytes(secondFile), File.ReadAllBytes(Path.Combine(storage, "500123456", Path.GetFileName(secondFile))))

            Dim missing As New SASamsInterfaceHTTPProcessor("http://127.0.0.1:" & port, "DownloadFileSystemAction")
            ' A file that is not in storage gives False, not an exception.
            Assert.False(missing.receiveFile("school", "secret", "LURITSFeedbackFile_500123456_Tx03_20261215_1000.xml", target, "sending", "500123456"))

            ' The multipart body ends with the closing delimiter.
            Dim capturePort As Integer = FreePort()
            Using listener As New Net.HttpListener()
                listener.Prefixes.Add("http://127.0.0.1:" & capturePort & "/")
                listener.Start()
                ' sendFile runs on another task because GetContext blocks until its request
                ' arrives.
                Dim sending = Threading.Tasks.Task.Run(Sub() Call New SASamsInterfaceHTTPProcessor("http://127.0.0.1:" & capturePort, "UpdateFileSystemAction").sendFile("school", "secret", Path.GetFileName(firstFile), firstFile, "500123456"))
                Dim context As Net.HttpListenerContext = listener.GetContext()
                ' ASCII decoding is enough to check the delimiter text; any non-ASCII bytes in the
                ' body do not affect the check.
                Dim body As String = New StreamReader(context.Request.InputStream, Text.Encoding.ASCII).ReadToEnd()
                ' Closing the response lets sendFile finish. Wait then surfaces any exception it
                ' threw.
                context.Response.Close()
                sending.Wait()
                Assert.EndsWith(vbCrLf & "--7cf2a327f01ae--" & vbCrLf, body)
            End Using
        Finally
            ' The server is stopped in Finally, so it is killed even when an assertion fails.
            StopServer(server)
        End Try
    End Sub

    <Fact>
    Public Sub FTPLoginAndUpload()
        Dim port As Integer = FreePort()
        Dim home As String = NewFolder()
        ' pyftpdlib's DummyAuthorizer adds one user with the folder given as the first argument as
        ' home. The "elradfmw" permissions allow listing, reading, writing, renaming, deleting and
        ' making folders.
        Dim script As String = "import sys;from pyftpdlib.authorizers import DummyAuthorizer;from pyftpdlib.handlers import FTPHandler;from pyftpdlib.servers import FTPServer;" &
            "a=DummyAuthorizer();a.add_user('school','secret',sys.argv[1],perm='elradfmw');FTPHandler.authorizer=a;FTPServer(('127.0.0.1',int(sys.argv[2])),FTPHandler).serve_forever()"
        ' Python runs the script with -c, followed by the home folder and port arguments.
        Dim server = StartServer("/usr/bin/python3", "-c """ & script & """ " & home & " " & port, port)
        Try
            Dim localFile As String = Path.Combine(NewFolder(), "SASAMSInterface_500123456_Tx03_20261215_1000.xml")
            File.WriteAllText(localFile, "<School />")

            ' The sample configuration's FTP folder is empty: the files go into the login folder.
            Dim ftp As New SASAMSInterfaceFTPProcessor("127.0.0.1", "", "school", "secret", port)
            Assert.True(ftp.Login())
            ftp.UploadFile(localFile)
            ' The uploaded file appears directly in the user's home folder.
            Assert.Equal("<School />", File.ReadAllText(Path.Combine(home, Path.GetFileName(localFile))))

            ' A wrong password makes Login return False rather than throw.
            Assert.False(New SASAMSInterfaceFTPProcessor("127.0.0.1", "", "school", "wrong", port).Login())
            Dim missingFolder As New SASAMSInterfaceFTPProcessor("127.0.0.1", "missing", "school", "secret", port)
            ' The folder "missing" does not exist on the server, so UploadFile throws. ThrowsAny
            ' accepts any exception type.
            Assert.ThrowsAny(Of Exception)(Sub() missingFolder.UploadFile(localFile))
        Finally
            StopServer(server)
        End Try
    End Sub

    <Fact>
    Public Sub ScheduledTaskIsFoundOnceScheduled()
        Dim previous As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        ' XDG_DATA_HOME points at an empty folder for this test and is restored in Finally.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", NewFolder())
        Try
            Dim taskProcessor As New SASAMSInterfaceTaskProcessor()
            ' Before anything is scheduled, updateTask reports that the task does not exist.
            Assert.Equal("Task does not exist", taskProcessor.updateTask())

            taskProcessor.scheduleTask()
            ' Scheduling again fails, and the caller hears of it.
            Assert.Throws(Of ArgumentException)(Sub() taskProcessor.scheduleTask())
            Dim shown As New StringWriter()
            Dim console As TextWriter = System.Console.Out
            ' The console is redirected to capture what updateTask prints. It is restored in
            ' Finally so later output is not lost.
            System.Console.SetOut(shown)
            Try
                ' Once the task exists, updateTask returns an empty string and prints the task's
                ' details.
                Assert.Equal("", taskProcessor.updateTask())
            Finally
                System.Console.SetOut(console)
            End Try
            Assert.Contains("SASAMSInterfaceCMD.exe", shown.ToString())
            Assert.Contains("C:\Program Files\Department of Education\SASAMS Interface", shown.ToString())
            ' The printed details include the program, its install folder, a daily start at 16:00
            ' and the duration 02:30:00.
            Assert.Contains("Daily 16:00", shown.ToString())
            Assert.Contains("02:30:00", shown.ToString())
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", previous)
        End Try
    End Sub

    <Fact>
    Public Sub UpdatedKeysDecryptUntilDeleted()
        Dim filePath As String = Path.Combine(NewFolder(), "personnel.xml")
        Dim xmlProcessor As New SASamsInterfaceXMLProcessor()
        ' Only the public half of this in-memory key pair is given to updateKeys. The private half
        ' is imported below.
        Dim luritsKey As New RSACryptoServiceProvider(1024)
        Using sasamsKey As New RSACryptoServiceProvider(1024)
            ' True exports the sasams private parameters too. This object is disposed right after,
            ' so later decryption rests on what updateKeys stored.
            xmlProcessor.updateKeys(luritsKey.ToXmlString(False), sasamsKey.ToXmlString(True))
        End Using
        ' Both key containers are deleted in Finally so persisted keys do not carry over into
        ' other tests.
        Try
            xmlProcessor.createDocument()
            Dim root = xmlProcessor.addChildOfRoot("Personnel")
            xmlProcessor.addChildOfChild(xmlProcessor.addChildOfChild(root, "Educator"), "IDNumber", Nothing, Nothing, "8001015009087")
            xmlProcessor.encryptXML("Educator", "sasams")
            xmlProcessor.saveDocument(filePath)

            Dim reader As New SASamsInterfaceXMLProcessor()
            reader.createDocument()
            reader.getDocument(filePath, "sasams")
            Assert.Equal("8001015009087", reader.getAnyNodeValue("//IDNumber"))

            ' A lurits element is encrypted for the key updateKeys stored; lurits decrypts it with its key pair.
            xmlProcessor.createDocument()
            xmlProcessor.addChildOfChild(xmlProcessor.addChildOfRoot("Learner"), "NationalIDNo", Nothing, Nothing, "7501015009082")
            xmlProcessor.encryptXML("NationalIDNo", "lurits")
            Dim learnerPath As String = Path.Combine(NewFolder(), "learner.xml")
            xmlProcessor.saveDocument(learnerPath)
            ' The container updateKeys filled holds only the public lurits key. It is deleted and
            ' recreated with the full pair, persisted, so the reader can decrypt.
            xmlProcessor.deleteKey("lurits")
            Using lurits As New RSACryptoServiceProvider(New CspParameters() With {.KeyContainerName = "lurits"})
                lurits.ImportParameters(luritsKey.ExportParameters(True))
                lurits.PersistKeyInCsp = True
            End Using
            reader.getDocument(learnerPath, "lurits")
            Assert.Equal("7501015009082", reader.getAnyNodeValue("//NationalIDNo"))
        Finally
            xmlProcessor.deleteKey("sasams")
            xmlProcessor.deleteKey("lurits")
        End Try

        ' A new processor reads the first file again after both containers were deleted.
        Dim afterDelete As New SASamsInterfaceXMLProcessor()
        afterDelete.createDocument()
        Try
            ' The read may throw CryptographicException, which is ignored. Either way the ID
            ' number must no longer read as plain text.
            afterDelete.getDocument(filePath, "sasams")
        Catch ex As CryptographicException
        End Try
        Assert.NotEqual("8001015009087", afterDelete.getAnyNodeValue("//IDNumber"))
        ' The sasams container is deleted once more after the failed read.
        afterDelete.deleteKey("sasams")
    End Sub

End Class
