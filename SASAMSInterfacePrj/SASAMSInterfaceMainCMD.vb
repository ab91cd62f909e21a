' Runs a console batch that finds a folder of per-school XML configuration files through a control
' XML file and, for each school, builds interface files from its database, uploads them and
' fetches feedback for files uploaded in earlier runs. Main opens the run-wide system log,
' restores the environment's control database from backup once before the first school, and copies
' it back to backup after the loop. getSchoolConfiguration fills the module-level xmlArgs array,
' which processSchool, createInterface and postFileToTestServer then read by fixed index. Failures
' travel through the shared processingMessage, and results through emisNumber, schoolStatusId and
' interfaceProcessor, rather than through return values.
Imports SASAMSInterfaceVELSANIAPrj
Imports System.IO
Imports System.Reflection

Module SASAMSInterfaceMainCMD
    ''' <summary>
    ''' Holds one school's settings as read by getSchoolConfiguration; the bound 10 gives eleven
    ''' slots. Slot 0 is the processing environment, 1 to 3 the database path, user name and
    ''' password, 4 the interface files folder, 5 the transmission medium, 6 the host, 7 the port, 8
    ''' the FTP directory, and 9 and 10 the transmission user name and password. A successful read
    ''' overwrites every slot, so the values always belong to the last configuration read.
    ''' </summary>
    Dim xmlArgs(10) As String
    ''' <summary>
    ''' Parser used only for the feedback files in processSchool; getConfigurationPath and
    ''' getSchoolConfiguration declare their own local xmlp, which hides this field inside them.
    ''' </summary>
    Dim xmlp As SASamsInterfaceXMLProcessor
    ''' <summary>
    ''' Read-only, so it stays "s" for the whole run; every path, control database name and status
    ''' check below branches on it, and with this value only the school ("s") branches are taken.
    ''' </summary>
    Public ReadOnly processingEnvironment As String = "s"
    ''' <summary>
    ''' Set by createInterface (and by postFile for "o") and read by the upload routines for their
    ''' lists of file names and paths; it is cleared at the normal end of processSchool so the next
    ''' school starts without it.
    ''' </summary>
    Dim interfaceProcessor As SASamsInterfaceProcessor
    ''' <summary>
    ''' Per-school log in the logs subfolder of the interface files folder; processSchool opens and
    ''' closes it, and createInterface and the upload routines write to it, so they may only run
    ''' while processSchool has it open.
    ''' </summary>
    Dim writestream As StreamWriter
    ''' <summary>
    ''' Run-wide log that each run appends to; Main opens it first and closes it last, and most
    ''' helpers write to it on their error paths, so none of them may be called before it is opened.
    ''' </summary>
    Dim writestreamSystem As StreamWriter
    ''' <summary>
    ''' Folder named by the ConfigurationPath node of the control XML; Main treats every file
    ''' directly inside it as one school's configuration.
    ''' </summary>
    Dim configurationFilePath As String
    ''' <summary>
    ''' EMIS number of the current school, taken from the interface processor in createInterface or
    ''' from the last folder name of the interface files path in the "o" branch; it goes into log
    ''' lines and into every upload and feedback call.
    ''' </summary>
    Dim emisNumber As String
    ''' <summary>
    ''' Status code of the current school, reset to Nothing at the start of processSchool. The
    ''' upload and feedback routines act only for certain status and environment pairs, so while it
    ''' is Nothing they send and fetch nothing.
    ''' </summary>
    Dim schoolStatusId As String
    ''' <summary>
    ''' Error channel between routines: createInterface and the upload routines set it instead of
    ''' returning a value, and processSchool tests it for Nothing after each call, so it must be
    ''' reset before each call whose outcome is checked.
    ''' </summary>
    Dim processingMessage As String
    ''' <summary>
    ''' Scratch timestamp string reassigned just before most log writes; a few writes reuse whatever
    ''' value was set last.
    ''' </summary>
    Dim dateNow As String
    ''' <summary>
    ''' Copied from the interface processor in createInterface and read by processSchool to log that
    ''' nothing was found for export. Being a module field, it keeps the previous school's value
    ''' until createInterface runs again.
    ''' </summary>
    Private DataFoundForExport As Boolean = False
    ''' <summary>
    ''' Database paths that could not be deleted after a failed school in the "p" environment;
    ''' deleteErrorDBs tries each of them once more at the end of the run.
    ''' </summary>
    Private ErrorDBs As New ArrayList

    ''' <summary>
    ''' Console entry point; all settings come from XML files under the system configuration path.
    ''' Each school counts as processed normally or abnormally, both totals are logged, and the
    ''' program waits for a key press before exiting, so it needs an interactive console to finish.
    ''' </summary>
    Sub Main(ByVal cmdArgs() As String)
        Dim processedCount As Integer = 0
        Dim abnormallyProcessedCount As Integer = 0
        Dim schoolConfigurationFound As Boolean = False
        Dim controlDatabaseRestored As Boolean = False

        Console.ForegroundColor = ConsoleColor.Red
        Console.BackgroundColor = ConsoleColor.White
        Console.Clear()
        ' The title shows the executing assembly's version, read through reflection at run time.
        Console.Title = "SASAMS Interface Processor  Version: " & Assembly.GetExecutingAssembly.GetName.Version.ToString

        Console.WriteLine(Format(Date.Now, "yyyy/MM/dd HH:mm"))

        Try
            ' Opened with append set to True, so every run adds to the same system log; with
            ' processingEnvironment "s" the file sits under CommonApplicationData in a folder
            ' ending in ControlSchoolInterface.
            writestreamSystem = New StreamWriter(getSysConfigPath() & "\SASAMSInterfaceSystem.log", True)

            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Batch processing started")

            ' getConfigurationPath sets configurationFilePath as a side effect and reports only
            ' whether the node was found; when it was not, the run logs its end and returns before
            ' any school is touched, so the control database is neither restored nor backed up.
            If Not getConfigurationPath(getSysConfigPath() & "\SASAMSInterfaceConfiguration.xml") Then
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  ERROR Processing cannot continue - missing system configuration path")

                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  Batch processing ended")
                writestreamSystem.Close()
                Return
            End If

            ' Removes this backup file, if present, before any school runs; the per-environment
            ' backups handled below have different names and are not touched here.
            If My.Computer.FileSystem.FileExists(getAppDataPath() & "\backup\SASAMSInterfaceControl.mdb") Then
                My.Computer.FileSystem.DeleteFile(getAppDataPath() & "\backup\SASAMSInterfaceControl.mdb")
            End If

            Dim configurationFileName As String
            ' GetFiles lists only files directly in the folder, not subfolders, and any file there
            ' is treated as a school configuration whatever its extension. The flag is set on the
            ' first file, so an empty folder leads to the "no configuration files" message after
            ' the loop.
            For Each configurationFileName In My.Computer.FileSystem.GetFiles(configurationFilePath)
                ' Forward slashes become backslashes because the failure handling below cuts the
                ' path at its last backslash.
                configurationFileName = configurationFileName.Replace("/", "\")
                schoolConfigurationFound = True
                ' A configuration that cannot be read counts as abnormal but does not stop the
                ' loop; the next file is still tried.
                If Not getSchoolConfiguration(configurationFileName.Trim) Then
                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                    writestreamSystem.WriteLine(dateNow & "  ERROR Processing for school configuration file '" &
                                                    configurationFileName.Trim & "' cannot continue - missing system configuration arguments")

                    abnormallyProcessedCount += 1
                Else
                    ' The restore runs once per run, just before the first school whose
                    ' configuration was read; if every configuration fails, the working control
                    ' database is left as it is, though it is still copied over the backup after
                    ' the loop.
                    If Not controlDatabaseRestored Then
                        If processingEnvironment = "o" Then
                            Dim backupControlPopFile As New FileInfo(getAppDataPath() & "\backup\SASAMSInterfaceControlPOP.mdb")
                            Dim controlPopFile As New FileInfo(getSysConfigPath() & "\SASAMSInterfaceControlPOP.mdb")
                            ' The backup replaces the working database only when the backup exists
                            ' and the working copy is missing or older, so a working file changed
                            ' after the last backup is kept. And and Or do not short-circuit, so
                            ' LastWriteTime is also read for a missing file; FileInfo returns a
                            ' default time for that instead of throwing.
                            If backupControlPopFile.Exists And ((Not controlPopFile.Exists) Or (backupControlPopFile.LastWriteTime > controlPopFile.LastWriteTime)) Then
                                My.Computer.FileSystem.CopyFile(backupControlPopFile.FullName, controlPopFile.FullName, True)
                            End If
                        End If

                        If processingEnvironment = "p" Then
                            Dim backupControlPvcFile As New FileInfo(getAppDataPath() & "\backup\SASAMSInterfaceControlProvince.mdb")
                            Dim controlPvcFile As New FileInfo(getSysConfigPath() & "\SASAMSInterfaceControlProvince.mdb")
                            If backupControlPvcFile.Exists And ((Not controlPvcFile.Exists) Or (backupControlPvcFile.LastWriteTime > controlPvcFile.LastWriteTime)) Then
                                My.Computer.FileSystem.CopyFile(backupControlPvcFile.FullName, controlPvcFile.FullName, True)
                            End If
                        End If

                        If processingEnvironment = "s" Then
                            Dim backupControlSchoolFile As New FileInfo(getAppDataPath() & "\backup\SASAMSInterfaceControlSchool.mdb")
                            Dim controlSchoolFile As New FileInfo(getSysConfigPath() & "\SASAMSInterfaceControlSchool.mdb")
                            If backupControlSchoolFile.Exists And ((Not controlSchoolFile.Exists) Or (backupControlSchoolFile.LastWriteTime > controlSchoolFile.LastWriteTime)) Then
                                My.Computer.FileSystem.CopyFile(backupControlSchoolFile.FullName, controlSchoolFile.FullName, True)
                            End If
                        End If

                        ' Set after the checks whether or not a copy was made, so later schools
                        ' skip the restore.
                        controlDatabaseRestored = True
                    End If

                    ' processSchool also returns True when the database file is missing or when
                    ' transmission fails, so only configuration, interface-creation and
                    ' folder-path problems count as abnormal here.
                    If processSchool(configurationFileName) Then
                        processedCount += 1
                    Else
                        abnormallyProcessedCount += 1

                        ' Only the province environment moves a failed configuration out of the
                        ' folder and deletes its database, so GetFiles does not list that
                        ' configuration on the next run.
                        If processingEnvironment = "p" Then
                            Dim configurationFilePart As String = configurationFileName.Substring(configurationFileName.LastIndexOf("\") + 1)
                            ' Builds the failed-configurations folder as a sibling of the
                            ' configuration folder. For C:\a\cfg\x.xml the last backslash is at 8,
                            ' Substring(0, 7) gives C:\a\cf, cutting at its last backslash gives
                            ' C:\a, and the move target becomes
                            ' C:\a\SASAMSInterfaceProvinceFailedConfigurations\x.xml. This local
                            ' hides the module field configurationFilePath within the block.
                            Dim configurationFilePath As String = configurationFileName.Substring(0, configurationFileName.LastIndexOf("\") - 1)
                            configurationFilePath = configurationFilePath.Substring(0, configurationFilePath.LastIndexOf("\")) & "\SASAMSInterfaceProvinceFailedConfigurations\"
                            My.Computer.FileSystem.MoveFile(configurationFileName, configurationFilePath & configurationFilePart, True)
                            ' xmlArgs(1) still holds this school's database path, since nothing
                            ' between getSchoolConfiguration and here rereads a configuration. A
                            ' file that cannot be deleted now, for example because it is locked,
                            ' is queued for deleteErrorDBs.
                            If My.Computer.FileSystem.FileExists(xmlArgs(1).Trim) Then
                                Try
                                    My.Computer.FileSystem.DeleteFile(xmlArgs(1).Trim)
                                Catch ex As Exception
                                    ErrorDBs.Add(xmlArgs(1).Trim)
                                End Try
                            End If
                        End If

                    End If
                End If
            Next

            ' Set only when the configuration folder held no files at all.
            If Not schoolConfigurationFound Then
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  No configuration files found for school processing")

                Console.WriteLine(dateNow & "  INFO  No configuration files found for school processing")
            End If

            ' After all schools the working control database is copied over its backup with
            ' overwrite, so the next run's restore finds a backup no older than the working copy.
            ' A missing working file makes this copy throw, which the catch below logs after the
            ' school loop has already finished.
            If processingEnvironment = "o" Then
                My.Computer.FileSystem.CopyFile(getSysConfigPath() & "\SASAMSInterfaceControlPOP.mdb",
                                                getAppDataPath() & "\backup\SASAMSInterfaceControlPOP.mdb", True)
            End If
            If processingEnvironment = "p" Then
                My.Computer.FileSystem.CopyFile(getSysConfigPath() & "\SASAMSInterfaceControlProvince.mdb",
                                                getAppDataPath() & "\backup\SASAMSInterfaceControlProvince.mdb", True)
            End If
            If processingEnvironment = "s" Then
                My.Computer.FileSystem.CopyFile(getSysConfigPath() & "\SASAMSInterfaceControlSchool.mdb",
                                                getAppDataPath() & "\backup\SASAMSInterfaceControlSchool.mdb", True)
            End If

            ' Only the abnormal total is echoed to the console; the normal total goes to the
            ' system log alone.
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Processing terminated normally for " & processedCount & " school(s)")

            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Processing terminated abnormally for " & abnormallyProcessedCount & " school(s)")
            Console.WriteLine(dateNow & "  INFO  Processing terminated abnormally for " & abnormallyProcessedCount & " school(s)")

            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Batch processing ended")
            Console.WriteLine(dateNow & "  INFO  Batch processing ended")

            ' Must run before the log is closed, because it writes a line to writestreamSystem for
            ' each file it still cannot delete.
            deleteErrorDBs()

            writestreamSystem.Close()
        Catch ex As Exception
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            ' The null-conditional operator covers a failure while opening the log itself, when
            ' writestreamSystem is still Nothing; the console line is written in either case.
            writestreamSystem?.WriteLine(dateNow & "  ERROR Processing cannot continue - " & ex.Message & ex.StackTrace)
            Console.WriteLine(dateNow & "  ERROR Processing cannot continue - " & ex.Message & ex.StackTrace)

            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem?.WriteLine(dateNow & "  INFO  Batch processing ended")
            Console.WriteLine(dateNow & "  INFO  Batch processing ended")

            writestreamSystem?.Close()

        End Try

        Console.WriteLine()
        Console.WriteLine()
        Console.Write("Press Any Key to Exit...")
        ' Reached after both the normal and the error path, so every run ends by blocking on a key
        ' press.
        Console.ReadKey()

    End Sub

#Region " Support Routines"

    ''' <summary>
    ''' Tries once more to delete each queued database path that still exists; a path removed in the
    ''' meantime is skipped by the existence check, and a second failure is only logged, not queued
    ''' again.
    ''' </summary>
    Public Sub deleteErrorDBs()
        Dim errorFileName As String

        For Each errorFileName In ErrorDBs
            If My.Computer.FileSystem.FileExists(errorFileName) Then
                Try
                    My.Computer.FileSystem.DeleteFile(errorFileName)
                Catch ex As Exception
                    writestreamSystem.WriteLine("Could not remove file : " & errorFileName & " please remove after completion after updated folder.")
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns Object; Main's Not turns the True or False
    ''' back into a Boolean. A ConfigurationPath value other than Nothing, even an empty one, counts
    ''' as found. Any read or parse error is logged to writestreamSystem, which must already be
    ''' open.
    ''' </summary>
    Private Function getConfigurationPath(ByVal configurationFile As String)
        Dim xmlp As SasamsInterfaceXMLProcessor

        Try
            xmlp = New SasamsInterfaceXMLProcessor

            xmlp.createDocument()
            xmlp.getDocument(configurationFile, "sasams")

            configurationFilePath = xmlp.getAnyNodeValue("//ConfigurationPath")
            If Not configurationFilePath Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Processing cannot continue - " & ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills xmlArgs from one school's configuration file, turning each missing node into "" so
    ''' processSchool can call Length and Trim without a Nothing check. The database path is only
    ''' logged here; an empty one is rejected later by processSchool. An exception part-way leaves
    ''' later slots with the previous school's values, but the False result keeps Main from
    ''' processing that school.
    ''' </summary>
    Private Function getSchoolConfiguration(ByVal schoolConfigurationFile As String)
        Dim xmlp As SasamsInterfaceXMLProcessor

        ' Get the database, interface file and transmission settings from the configuration file
        Try
            xmlp = New SasamsInterfaceXMLProcessor

            xmlp.createDocument()
            xmlp.getDocument(schoolConfigurationFile, "sasams")

            ' Slot 0 always receives the fixed environment, so processSchool's empty-argument
            ' check depends only on processingEnvironment.
            xmlArgs(0) = processingEnvironment
            xmlArgs(1) = xmlp.getAnyNodeValue("//DatabasePath")
            If xmlArgs(1) Is Nothing Then
                xmlArgs(1) = ""
            End If
            ' The separator and "Using database" lines mark a school's start in the system log
            ' only when the database file exists; a missing file gets no separator.
            If xmlArgs(1).Length > 0 AndAlso My.Computer.FileSystem.FileExists(xmlArgs(1)) Then
                writestreamSystem.WriteLine("****************************************************************************************************************")
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  Using database '" & xmlArgs(1) & "' specified in configuration file")
            End If
            xmlArgs(2) = xmlp.getAnyNodeValue("//DatabaseUsername")
            If xmlArgs(2) Is Nothing Then
                xmlArgs(2) = ""
            End If
            xmlArgs(3) = xmlp.getAnyNodeValue("//DatabasePassword")
            If xmlArgs(3) Is Nothing Then
                xmlArgs(3) = ""
            End If

            xmlArgs(4) = xmlp.getAnyNodeValue("//InterfaceFilesPath")
            If xmlArgs(4) Is Nothing Then
                xmlArgs(4) = ""
            End If

            xmlArgs(5) = xmlp.getAnyNodeValue("//TransmissionMedium")
            If xmlArgs(5) Is Nothing Then
                xmlArgs(5) = ""
            End If
            xmlArgs(6) = xmlp.getAnyNodeValue("//TransmissionHostURL")
            If xmlArgs(6) Is Nothing Then
                xmlArgs(6) = ""
            End If
            xmlArgs(7) = xmlp.getAnyNodeValue("//TransmissionPort")
            If xmlArgs(7) Is Nothing Then
                xmlArgs(7) = ""
            End If
            xmlArgs(8) = xmlp.getAnyNodeValue("//TransmissionFTPDirectory")
            If xmlArgs(8) Is Nothing Then
                xmlArgs(8) = ""
            End If
            xmlArgs(9) = xmlp.getAnyNodeValue("//TransmissionUsername")
            If xmlArgs(9) Is Nothing Then
                xmlArgs(9) = ""
            End If
            xmlArgs(10) = xmlp.getAnyNodeValue("//TransmissionPassword")
            If xmlArgs(10) Is Nothing Then
                xmlArgs(10) = ""
            End If

            Return True
        Catch ex As Exception
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Processing cannot continue - " & ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only for problems before transmission: a bad environment, missing database or
    ''' folder arguments, an error from createInterface, or an unusable "o" folder path. It opens
    ''' writestream for the school, runs interface creation or the "o" folder check, then
    ''' transmission and, for "p", the feedback sequence check, closing writestream at its normal
    ''' end.
    ''' </summary>
    Private Function processSchool(ByVal schoolConfigurationfile As String)
        processingMessage = Nothing
        schoolStatusId = Nothing

        ' xmlArgs(0) holds the same value as processingEnvironment, so both checks look at the
        ' same string, which must be exactly "o", "p" or "s" in lower case.
        If xmlArgs(0).Length > 0 Then
            If Not (processingEnvironment.Length = 1 And (processingEnvironment = "o" Or processingEnvironment = "p" Or processingEnvironment = "s")) Then
                writestreamSystem.WriteLine(dateNow & "  ERROR Processing for school configuration file '" & schoolConfigurationfile.Trim &
                                        "' cannot continue - the processing environment value '" & processingEnvironment & "' is invalid")
                Return False
            End If
        Else
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Processing for school configuration file '" & schoolConfigurationfile.Trim &
                                        "' cannot continue - missing processing environment argument")
            Return False
        End If

        Dim i As Integer

        ' Create an interface file for each of the resource, learner, prior achievement and teacher sections of the database
        If processingEnvironment <> "o" Then
            ' Both the database path and the interface files folder must be non-empty; the logs,
            ' sent, errors and receiving subfolders used later all live under that folder.
            If xmlArgs(1).Length > 0 And xmlArgs(4).Length > 0 Then
                If Not My.Computer.FileSystem.DirectoryExists(xmlArgs(4).Trim() & "\logs") Then
                    My.Computer.FileSystem.CreateDirectory(xmlArgs(4).Trim() & "\logs")
                End If
                dateNow = Format(Date.Now, "yyyyMMdd_HHmm")
                ' The log name ends in the run's yyyyMMdd_HHmm stamp, and this StreamWriter
                ' constructor replaces an existing file, so a second run within the same minute on
                ' the same folder writes over the earlier log.
                writestream = New StreamWriter(xmlArgs(4).Trim() & "\logs\SASAMSInterfaceSchool_" & dateNow & ".log")

                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestream.WriteLine(dateNow & "  INFO  School processing started using database " & xmlArgs(1))
                Console.WriteLine(dateNow & "  INFO  School processing started using database " & xmlArgs(1))

                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestream.WriteLine(dateNow & "  INFO  Starting interface file processing")
                Console.WriteLine(dateNow & "  INFO  Starting interface file processing")

                ' A missing database file is taken as already processed: no interface is built,
                ' processingMessage and schoolStatusId stay Nothing, transmission sends and
                ' fetches nothing, and the school still counts as processed normally.
                If My.Computer.FileSystem.FileExists(xmlArgs(1)) = False Then
                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                    writestream.WriteLine(dateNow & "  INFO  Database '" & xmlArgs(1) & "' not found - assuming that it's already been processed")
                Else
                    ' createInterface reports through module fields rather than a return value:
                    ' processingMessage on failure, plus emisNumber, schoolStatusId and
                    ' DataFoundForExport.
                    createInterface(xmlArgs(1), xmlArgs(2), xmlArgs(3), xmlArgs(4))
                    ' On failure the per-school log is closed here and the school counts as
                    ' abnormal; nothing is transmitted for it.
                    If Not processingMessage Is Nothing Then
                        dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                        writestream.WriteLine(dateNow & "  ERROR " & processingMessage)
                        writestreamSystem.WriteLine(dateNow & "  ERROR " & processingMessage)
                        Console.WriteLine(dateNow & "  ERROR " & processingMessage)

                        dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                        writestream.WriteLine(dateNow & "  INFO  Interface file processing completed with errors for EMIS " & emisNumber)
                        writestreamSystem.WriteLine(dateNow & "  INFO  Interface file processing completed with errors for EMIS " & emisNumber)
                        writestream.Close()
                        Return False
                    Else
                        ' Finding no data to export is logged but is not an error; processing goes
                        ' on to transmission.
                        If Not DataFoundForExport Then
                            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                            writestream.WriteLine(dateNow & "  INFO  No Data Found For Export, EMIS:  " & emisNumber)
                            writestreamSystem.WriteLine(dateNow & "  INFO  No Data Found For Export, EMIS:  " & emisNumber)
                        End If
                    End If
                End If
            Else
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  ERROR Processing for school configuration file '" & schoolConfigurationfile.Trim &
                                        "' cannot continue - missing school database/file path arguments")
                Return False
            End If

            If processingMessage Is Nothing Then
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestream.WriteLine(dateNow & "  INFO  Interface file processing completed")
                Console.WriteLine(dateNow & "  INFO  Interface file processing completed")
            End If
        Else
            ' The "o" environment reads no database; only the interface files folder is needed,
            ' and the school's identity comes from that folder's name.
            If xmlArgs(4).Length <= 0 Then
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  ERROR Processing for POP configuration file '" & schoolConfigurationfile.Trim &
                                        "' cannot continue - missing file path argument")
                Return False
            End If

            If Not My.Computer.FileSystem.DirectoryExists(xmlArgs(4).Trim() & "\logs") Then
                My.Computer.FileSystem.CreateDirectory(xmlArgs(4).Trim() & "\logs")
            End If
            dateNow = Format(Date.Now, "yyyyMMdd_HHmm")
            writestream = New StreamWriter(xmlArgs(4).Trim() & "\logs\SASAMSInterfacePOP_" & dateNow & ".log")

            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestream.WriteLine(dateNow & "  INFO  School processing started")
            writestreamSystem.WriteLine(dateNow & "  INFO  School processing started")
            Console.WriteLine(dateNow & "  INFO  School processing started")

            ' i is the position of the last backslash, and the path must contain the fixed folder
            ' chain ending in SASAMSInterfacePOPFiles followed by a backslash, so the EMIS folder
            ' has to sit below it. For ...\SASAMSInterfacePOPFiles\123456789 the text after the
            ' last backslash, 123456789, becomes emisNumber; a trailing backslash leaves an empty
            ' name, which CInt then rejects.
            i = xmlArgs(4).ToLower.LastIndexOf("\")
            If i > 0 And xmlArgs(4).Contains("\SASAMSInterface\SASAMSInterfacePOP\SASAMSInterfacePOPFiles\") Then
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestream.WriteLine(dateNow & "  INFO  POP file processing started")

                emisNumber = xmlArgs(4).Substring(i + 1)
                ' Now that an ID based on the EMIS number has been identfied, check that it's a number and has no white spaces
                ' If it is not, the processing cannot continue for this school
                Try
                    ' CInt throws for text that is not a number or does not fit an Integer, and
                    ' the catch treats that as an invalid EMIS folder; i only receives the result.
                    i = CInt(emisNumber)
                Catch ex As Exception
                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                    writestreamSystem.WriteLine(dateNow & "  ERROR The EMIS folder is invalid ")

                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                    writestream.WriteLine(dateNow & "  INFO  POP file processing completed with errors")

                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                    writestream.WriteLine(dateNow & "  INFO  School processing ended")
                    writestreamSystem.WriteLine(dateNow & "  INFO  School processing ended")
                    Console.WriteLine(dateNow & "  INFO  School processing ended")

                    Return False
                End Try
                ' The "o" branch sets status "9" itself, one of the status and environment pairs
                ' the upload and feedback routines accept.
                schoolStatusId = "9"

                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestream.WriteLine(dateNow & "  INFO  POP file processing completed successfully")
            Else
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  ERROR The interface files path is invalid  (POP files must be in pre-created folders)")

                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestream.WriteLine(dateNow & "  INFO  POP file processing completed with errors")

                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestream.WriteLine(dateNow & "  INFO  School processing ended")

                Return False
            End If

        End If

        'Post the interface to the test web site for approval
        dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
        writestream.WriteLine(dateNow & "  INFO  Starting file transmission processing")

        ' Cleared so that only an error raised during transmission is reported below. A
        ' transmission error is logged, yet processSchool still returns True, so Main counts the
        ' school as processed normally.
        processingMessage = Nothing

        ' Arguments map by position: xmlArgs(4) is the folder, 5 the medium, 6 the host, 8 the FTP
        ' directory, 9 and 10 the user name and password, and 7 the port, passed last.
        postFileToTestServer(xmlArgs(4), xmlArgs(5), xmlArgs(6), xmlArgs(8), xmlArgs(9), xmlArgs(10), xmlArgs(7))
        If Not processingMessage Is Nothing Then
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestream.WriteLine(dateNow & "  ERROR " & processingMessage)
            writestreamSystem.WriteLine(dateNow & "  ERROR " & processingMessage)

            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestream.WriteLine(dateNow & "  INFO  File transmission processing completed with errors")
        Else
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestream.WriteLine(dateNow & "  INFO  File transmission processing completed")

            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestream.WriteLine(dateNow & "  INFO  Processing completed successfully for EMIS '" & emisNumber & "', school status '" & schoolStatusId & "', environment '" & processingEnvironment & "'")
        End If

        ' Get the feedback files
        Dim filename As String
        ' Runs only for "p" and only when createInterface built a processor for this school; each
        ' file in the receiving subfolder is parsed as XML and passed to checkTxSequenceNumbers. A
        ' missing receiving folder makes GetFiles throw, which processSchool does not catch, so it
        ' reaches Main's outer catch and ends the run.
        If processingEnvironment = "p" And Not interfaceProcessor Is Nothing Then
            For Each filename In My.Computer.FileSystem.GetFiles(xmlArgs(4) & "\receiving")
                filename = filename.Replace("/", "\")

                xmlp = New SasamsInterfaceXMLProcessor
                xmlp.createDocument()
                xmlp.getDocument(filename, "sasams")
                ' Check the transaction and sequence numbers for all files in all feedback
                interfaceProcessor.checkTxSequenceNumbers(filename, xmlp)
            Next
        End If
        dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
        writestream.WriteLine(dateNow & "  INFO  School processing ended")
        ' Clearing the processor keeps this school's file lists from being picked up by the next
        ' school; writestream is closed last because the lines above still write to it.
        interfaceProcessor = Nothing
        writestream.Close()

        Return True

    End Function

    ''' <summary>
    ''' Builds the interface files through a new processor and checks the EMIS number it reports. An
    ''' empty result string from createInterfaceFiles means success, after which schoolStatusId is
    ''' copied from the processor; a non-empty one is the error text. An EMIS number that fails the
    ''' format checks is only logged on success but is appended to the error text on failure.
    ''' </summary>
    Private Sub createInterface(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String, ByVal filePath As String)

        Dim result As String
        Dim emisPass As Boolean = True

        interfaceProcessor = New SASamsInterfaceProcessor

        ' The system configuration path and environment go along with the trimmed database and
        ' folder paths; user name and password are passed untrimmed.
        result = interfaceProcessor.createInterfaceFiles(getSysConfigPath, databasePath.Trim, databaseUserId, databasePassword, filePath.Trim, processingEnvironment)
        emisNumber = interfaceProcessor.getEmisNumber
        ' For strings, = Nothing is also True for "", so an empty EMIS number returns here.
        ' processingMessage stays unset, so processSchool goes on to transmission, and
        ' schoolStatusId stays unset, so nothing is sent or fetched.
        If emisNumber = Nothing Then
            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Invalid EMIS Number " & emisNumber)
            writestream.WriteLine(dateNow & "  ERROR Invalid EMIS Number " & emisNumber)
            DataFoundForExport = interfaceProcessor.DataFoundForExport
            Return
        End If

        ' A valid EMIS number has exactly nine characters that parse as an Integer and does not
        ' start with "0". For example 123456789 passes, 12345678 fails on length, 012345678 fails
        ' on the leading zero, and 12345678A fails to parse.
        If (emisNumber.Length <> 9) Then
            emisPass = False
        Else
            Dim num As Integer
            If Not (Integer.TryParse(emisNumber, num)) Then
                emisPass = False
            End If
        End If

        If emisNumber.StartsWith("0") Then
            emisPass = False
        End If

        ' schoolStatusId is copied only on success; after a failure it stays Nothing from
        ' processSchool's reset.
        If result = "" Then
            schoolStatusId = interfaceProcessor.getSchoolStatusId
            If Not emisPass Then
                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  ERROR Invalid EMIS Number " & emisNumber)
                writestream.WriteLine(dateNow & "  ERROR Invalid EMIS Number " & emisNumber)
            End If

        Else
            ' The builder's message becomes processingMessage, which makes processSchool log it,
            ' close the school log and return False.
            processingMessage = result
            If Not emisPass Then
                processingMessage = processingMessage & " And invalid EMIS Number " & emisNumber
            End If
        End If

        ' Copied on both the success and the failure path, so processSchool's "no data" check sees
        ' this school's value.
        DataFoundForExport = interfaceProcessor.DataFoundForExport

    End Sub

    ''' <summary>
    ''' Sends the processor's interface files by FTP or HTTP according to postMode, then asks the
    ''' server for feedback and report files belonging to files sent in earlier runs. Any error ends
    ''' the routine early with processingMessage set; files already moved to the sent folder stay
    ''' there.
    ''' </summary>
    Private Sub postFile(ByVal filePath As String, ByVal postMode As String, ByVal serverAddress As String,
                         ByVal rootDirectory As String, ByVal userId As String, ByVal userPassword As String, ByVal serverPort As String)
        Dim ftpProcessor As SASAMSInterfaceVELSANIAPrj.SASAMSInterfaceFTPProcessor

        Dim fileName As String

        Dim i As Integer

        Dim fileEmisNumber As String
        Dim parsedNumber As Integer
        Dim fileTime As String
        Dim fileDate As String

        Dim fileSystemHttpProcessor As SASamsInterfaceHTTPProcessor
        Dim productNamePart As String
        Dim transactionCategory As String
        Dim fileNamePrefix As String

        Dim newlySentFiles As New ArrayList
        Dim fileNameValid As Boolean = True

        ' For "o" a new processor replaces whatever interfaceProcessor held and is given filePath
        ' through createPOPTransmissionRegister, so its file lists, not those from
        ' createInterface, drive the upload below.
        If processingEnvironment = "o" Then
            interfaceProcessor = New SASamsInterfaceProcessor
            interfaceProcessor.createPOPTransmissionRegister(filePath)
        End If
        Dim sentFileCount As Integer = 0
        Dim receivedFileCount As Integer = 0
        Try
            ' Uploads happen only for these four status and environment pairs; for any other pair,
            ' including a Nothing status, the routine goes straight to the feedback step.
            If ((schoolStatusId = "9" And processingEnvironment = "o") Or
                (schoolStatusId = "1" And processingEnvironment = "s") Or
                (schoolStatusId = "7" And processingEnvironment = "p") Or
                (schoolStatusId = "8" And processingEnvironment = "p")) Then

                If postMode = "ftp" Then
                    ' CInt throws for a port that is not a whole number, and the outer catch turns
                    ' that into processingMessage before any file is sent.
                    ftpProcessor = New SASamsInterfaceFTPProcessor(serverAddress.Trim, rootDirectory.Trim, userId.Trim, userPassword.Trim, CInt(serverPort.Trim))
                    For i = 0 To interfaceProcessor.getFileNames.Length - 1
                        If Not (interfaceProcessor.getFilePaths(i) Is Nothing) AndAlso interfaceProcessor.getFilePaths(i).Trim <> "" Then
                            Try
                                ' Login is attempted for each file rather than once; a failed
                                ' login ends the whole routine, leaving the remaining files unsent
                                ' in the interface folder.
                                If (ftpProcessor.Login) Then
                                    ftpProcessor.UploadFile(interfaceProcessor.getFilePaths(i).Trim)
                                    ' Move the file to the sent directory
                                    My.Computer.FileSystem.MoveFile(interfaceProcessor.getFilePaths(i),
                                                                        filePath & "\sent\" & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1), True)


                                    sentFileCount += 1
                                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                    writestream.WriteLine(dateNow & "  INFO  Sent interface file '" & interfaceProcessor.getFilePaths(i) & "' via FTP")

                                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                    writestream.WriteLine(dateNow & "  INFO  Number of interface files sent so far = " & sentFileCount)
                                Else
                                    processingMessage = "FTP login did not succeed for host address '" & serverAddress &
                                           "' port '" & serverPort & "'"
                                    Return
                                End If
                            Catch ex As Exception
                                processingMessage = ex.Message
                                Return
                            End Try
                        End If
                    Next
                ElseIf postMode = "http" Then
                    ' Names are checked first with the same rules as in postFileToTestServer; a
                    ' name that fails is moved to the errors folder and skipped, so one bad name
                    ' does not stop the others.
                    For i = 0 To interfaceProcessor.getFileNames.Length - 1
                        If Not (interfaceProcessor.getFileNames(i) Is Nothing) And Not (interfaceProcessor.getFilePaths(i) Is Nothing) AndAlso
                                (Not (interfaceProcessor.getFileNames(i).Trim = "") And Not (interfaceProcessor.getFilePaths(i).Trim = "")) Then
                            fileNameValid = True

                            Try
                                'Check file names 

                                fileName = interfaceProcessor.getFileNames(i).Trim()

                                fileEmisNumber = fileName.Substring(fileName.IndexOf("_") + 1)
                                fileEmisNumber = fileEmisNumber.Remove(fileEmisNumber.IndexOf("_"))
                                If fileEmisNumber = Nothing Then
                                    fileNameValid = False
                                ElseIf fileEmisNumber = "" Then
                                    fileNameValid = False
                                End If
                                parsedNumber = CInt(fileEmisNumber)


                                transactionCategory = fileName.Substring(fileName.IndexOf("_Tx") + 3)
                                transactionCategory = transactionCategory.Remove(transactionCategory.IndexOf("_"))
                                parsedNumber = CInt(transactionCategory)
                                If Not (fileName.Contains("_" & fileEmisNumber & "_Tx" & transactionCategory & "_")) Then
                                    fileNameValid = False
                                End If


                                fileDate = fileName.Remove(fileName.LastIndexOf("_"))
                                fileDate = fileDate.Substring(fileDate.LastIndexOf("_") + 1)
                                parsedNumber = CInt(fileDate)
                                If Not (fileDate.Length = 8) Then
                                    fileNameValid = False
                                End If

                                fileTime = fileName.Substring(fileName.LastIndexOf("_") + 1)
                                fileTime = fileTime.Remove(fileTime.IndexOf(".xml"))
                                parsedNumber = CInt(fileTime)
                                If Not (fileTime.Length = 4) Then
                                    fileNameValid = False
                                End If

                                If Not (fileName.EndsWith("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml")) Then
                                    fileNameValid = False
                                End If

                                fileNamePrefix = fileName.Remove(fileName.LastIndexOf("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml"))

                                Try
                                    parsedNumber = CInt(fileNamePrefix)
                                    fileNameValid = False
                                Catch exc As Exception

                                End Try

                                If fileNamePrefix.Contains("_") Then
                                    fileNameValid = False
                                End If

                                productNamePart = fileNamePrefix.Replace("Interface", "")
                                If productNamePart = "" Then
                                    fileNameValid = False
                                End If


                            Catch ex As Exception
                                fileNameValid = False
                            End Try

                            If Not fileNameValid Then
                                My.Computer.FileSystem.MoveFile(interfaceProcessor.getFilePaths(i),
                                                                filePath & "\errors\" & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1), True)
                                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                writestream.WriteLine(dateNow & "  ERROR  Invalid file name """ & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1) & """ moved to errors")
                                writestreamSystem.WriteLine(dateNow & "  ERROR  Invalid file name """ & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1) & """ moved to errors")

                                Continue For
                            Else
                                Try

                                    ' Each valid file gets a new HTTP processor for the upload
                                    ' action; the file is moved to sent only after sendFile
                                    ' returns, so a send that throws leaves it in place and ends
                                    ' the routine.
                                    fileSystemHttpProcessor = New SASamsInterfaceHTTPProcessor(serverAddress.Trim, "UpdateFileSystemAction")

                                    fileSystemHttpProcessor.sendFile(userId.Trim, userPassword.Trim, interfaceProcessor.getFileNames(i).Trim,
                                                                        interfaceProcessor.getFilePaths(i).Trim, emisNumber)

                                    My.Computer.FileSystem.MoveFile(interfaceProcessor.getFilePaths(i),
                                                                    filePath & "\sent\" & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1), True)

                                    sentFileCount += 1
                                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                    writestream.WriteLine(dateNow & "  INFO  Sent interface file '" & interfaceProcessor.getFilePaths(i) & "' via HTTP")
                                    writestreamSystem.WriteLine(dateNow & "  INFO  Sent interface file '" & interfaceProcessor.getFilePaths(i) & "' via HTTP")

                                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                    writestream.WriteLine(dateNow & "  INFO  Number of interface files sent so far = " & sentFileCount)

                                    ' Recorded so the feedback loop below skips files uploaded in
                                    ' this call.
                                    newlySentFiles.Add(filePath & "\sent\" & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1))
                                Catch ex As Exception
                                    processingMessage = ex.Message
                                    Return
                                End Try
                            End If
                        End If
                    Next

                Else
                    processingMessage = "The mode of transmission '" & postMode & "' is invalid"
                    Return
                End If
            End If

            Dim processedFileName As String

            ' BinarySearch on an ArrayList assumes sorted order; on an unsorted list it can report
            ' a present path as missing, and that file would then be asked about in the feedback
            ' loop.
            newlySentFiles.Sort()

            ' The fetch set differs from the upload set above: "3" with "p" and "8" with "s" fetch
            ' feedback without uploading, while "8" with "p" uploads without fetching.
            If (schoolStatusId = "9" And processingEnvironment = "o") Or
                (schoolStatusId = "1" And processingEnvironment = "s") Or
                (schoolStatusId = "3" And processingEnvironment = "p") Or
                (schoolStatusId = "7" And processingEnvironment = "p") Or
                (schoolStatusId = "8" And processingEnvironment = "s") Then
                ' Get the feedback files
                For Each filename In My.Computer.FileSystem.GetFiles(filePath & "\sent")
                    filename = filename.Replace("/", "\")

                    ' A path found in the list was uploaded in this call and gets no feedback
                    ' request now; only files from earlier runs are asked about.
                    Dim sentIndex As Integer = newlySentFiles.BinarySearch(filename)
                    If sentIndex >= 0 Then
                        'No need to get feedback just copied over
                        Continue For
                    Else

                        ' This is an old file from prev runs
                        Dim shortFileName As String
                        Dim shortFileNamePrefix As String
                        Try
                            ' Older sent files are parsed with the same name rules as uploads, but
                            ' a name that fails any rule is skipped silently rather than moved, so
                            ' renamed ProcessedFile entries and stray files stay in sent
                            ' untouched.
                            shortFileName = filename.Trim.Substring(filename.LastIndexOf("\") + 1)

                            fileEmisNumber = shortFileName.Substring(shortFileName.IndexOf("_") + 1)
                            fileEmisNumber = fileEmisNumber.Remove(fileEmisNumber.IndexOf("_"))
                            If fileEmisNumber = Nothing Then
                                Continue For
                            ElseIf fileEmisNumber = "" Then
                                Continue For
                            End If
                            parsedNumber = CInt(fileEmisNumber)

                            transactionCategory = shortFileName.Substring(shortFileName.IndexOf("_Tx") + 3)
                            transactionCategory = transactionCategory.Remove(transactionCategory.IndexOf("_"))
                            parsedNumber = CInt(transactionCategory)
                            If Not (shortFileName.Contains("_" & fileEmisNumber & "_Tx" & transactionCategory & "_")) Then
                                Continue For
                            End If

                            fileDate = shortFileName.Remove(shortFileName.LastIndexOf("_"))
                            fileDate = fileDate.Substring(fileDate.LastIndexOf("_") + 1)
                            parsedNumber = CInt(fileDate)
                            If Not (fileDate.Length = 8) Then
                                Continue For
                            End If

                            fileTime = shortFileName.Substring(shortFileName.LastIndexOf("_") + 1)
                            fileTime = fileTime.Remove(fileTime.IndexOf(".xml"))
                            parsedNumber = CInt(fileTime)
                            If Not (fileTime.Length = 4) Then
                                Continue For
                            End If

                            If Not (shortFileName.EndsWith("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml")) Then
                                Continue For
                            End If

                            shortFileNamePrefix = shortFileName.Remove(shortFileName.LastIndexOf("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml"))

                            Try
                                parsedNumber = CInt(shortFileNamePrefix)
                                Continue For
                            Catch exc As Exception

                            End Try

                            If shortFileNamePrefix.Contains("_") Then
                                Continue For
                            End If

                            productNamePart = shortFileNamePrefix.Replace("Interface", "")
                            If productNamePart = "" Then
                                Continue For
                            End If


                        Catch ex As Exception
                            Continue For
                        End Try

                        ' The name must begin with the product part followed by "Interface_". For
                        ' AbcInterface_123456789_Tx2_12345678_1234.xml the prefix is AbcInterface
                        ' and the part Abc, so it qualifies; after a successful fetch it is
                        ' renamed AbcProcessedFile_..., whose part becomes AbcProcessedFile and
                        ' fails this test, so it is not fetched again.
                        If shortFileName.StartsWith(productNamePart & "Interface_") Then
                            fileSystemHttpProcessor = New SASamsInterfaceHTTPProcessor(serverAddress.Trim, "DownloadFileSystemAction")

                            If (fileSystemHttpProcessor.receiveFile(userId.Trim, userPassword.Trim,
                                                                        shortFileName.Replace(productNamePart & "Interface", "LURITSFeedbackFile"), filePath & "\receiving", "sending",
                                                                        emisNumber)) Then

                                ' The sent file is renamed to its ProcessedFile form only when the
                                ' feedback download succeeded, which is what marks it as done for
                                ' later runs.
                                processedFileName = shortFileName.Replace(productNamePart & "Interface", productNamePart & "ProcessedFile")
                                My.Computer.FileSystem.MoveFile(filename, filePath & "\sent\" & processedFileName, True)

                                receivedFileCount += 1
                                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                writestream.WriteLine(dateNow & "  INFO  Received feedback for '" & filename & "'")
                                writestreamSystem.WriteLine(dateNow & "  INFO  Received feedback for '" & filename & "'")

                                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                writestream.WriteLine(dateNow & "  INFO  Number of feedback/report files received so far = " & receivedFileCount)
                            Else

                                writestreamSystem.WriteLine(dateNow & "  INFO  Feedback not available for '" & filename & "'")

                            End If


                            '' Get Report 

                            fileSystemHttpProcessor = New SASamsInterfaceHTTPProcessor(serverAddress.Trim, "DownloadFileSystemAction")

                            ' The report is requested whether or not the feedback arrived, under
                            ' the feedback name with .xml replaced by .txt, and is saved in the
                            ' errors folder; a missing report is not logged.
                            processedFileName = shortFileName.Replace(productNamePart & "Interface", "LURITSFeedbackFile")

                            If (fileSystemHttpProcessor.receiveFile(userId.Trim, userPassword.Trim,
                                                                        processedFileName.Replace(".xml", ".txt"), filePath & "\errors", "sending",
                                                                        emisNumber)) Then

                                receivedFileCount += 1
                                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                writestream.WriteLine(dateNow & "  INFO  Received report for '" & filename & "'")

                                dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                writestream.WriteLine(dateNow & "  INFO  Number of feedback/report files received so far = " & receivedFileCount)

                            End If


                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' An exception not caught above ends the routine with the message, stack trace, user
            ' name, a masked password, the receiving path and the EMIS number in
            ' processingMessage, and writes it to the school log, so writestream must be open.
            processingMessage = ex.Message & ex.StackTrace & " username: " & userId.Trim & " pasword: ********" & " filePath: " & filePath & "\receiving emis: " & emisNumber
            writestream.WriteLine(processingMessage)
        End Try

    End Sub


    ''' <summary>
    ''' Writes only while the system log writer exists and swallows any write error, so a closed or
    ''' failed log does not interrupt the caller.
    ''' </summary>
    Private Sub writeToSystemLog(ByVal line As String)
        If Not (writestreamSystem Is Nothing) Then
            Try
                writestreamSystem.WriteLine(line)
            Catch ex As Exception

            End Try
        End If

    End Sub
#End Region

#Region "File Retrieval And Segregation"

    ''' <summary>
    ''' Maps the environment letter, compared in lower case, to a fixed folder chain under
    ''' CommonApplicationData; any other letter returns Nothing. The backup folder and the
    ''' per-environment application data live below this path.
    ''' </summary>
    Private Function getAppDataPath() As String
        Select Case processingEnvironment.ToLower
            Case "o"
                Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                    "\BralaRel\SASAMSInterface\SASAMSInterfacePOP"
            Case "p"
                Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                    "\BralaRel\SASAMSInterface\SASAMSInterfaceProvince"
            Case "s"
                Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                    "\BralaRel\SASAMSInterface\SASAMSInterfaceSchool"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Adds the environment's control subfolder to the application data path; with "s" the result
    ''' ends in SASAMSInterfaceSchool\ControlSchoolInterface, where the system log, control XML and
    ''' working control database are kept.
    ''' </summary>
    Private Function getSysConfigPath() As String
        Dim appDataPath As String = getAppDataPath()
        Select Case processingEnvironment
            Case "o"
                Return appDataPath & "\ControlPOPInterface"
            Case "p"
                Return appDataPath & "\ControlProvinceInterface"
            Case "s"
                Return appDataPath & "\ControlSchoolInterface"
            ' For an unknown letter getAppDataPath returns Nothing, and concatenating Nothing
            ' yields an empty string, so the result is just \SchoolInterface.
            Case Else
                Return appDataPath & "\SchoolInterface"
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Uploads each interface file through the web service client and then calls
    ''' ReceiveFeedbackFiles for files from earlier runs. A file whose name fails the checks is
    ''' moved to errors; a file the service does not answer "Success" for stays where it is without
    ''' any message; an exception ends the routine before any feedback is fetched.
    ''' </summary>
    Private Sub postFileToTestServer(ByVal filePath As String, ByVal postMode As String, ByVal serverAddress As String,
                                     ByVal rootDirectory As String, ByVal userId As String, ByVal userPassword As String, ByVal serverPort As String)

        Dim fileName As String

        Dim i As Integer

        Dim fileEmisNumber As String
        Dim parsedNumber As Integer
        Dim fileTime As String
        Dim fileDate As String
        Dim newlySentFiles As New ArrayList

        Dim productNamePart As String
        Dim transactionCategory As String
        Dim fileNamePrefix As String
        Dim fileNameValid As Boolean = True
        Dim sentFileCount As Integer = 0
        Dim objService As WCFServiceProcessor
        Dim response As Object
        Try
            ' With processingEnvironment "s", only status "1" lets files upload here. The loop
            ' runs over the length of getFileNames while also indexing getFilePaths, so both lists
            ' must be at least that long.
            If ((schoolStatusId = "9" And processingEnvironment = "o") Or
           (schoolStatusId = "1" And processingEnvironment = "s") Or
           (schoolStatusId = "7" And processingEnvironment = "p") Or
           (schoolStatusId = "8" And processingEnvironment = "p")) Then
                For i = 0 To interfaceProcessor.getFileNames.Length - 1
                    If Not (interfaceProcessor.getFileNames(i) Is Nothing) And Not (interfaceProcessor.getFilePaths(i) Is Nothing) AndAlso
                                (Not (interfaceProcessor.getFileNames(i).Trim = "") And Not (interfaceProcessor.getFilePaths(i).Trim = "")) Then
                        ' fileNameValid stays True only when the name passes every check. False sends
                        ' the file to the errors folder.
                        fileNameValid = True

                        Try
                            'Check file names 

                            fileName = interfaceProcessor.getFileNames(i).Trim()

                            ' For AbcInterface_123456789_Tx2_12345678_1234.xml the text after the
                            ' first underscore, up to the next one, is 123456789. A name with
                            ' fewer than two underscores makes Remove get -1 and throw, and the
                            ' catch marks the name invalid.
                            fileEmisNumber = fileName.Substring(fileName.IndexOf("_") + 1)
                            fileEmisNumber = fileEmisNumber.Remove(fileEmisNumber.IndexOf("_"))
                            If fileEmisNumber = Nothing Then
                                fileNameValid = False
                            ElseIf fileEmisNumber = "" Then
                                fileNameValid = False
                            End If
                            ' The assignment to parsedNumber only forces CInt to throw on a
                            ' non-numeric piece; the catch below then marks the name invalid. The
                            ' same holds for the later CInt calls.
                            parsedNumber = CInt(fileEmisNumber)


                            ' Adding 3 skips the "_Tx" marker, so Tx2_... yields 2. A name without
                            ' _Tx makes IndexOf return -1 and the piece start at index 2 of the
                            ' name, which CInt or the Contains check then rejects.
                            transactionCategory = fileName.Substring(fileName.IndexOf("_Tx") + 3)
                            transactionCategory = transactionCategory.Remove(transactionCategory.IndexOf("_"))
                            parsedNumber = CInt(transactionCategory)
                            If Not (fileName.Contains("_" & fileEmisNumber & "_Tx" & transactionCategory & "_")) Then
                                fileNameValid = False
                            End If


                            ' The date is the piece between the last two underscores, 12345678 in
                            ' the example, and must be eight digits long.
                            fileDate = fileName.Remove(fileName.LastIndexOf("_"))
                            fileDate = fileDate.Substring(fileDate.LastIndexOf("_") + 1)
                            parsedNumber = CInt(fileDate)
                            If Not (fileDate.Length = 8) Then
                                fileNameValid = False
                            End If

                            ' The time is the piece after the last underscore with .xml removed,
                            ' 1234 in the example, and must be four digits long. IndexOf is
                            ' case-sensitive here, so a name ending .XML gives -1, Remove throws,
                            ' and the name is marked invalid.
                            fileTime = fileName.Substring(fileName.LastIndexOf("_") + 1)
                            fileTime = fileTime.Remove(fileTime.IndexOf(".xml"))
                            parsedNumber = CInt(fileTime)
                            If Not (fileTime.Length = 4) Then
                                fileNameValid = False
                            End If

                            ' The rebuilt suffix must end the name, so nothing may follow the
                            ' time; with the checks above this pins the shape
                            ' prefix_EMIS_TxN_date_time.xml.
                            If Not (fileName.EndsWith("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml")) Then
                                fileNameValid = False
                            End If

                            ' Removing the rebuilt suffix leaves the prefix, AbcInterface in the
                            ' example.
                            fileNamePrefix = fileName.Remove(fileName.LastIndexOf("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml"))

                            ' A prefix that parses as a number, such as 12, makes the name
                            ' invalid; normally CInt throws here and the empty catch lets the name
                            ' through.
                            Try
                                parsedNumber = CInt(fileNamePrefix)
                                fileNameValid = False
                            Catch exc As Exception

                            End Try

                            If fileNamePrefix.Contains("_") Then
                                fileNameValid = False
                            End If

                            ' Removing every "Interface" leaves the product part, Abc in the
                            ' example; a prefix of just Interface leaves an empty part and is
                            ' rejected.
                            productNamePart = fileNamePrefix.Replace("Interface", "")
                            If productNamePart = "" Then
                                fileNameValid = False
                            End If


                        Catch ex As Exception
                            fileNameValid = False
                        End Try

                        ' Invalid names are moved to the errors folder with overwrite, replacing
                        ' an older file of the same name there, and the loop goes on to the next
                        ' file.
                        If Not fileNameValid Then
                            My.Computer.FileSystem.MoveFile(interfaceProcessor.getFilePaths(i),
                                                            filePath & "\errors\" & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1), True)
                            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                            writestream.WriteLine(dateNow & "  ERROR  Invalid file name """ & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1) & """ moved to errors")
                            writestreamSystem.WriteLine(dateNow & "  ERROR  Invalid file name """ & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1) & """ moved to errors")

                            Continue For
                        Else
                            Try
                                objService = New WCFServiceProcessor
                                ' The response is an Object compared as a string, ignoring case;
                                ' any other answer, including Nothing, leaves the file in place
                                ' and processingMessage unset.
                                response = objService.UploadFilesToTest(interfaceProcessor.getFileNames(i).Trim,
                                                                    interfaceProcessor.getFilePaths(i).Trim, emisNumber)
                                If (String.Equals(response, "Success", StringComparison.CurrentCultureIgnoreCase)) Then
                                    My.Computer.FileSystem.MoveFile(interfaceProcessor.getFilePaths(i),
                                                                filePath & "\sent\" & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1), True)

                                    sentFileCount += 1
                                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                    writestream.WriteLine(dateNow & "  INFO  Sent interface file '" & interfaceProcessor.getFilePaths(i) & "' via HTTP")
                                    writestreamSystem.WriteLine(dateNow & "  INFO  Sent interface file '" & interfaceProcessor.getFilePaths(i) & "' via HTTP")

                                    dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                                    writestream.WriteLine(dateNow & "  INFO  Number of interface files sent so far = " & sentFileCount)

                                    ' Records the path the file was moved to, so
                                    ' ReceiveFeedbackFiles skips files uploaded in this run. The
                                    ' lookup compares whole path strings, so filePath must be
                                    ' written the way GetFiles reports it for the match to
                                    ' succeed.
                                    newlySentFiles.Add(filePath & "\sent\" & interfaceProcessor.getFilePaths(i).Trim.Substring(interfaceProcessor.getFilePaths(i).LastIndexOf("\") + 1))

                                End If

                            Catch ex As Exception
                                processingMessage = ex.Message
                                Return
                            End Try
                        End If
                    End If
                Next
            End If

            ' BinarySearch in ReceiveFeedbackFiles needs the list sorted with the same default
            ' comparer.
            newlySentFiles.Sort()

            ' Called even when nothing was uploaded, because ReceiveFeedbackFiles applies its own
            ' status check.
            ReceiveFeedbackFiles(newlySentFiles, filePath)
        Catch ex As Exception
            ' Exceptions from ReceiveFeedbackFiles, such as GetFiles failing on a missing sent
            ' folder, also end up here as processingMessage.
            processingMessage = ex.Message & ex.StackTrace & " username: " & userId.Trim & " pasword: ********" & " filePath: " & filePath & "\receiving emis: " & emisNumber
            writestream.WriteLine(processingMessage)
        End Try

    End Sub
    ''' <summary>
    ''' Asks the web service once for all feedback of the current EMIS number, then walks the sent
    ''' folder and, for each file from an earlier run whose name fits the pattern, saves its
    ''' feedback to receiving and its report to errors. A sent file whose feedback was saved is
    ''' renamed to its ProcessedFile form so later runs skip it; one without feedback keeps its name
    ''' and is asked about again next run.
    ''' </summary>
    Private Sub ReceiveFeedbackFiles(ByVal newlySentFiles As ArrayList, ByVal filePath As String)
        Dim fileName As String

        Dim fileEmisNumber As String
        Dim parsedNumber As Integer
        Dim fileTime As String
        Dim fileDate As String

        Dim receivedFileName As String
        Dim productNamePart As String
        Dim transactionCategory As String
        Dim objService As New WCFServiceProcessor
        Dim transactionFilesFeedback As Object
        Dim receivedFileCount As Integer
        Dim processedFileName As String

        ' The same five fetch pairs as in postFile; with processingEnvironment "s", statuses "1"
        ' and "8" both lead to a fetch.
        If (schoolStatusId = "9" And processingEnvironment = "o") Or
        (schoolStatusId = "1" And processingEnvironment = "s") Or
        (schoolStatusId = "3" And processingEnvironment = "p") Or
        (schoolStatusId = "7" And processingEnvironment = "p") Or
        (schoolStatusId = "8" And processingEnvironment = "s") Then
            ' One service call covers the whole folder; every file below is matched against this
            ' single result instead of calling the service per file.
            transactionFilesFeedback = objService.ReceiveAllFeedbackFiles(emisNumber)
            ' A Nothing result ends the routine with nothing renamed, so those sent files are
            ' asked about again on the next run.
            If transactionFilesFeedback Is Nothing Then
                writestream.WriteLine(dateNow & "  INFO  Received feedback for EMIS '" & emisNumber & "'")
                Return
            End If
            ' Get the feedback files
            For Each fileName In My.Computer.FileSystem.GetFiles(filePath & "\sent")
                fileName = fileName.Replace("/", "\")

                Dim sentIndex As Integer = newlySentFiles.BinarySearch(fileName)
                If sentIndex >= 0 Then
                    'No need to get feedback just copied over
                    Continue For
                Else

                    ' This is an old file from prev runs
                    Dim shortFileName As String
                    Dim fileNamePrefix As String
                    Try
                        ' Names are parsed with the same rules as uploads; any failed rule or
                        ' exception skips the file silently, leaving it in sent unchanged.
                        shortFileName = fileName.Trim.Substring(fileName.LastIndexOf("\") + 1)

                        fileEmisNumber = shortFileName.Substring(shortFileName.IndexOf("_") + 1)
                        fileEmisNumber = fileEmisNumber.Remove(fileEmisNumber.IndexOf("_"))
                        If fileEmisNumber = Nothing Then
                            Continue For
                        ElseIf fileEmisNumber = "" Then
                            Continue For
                        End If
                        parsedNumber = CInt(fileEmisNumber)

                        transactionCategory = shortFileName.Substring(shortFileName.IndexOf("_Tx") + 3)
                        transactionCategory = transactionCategory.Remove(transactionCategory.IndexOf("_"))
                        parsedNumber = CInt(transactionCategory)
                        If Not (shortFileName.Contains("_" & fileEmisNumber & "_Tx" & transactionCategory & "_")) Then
                            Continue For
                        End If

                        fileDate = shortFileName.Remove(shortFileName.LastIndexOf("_"))
                        fileDate = fileDate.Substring(fileDate.LastIndexOf("_") + 1)
                        parsedNumber = CInt(fileDate)
                        If Not (fileDate.Length = 8) Then
                            Continue For
                        End If

                        fileTime = shortFileName.Substring(shortFileName.LastIndexOf("_") + 1)
                        fileTime = fileTime.Remove(fileTime.IndexOf(".xml"))
                        parsedNumber = CInt(fileTime)
                        If Not (fileTime.Length = 4) Then
                            Continue For
                        End If

                        If Not (shortFileName.EndsWith("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml")) Then
                            Continue For
                        End If

                        fileNamePrefix = shortFileName.Remove(shortFileName.LastIndexOf("_" & fileEmisNumber & "_Tx" & transactionCategory & "_" & fileDate & "_" & fileTime & ".xml"))

                        Try
                            parsedNumber = CInt(fileNamePrefix)
                            Continue For
                        Catch exc As Exception

                        End Try

                        If fileNamePrefix.Contains("_") Then
                            Continue For
                        End If

                        productNamePart = fileNamePrefix.Replace("Interface", "")
                        If productNamePart = "" Then
                            Continue For
                        End If


                    Catch ex As Exception
                        Continue For
                    End Try

                    ' A prefix InterfaceXyz also yields the part Xyz, but the name does not start
                    ' with XyzInterface_, so this test skips it.
                    If shortFileName.StartsWith(productNamePart & "Interface_") Then

                        ' The expected feedback name swaps the prefix for the fixed feedback
                        ' prefix and keeps the rest, so for
                        ' AbcInterface_123456789_Tx2_12345678_1234.xml it ends in
                        ' _123456789_Tx2_12345678_1234.xml, and it is written to the receiving
                        ' subfolder.
                        receivedFileName = shortFileName.Replace(productNamePart & "Interface", "LURITSFeedbackFile")
                        If (ReceiveFeedbackFile(receivedFileName, IO.Path.Combine(filePath, "receiving"), productNamePart, transactionFilesFeedback)) Then
                            ' Renaming to the ProcessedFile form within sent marks the file as
                            ' done; MoveFile with overwrite replaces an earlier file of that name.
                            processedFileName = shortFileName.Replace(productNamePart & "Interface", productNamePart & "ProcessedFile")
                            My.Computer.FileSystem.MoveFile(fileName, filePath & "\sent\" & processedFileName, True)

                            receivedFileCount += 1
                            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                            writestream.WriteLine(dateNow & "  INFO  Received feedback for '" & fileName & "'")
                            writestreamSystem.WriteLine(dateNow & "  INFO  Received feedback for '" & fileName & "'")

                            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                            writestream.WriteLine(dateNow & "  INFO  Number of feedback/report files received so far = " & receivedFileCount)
                        Else

                            writestreamSystem.WriteLine(dateNow & "  INFO  Feedback not available for '" & fileName & "'")

                        End If


                        '' Get Report 


                        processedFileName = shortFileName.Replace(productNamePart & "Interface", "LURITSFeedbackFile")

                        ' The report shares the feedback name with .txt in place of .xml, is saved
                        ' to errors, and is looked for whether or not the feedback was found;
                        ' receivedFileCount counts feedback and reports together.
                        receivedFileName = processedFileName.Replace(".xml", ".txt")
                        If (ReceiveFeedbackFile(receivedFileName, IO.Path.Combine(filePath, "errors"), productNamePart, transactionFilesFeedback)) Then

                            receivedFileCount += 1
                            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                            writestream.WriteLine(dateNow & "  INFO  Received report for '" & fileName & "'")

                            dateNow = Format(Date.Now, "yyyy/MM/dd HH:mm")
                            writestream.WriteLine(dateNow & "  INFO  Number of feedback/report files received so far = " & receivedFileCount)

                        End If


                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Walks the FeedbackFiles collection of the service result through late binding, which needs
    ''' Option Strict off, and writes the first entry whose FileName matches, ignoring case, into
    ''' FilePath. It returns False when nothing matches and also on any exception, such as a result
    ''' without those members or a failed write, so callers cannot tell a missing file from an
    ''' error.
    ''' </summary>
    Private Function ReceiveFeedbackFile(ByVal FileName As String, ByVal FilePath As String, ByVal ProductName As String, ByVal transactionFilesFeedback As Object) As Boolean
        Try

            For Each feedFile In transactionFilesFeedback.FeedbackFiles
                If (String.Equals(feedFile.FileName, FileName, StringComparison.InvariantCultureIgnoreCase)) Then
                    ' File.WriteAllBytes creates or replaces the file, so feedback fetched again
                    ' overwrites the earlier copy; a missing target folder makes it throw, which
                    ' returns False.
                    IO.File.WriteAllBytes(IO.Path.Combine(FilePath, FileName), feedFile.Content)
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
