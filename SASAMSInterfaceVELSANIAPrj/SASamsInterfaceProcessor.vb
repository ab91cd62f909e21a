' Reads school identity values from the General_Info table of a school database and lists the
' files waiting in a sending folder, exposing the results through read-only properties. Each
' lookup opens a connection with requestConnection, runs one query through getRows, reads the
' first row of the first table in ds, and calls releaseConnection on every normal return.
' createPOPTransmissionRegister fills fileNames and filePaths in step, so index i of one belongs
' to index i of the other. The getters only return what the last call stored, so the matching
' retrieve or register method must run first.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.DateAndTime
Imports System.IO
Imports System.Reflection.Assembly
Imports System.Globalization.CultureInfo
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.OleDb.OleDbConnection
Imports TaskScheduler
Imports System.CodeDom
Imports System.Collections.Generic

Partial Public Class SASamsInterfaceProcessor
#Region "Private Data Members"

    Private dbConnection As OleDbConnection
    Private dbSystemConnection As OleDbConnection
    Private daSystem As OleDbDataAdapter
    Private da As OleDbDataAdapter
    Private setSequenceDate As DateTime

    Private dsSystem As DataSet
    Private ds As DataSet
    Private dsPrevious As DataSet
    Private dsPreviousPrevious As DataSet
    Private dsPreviousPreviousPrevious As DataSet
    Private dsAnaMarks As DataSet


    Private writestream As StreamWriter
    Private rejectedListOfLearnersStream As StreamWriter
    Private rejectedListOfPersonnelStream As StreamWriter

    Private deploymentDate As DateTime
    Private schoolDatabaseDeploymentDate As DateTime
    Private schoolDatabaseExtractionDate As DateTime
    Private schoolDatabaseFeedbackDate As DateTime

    Private deploymentCode As String
    Private schoolDatabaseDeploymentCode As String
    ''' <summary>
    ''' Holds the text of the most recent query; each lookup overwrites it before calling getRows.
    ''' </summary>
    Private sql As String
    Private correctionReportPath As String
    Private rejectedLearnersReportPath As String
    Private rejectedPersonnelReportPath As String
    Private correctionReportDateTimeCreated As String
    Private fileName As String
    Private sequenceNumber As String
    Private provinceId As String
    Private schoolStatusId As String
    Private environment As String
    Private emisNumber As String
    Private districtName As String
    Private problemHeaderType As String
    Private sendingPath As String
    Private configBase As String
    Private tsIncludesANA As String

    Private runAgainPosition As Integer
    Private xmlp As SASamsInterfaceXMLProcessor

    Private rootNode As Object
    Private headerNode As Object
    Private nextHeaderChildNode As Object
    Private topHeaderNode As Object

    Private topLayoutNode0 As Object
    Private topLayoutNode1 As Object
    Private nextLayoutNode1 As Object
    Private topLayoutNode2 As Object
    Private nextLayoutNode2 As Object
    Private topLayoutNode3 As Object
    Private nextLayoutNode3 As Object

    Private trailerNode As Object
    Private nextTrailerChildNode As Object
    Private topTrailerNode As Object

    Private splitString() As String

    Private extractInterfaceFiles As Boolean
    Private runAgain As Boolean
    Private runAgainDate As Boolean
    Private updateFeedbackFiles As Boolean
    Private checkForTxSequenceReset As Boolean
    Private schoolDatabaseExtractionFlag As Boolean
    Private schoolDatabaseFeedbackFlag As Boolean
    Private schoolDatabaseRecoveryMode1 As Boolean
    Private schoolDatabaseRecoveryMode2 As Boolean
    Private schoolDatabaseRecoveryMode3 As Boolean
    Private staffFields As Boolean

    Private _dataFoundForExport As Boolean

#End Region

#Region "Public Data Members"

    ''' <summary>
    ''' Returns the array reference itself rather than a copy, so a caller that changes an element
    ''' changes the stored list; createPOPTransmissionRegister fills it.
    ''' </summary>
    Public ReadOnly Property getFileNames() As String()
        Get
            Return fileNames
        End Get
    End Property

    Public ReadOnly Property getFilePaths() As String()
        Get
            Return filePaths
        End Get
    End Property

    ''' <summary>
    ''' Holds the trimmed EmisCode after a successful retrieveEmisNumber; a failed call leaves any
    ''' earlier value in place.
    ''' </summary>
    Public ReadOnly Property getEmisNumber() As String
        Get
            Return emisNumber
        End Get
    End Property

    Public ReadOnly Property getDistrictName() As String
        Get
            Return districtName
        End Get
    End Property

    Public ReadOnly Property getSchoolStatusId() As String
        Get
            Return schoolStatusId
        End Get
    End Property

    Public ReadOnly Property DataFoundForExport() As Boolean
        Get
            Return _dataFoundForExport
        End Get
    End Property

#End Region

#Region "GetSchoolInformation"
    ''' <summary>
    ''' Returns True only when General_Info has at least one row and that first row's EmisCode is a
    ''' non-blank string, which is then stored trimmed in emisNumber. No rows, a null or DBNull
    ''' value, an all-space value, or any exception gives False. Only the first row is read even if
    ''' the table holds several.
    ''' </summary>
    Public Function retrieveEmisNumber(ByVal databasePath As String, _
                                       ByVal databaseUserId As String, _
                                       ByVal databasePassword As String) As Boolean
        Dim valueData As Object

        Try
            requestConnection(databasePath, databaseUserId, databasePassword)

            sql = "select EmisCode from General_Info"

            getRows(sql)

            If ds.Tables(0).Rows.Count > 0 Then
                valueData = ds.Tables(0).Rows(0).Item("EmisCode")

                ' Or evaluates both tests rather than short-circuiting, which does no harm here
                ' because neither Is comparison can throw.
                If (valueData Is Nothing Or valueData Is DBNull.Value) Then
                    releaseConnection()
                    Return False
                Else
                    emisNumber = CType(valueData, String)
                    If emisNumber.Trim = "" Then
                        releaseConnection()
                        Return False
                    Else
                        emisNumber = emisNumber.Trim
                    End If

                End If

                releaseConnection()
                Return True
            Else
                releaseConnection()
                Return False
            End If

        Catch ex As Exception
            ' The guard skips releaseConnection when the failure came before any connection object
            ' existed.
            If Not dbConnection Is Nothing Then releaseConnection()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike retrieveEmisNumber, this treats a missing or blank district as success: no rows or an
    ''' all-space value still return True, and only a null or DBNull value or an exception gives
    ''' False. The value is stored untrimmed, so " East " stays " East ".
    ''' </summary>
    Public Function retrieveDistrictName(ByVal databasePath As String, _
                                         ByVal databaseUserId As String, _
                                         ByVal databasePassword As String) As Boolean
        Dim valueData As Object

        Try
            requestConnection(databasePath, databaseUserId, databasePassword)

            sql = "select District from General_Info"

            getRows(sql)

            If ds.Tables(0).Rows.Count > 0 Then
                valueData = ds.Tables(0).Rows(0).Item("District")

                If (valueData Is Nothing Or valueData Is DBNull.Value) Then
                    releaseConnection()
                    Return False
                Else
                    districtName = CType(valueData, String)
                    If districtName.Trim = "" Then
                        releaseConnection()
                        ' A blank name is kept in districtName exactly as read, so callers may see
                        ' spaces rather than an empty string.
                        Return True
                    End If

                End If

                releaseConnection()
                Return True
            Else
                ' No rows leaves districtName at whatever an earlier call stored, or Nothing if
                ' none did.
                releaseConnection()
                Return True
            End If

        Catch ex As Exception
            If Not dbConnection Is Nothing Then releaseConnection()
            Return False
        End Try
    End Function
#End Region

#Region "ProcessTransmissionRegister"
    ''' <summary>
    ''' Takes the base folder and reads only the files directly inside its sending subfolder; a
    ''' missing folder makes GetFiles throw, and nothing here catches it.
    ''' </summary>
    Public Sub createPOPTransmissionRegister(ByVal filePath As String)

        Dim countFiles As Integer
        Dim counter As Integer
        Dim pathFile As String
        Dim sendingFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

        ' The folder is listed once, so the arrays are sized from the same set of files the loop
        ' sees.
        sendingFiles = My.Computer.FileSystem.GetFiles(filePath & "\sending")
        countFiles = sendingFiles.Count

        ' With no files the arrays become empty.
        ReDim fileNames(countFiles - 1)
        ReDim filePaths(countFiles - 1)
        counter = 0
        For Each pathFile In sendingFiles
            ' Forward slashes become backslashes so LastIndexOf finds the final separator
            ' whichever form the path uses.
            pathFile = pathFile.Replace("/", "\")
            ' The name is everything after the last backslash: for C:\data\sending\abc.xml,
            ' LastIndexOf gives 15, so the substring starts at 16 and the stored name is abc.xml.
            fileNames.SetValue(pathFile.Trim.Substring(pathFile.LastIndexOf("\") + 1), counter)
            ' The full normalised path goes in the same slot as its name, keeping the two arrays
            ' aligned by counter.
            filePaths.SetValue(pathFile, counter)
            counter = counter + 1
        Next
    End Sub
#End Region

End Class
