' Reads learner records out of an already loaded XML file and inserts each one as a row of
' Learner_Info through a single reusable OleDb insert command held on the shared data adapter. The
' shared XML helper finds the type 2 Record elements, and coded values in each record are turned
' into the texts or numbers the table stores before the row is written. If the same file also
' lists extra-curricular activities for a learner, one ExtraMural row is written for that learner,
' keyed by the highest Learner_Info ID. The shared connection is opened and closed around that
' ExtraMural insert, so the order of those calls matters to the next learner's insert. A file with
' no learner record set is moved to the errors folder instead.
Imports System.Xml
Imports SASAMSInterfaceHelpers
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.ServiceModel
Imports System.IO
Imports System.Xml.XPath
Partial Public Class SASamsInterfaceProcessor


    ''' <summary>
    ''' Walks every learner record in the loaded XML document, one insert per record. foundFile is
    ''' used only to move a rejected file. The document has already been loaded into xmlp and
    ''' dbConnection is already open when this runs, since the first insert executes on it directly.
    ''' </summary>
    Private Sub ImportLearnerRecords(ByVal foundFile As String)

        ' examine the incoming learner file and synchronise what we find there into our System
        ' ----------------- first variable setup

        Dim activityNodes As XmlNodeList
        ' Holds each field while it is mapped, so it carries a string, an integer or DBNull
        ' depending on the branch taken. It is later reused for the new learner's ID.
        Dim tmp As Object
        Dim todaysDate As Date
        Dim extraMuralCmd As OleDbCommand
        Dim activityIndex As Integer
        ' Taken once, so every row written from one file carries the same update timestamp.
        todaysDate = Date.Now

        ' ----------------- then database setup
        da.InsertCommand = New OleDbCommand("" _
           & "insert into Learner_Info " _
           & "(LuritsNumber,SName,FName,SecondName,ThirdName,Citizenship,IDNo,NameDiacritics,BirthDate,Race,Gender" _
           & ",Address1,Address2,Address3,AddressCode,DeceasedParent,PreviousPlacementofSchool,PreviousSchoolProvince,CountryResidence,FirstProvince" _
           & ",Boarder,SGRegister,SGReceive,PSNP,LSENDisabilities,HomeLanguage,OtherHomeLanguage,InstructionLanguage,OtherTeachingLanguage" _
           & ",PreferredLanguage,OtherPreferredLanguage,TheDate,AccessionNo,Grade,LSENStatus,OtherLanguage" _
           & ",TSSentFileName,TSStatusFlag,TSDateLastUpdate,TSLastUpdatedBy)VALUES(@LearnerNumber" _
           & ",@LearnerSurname,@LearnerName1,@LearnerName2,@LearnerName3,@ImmigrantID,@NationalIDNo,@NameDiacriticsID,@BirthDate,@PopulationGroupID,@GenderID" _
           & ",@Address1,@Suburb,@TownCityID,@PostalCode,@OrphanID,@AtSchoolLastYearID,@PreviousProvinceID,@OtherCountryID,@FirstProvinceID" _
           & ",@BoarderID,@SocialGrantRegisterID,@SocialGrantReceiveID,@NutritionProgrammeID,@BarriersToLearningID,@HomeLanguageID" _
           & ",@OtherHomeLanguage,@LanguageTeachingLearningID,@OtherTeachingLanguage,@PreferredLanguageID,@OtherPreferredLanguage,@DateRegistered" _
           & ",@AccessionNo,@GradeID,@SNEStatusID,@OtherLanguage" _
           & ",@TSSentFileName,@TSStatusFlag,@TSDateLastUpdate,@TSLastUpdatedBy)" _
           & "", Me.dbConnection)


        ' ----------------- now do the actual syncing of our file
        Dim learnerRecordList As XmlNodeList
        ' Picks every Record element whose type attribute is "2", wherever it sits in the
        ' document.
        learnerRecordList = xmlp.getAnyNodeSet("//Record[@type=""2""]")
        ' With no learner set the file cannot be processed. The command is disposed here because
        ' the normal disposal at the end of the loop is never reached.
        If learnerRecordList Is Nothing Then
            ' an invalid file issue here  - move this one to the error folder and abort this file
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            da.InsertCommand.Dispose()
            Exit Sub
        End If
        ' OleDb binds parameters by position and ignores their names. Every parameter added in
        ' this loop, whether directly or through AddNodeAsParam, must therefore follow the order
        ' of the VALUES list above. Moving or dropping one shifts every later column.
        For Each learnerRecord As XmlElement In learnerRecordList
            AddNodeAsParam(da.InsertCommand, "@LearnerNumber", "./LearnerNumber", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@LearnerSurname", "./LearnerSurname", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@LearnerName1", "./LearnerName1", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@LearnerName2", "./LearnerName2", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@LearnerName3", "./LearnerName3", learnerRecord, OleDb.OleDbType.VarChar)
            tmp = xmlp.getAnyNodeValueInNodeSet("./ImmigrantID", learnerRecord)
            ' Only "1" marks an immigrant. "0", any other code or an empty value are all stored as
            ' SA Citizen.
            Select Case tmp
                Case "0"
                    tmp = "SA Citizen"
                Case "1"
                    tmp = "Immigrant"
                Case Else
                    tmp = "SA Citizen"
            End Select
            da.InsertCommand.Parameters.Add("@ImmigrantID", OleDbType.VarChar).Value = tmp

            AddNodeAsParam(da.InsertCommand, "@NationalIDNo", "./NationalIDNo", learnerRecord, OleDb.OleDbType.VarChar)
            tmp = xmlp.getAnyNodeValueInNodeSet("./NameDiacriticsID", learnerRecord)
            ' The diacritics flag becomes Y only for "1". Everything else is stored as N.
            Select Case tmp
                Case "0"
                    tmp = "N"
                Case "1"
                    tmp = "Y"
                Case Else
                    tmp = "N"
            End Select
            da.InsertCommand.Parameters.Add("@NameDiacriticsID", OleDbType.VarChar).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@BirthDate", "./BirthDate", learnerRecord, OleDb.OleDbType.Date)
            tmp = xmlp.getAnyNodeValueInNodeSet("./PopulationGroupID", learnerRecord)
            ' Codes 1 to 4 become population group names. Any other code is stored as a database
            ' null rather than a default.
            Select Case tmp
                Case "1"
                    tmp = "African/Black"
                Case "2"
                    tmp = "Coloured"
                Case "3"
                    tmp = "Asian/Indian"
                Case "4"
                    tmp = "White"
                Case Else
                    tmp = Convert.DBNull
            End Select
            da.InsertCommand.Parameters.Add("@PopulationGroupID", OleDbType.VarChar).Value = tmp
            tmp = xmlp.getAnyNodeValueInNodeSet("./GenderID", learnerRecord)
            ' records "1" "2"
            Select Case tmp
                Case "1"
                    tmp = "Male"
                Case "2"
                    tmp = "Female"
                Case Else
                    tmp = Convert.DBNull
            End Select
            da.InsertCommand.Parameters.Add("@GenderID", OleDbType.VarChar).Value = tmp
            ' Builds the first address line from two separate nodes joined by a space. For
            ' example, 12 and Main Road give "12 Main Road".
            tmp = xmlp.getAnyNodeValueInNodeSet("./StreetNo", learnerRecord) & " " & xmlp.getAnyNodeValueInNodeSet("./StreetName", learnerRecord)
            da.InsertCommand.Parameters.Add("@Address1", OleDbType.VarChar).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@Suburb", "./Suburb", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@TownCityID", "./TownCityID", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@PostalCode", "./PostalCode", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@OrphanID", "./OrphanID", learnerRecord, OleDb.OleDbType.VarChar)


            tmp = xmlp.getAnyNodeValueInNodeSet("./AtSchoolLastYearID", learnerRecord)
            ' Only an explicit "0" gives "2". Any other value, including a missing node, gives
            ' "1".
            Select Case tmp
                Case "0"
                    tmp = "2"
                Case Else
                    tmp = "1"
            End Select
            'This is where a boolean value is required in a text field.
            da.InsertCommand.Parameters.Add("@AtSchoolLastYearID", OleDbType.VarChar).Value = tmp

            tmp = xmlp.getAnyNodeValueInNodeSet("./PreviousProvinceID", learnerRecord)
            ' Codes 1 to 9 and 99 map to province names. Any other code is stored as null.
            Select Case tmp
                Case "1"
                    tmp = "Western Cape"
                Case "2"
                    tmp = "Eastern Cape"
                Case "3"
                    tmp = "Northern Cape"
                Case "4"
                    tmp = "Free State"
                Case "5"
                    tmp = "KwaZulu Natal"
                Case "6"
                    tmp = "North West"
                Case "7"
                    tmp = "Gauteng"
                Case "8"
                    tmp = "Mpumalanga"
                Case "9"
                    tmp = "Limpopo"
                Case "99"
                    tmp = "National"
                Case Else
                    tmp = Convert.DBNull
            End Select
            da.InsertCommand.Parameters.Add("@PreviousProvinceID", OleDbType.VarChar).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@OtherCountryID", "./OtherCountryID", learnerRecord, OleDb.OleDbType.VarChar)

            tmp = xmlp.getAnyNodeValueInNodeSet("./FirstProvinceID", learnerRecord)
            ' Flips the flag, so "1" is stored as "0" and "0" as "1". A missing or unknown value
            ' is stored as "1".
            Select Case tmp
                Case "1"
                    tmp = "0"
                Case "0"
                    tmp = "1"
                Case Else
                    tmp = "1" 'Defaults to yes.
            End Select
            da.InsertCommand.Parameters.Add("@FirstProvinceID", OleDbType.VarChar).Value = tmp

            tmp = xmlp.getAnyNodeValueInNodeSet("./BoarderID", learnerRecord)
            ' Only code "1" marks a boarder. Code "3" and every other value are stored as "0".
            Select Case tmp
                Case "3"
                    tmp = "0"
                Case "1"
                    tmp = "1"
                Case Else
                    tmp = "0"
            End Select
            da.InsertCommand.Parameters.Add("@BoarderID", OleDbType.VarChar).Value = tmp
            tmp = xmlp.getAnyNodeValueInNodeSet("./SocialGrantRegisterID", learnerRecord)
            ' "0" and "1" pass through as numbers. Any other value falls back to zero.
            Select Case tmp
                Case "0"
                    tmp = 0
                Case "1"
                    tmp = 1
                Case Else
                    tmp = "0"
            End Select
            da.InsertCommand.Parameters.Add("@SocialGrantRegisterID", OleDbType.VarChar).Value = tmp
            tmp = xmlp.getAnyNodeValueInNodeSet("./SocialGrantReceiveID", learnerRecord)
            ' Codes "0" and "1" become the integers 0 and 1. Everything else is stored as null.
            Select Case tmp
                Case "0"
                    tmp = 0
                Case "1"
                    tmp = 1
                Case "0"
                    tmp = 2
                Case Else
                    tmp = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@SocialGrantReceiveID", OleDbType.Integer).Value = tmp
            tmp = xmlp.getAnyNodeValueInNodeSet("./NutritionProgrammeID", learnerRecord)
            ' Uses the same mapping as the social grant receive field: 0 and 1 are kept and
            ' anything else becomes null.
            Select Case tmp
                Case "0"
                    tmp = 0
                Case "1"
                    tmp = 1
                Case "0"
                    tmp = 2
                Case Else
                    tmp = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@NutritionProgrammeID", OleDbType.Integer).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@BarriersToLearningID", "./BarriersToLearningID", learnerRecord, OleDb.OleDbType.VarChar)
            tmp = xmlp.getAnyNodeValueInNodeSet("./HomeLanguageID", learnerRecord)
            ' Reorders the incoming language codes into the local numbering. For example, "5"
            ' becomes 4 and "4" becomes 8. Codes 1 to 3, 12 and 13 keep their value, and any
            ' unknown code is stored as 13.
            Select Case tmp
                Case "1"
                    tmp = 1
                Case "2"
                    tmp = 2
                Case "3"
                    tmp = 3
                Case "5"
                    tmp = 4
                Case "9"
                    tmp = 5
                Case "10"
                    tmp = 6
                Case "11"
                    tmp = 7
                Case "4"
                    tmp = 8
                Case "8"
                    tmp = 9
                Case "7"
                    tmp = 10
                Case "6"
                    tmp = 11
                Case "12"
                    tmp = 12
                Case "13"
                    tmp = 13
                Case Else
                    tmp = 13
            End Select
            da.InsertCommand.Parameters.Add("@HomeLanguageID", OleDbType.Integer).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@OtherHomeLanguage", "./OtherHomeLanguage", learnerRecord, OleDb.OleDbType.VarChar)
            tmp = xmlp.getAnyNodeValueInNodeSet("./LanguageTeachingLearningID", learnerRecord)
            ' Uses the same language mapping as the home language, so the three language fields
            ' share one numbering.
            Select Case tmp
                Case "1"
                    tmp = 1
                Case "2"
                    tmp = 2
                Case "3"
                    tmp = 3
                Case "5"
                    tmp = 4
                Case "9"
                    tmp = 5
                Case "10"
                    tmp = 6
                Case "11"
                    tmp = 7
                Case "4"
                    tmp = 8
                Case "8"
                    tmp = 9
                Case "7"
                    tmp = 10
                Case "6"
                    tmp = 11
                Case "12"
                    tmp = 12
                Case "13"
                    tmp = 13
                Case Else
                    tmp = 13

            End Select
            da.InsertCommand.Parameters.Add("@LanguageTeachingLearningID", OleDbType.Integer).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@OtherTeachingLanguage", "./OtherTeachingLanguage", learnerRecord, OleDb.OleDbType.VarChar)

            tmp = xmlp.getAnyNodeValueInNodeSet("./PreferredLanguageID", learnerRecord)
            ' Uses the same language mapping again, with unknown codes falling back to 13.
            Select Case tmp
                Case "1"
                    tmp = 1
                Case "2"
                    tmp = 2
                Case "3"
                    tmp = 3
                Case "5"
                    tmp = 4
                Case "9"
                    tmp = 5
                Case "10"
                    tmp = 6
                Case "11"
                    tmp = 7
                Case "4"
                    tmp = 8
                Case "8"
                    tmp = 9
                Case "7"
                    tmp = 10
                Case "6"
                    tmp = 11
                Case "12"
                    tmp = 12
                Case "13"
                    tmp = 13
                Case Else
                    tmp = 13
            End Select
            da.InsertCommand.Parameters.Add("@PreferredLanguageID", OleDbType.Integer).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@OtherPreferredLanguage", "./OtherPreferredLanguage", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@DateRegistered", "./DateRegistered", learnerRecord, OleDb.OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@AccessionNo", "./AccessionNo", learnerRecord, OleDb.OleDbType.VarChar)

            tmp = xmlp.getAnyNodeValueInNodeSet("./GradeID", learnerRecord)
            ' The local grade is the incoming code minus two. For example, "5" becomes grade 3 and
            ' "1" becomes -1. Codes outside 1 to 14 are stored as null.
            Select Case tmp
                Case "1"
                    tmp = -1
                Case "2"
                    tmp = 0
                Case "3"
                    tmp = 1
                Case "4"
                    tmp = 2
                Case "5"
                    tmp = 3
                Case "6"
                    tmp = 4
                Case "7"
                    tmp = 5
                Case "8"
                    tmp = 6
                Case "9"
                    tmp = 7
                Case "10"
                    tmp = 8
                Case "11"
                    tmp = 9
                Case "12"
                    tmp = 10
                Case "13"
                    tmp = 11
                Case "14"
                    tmp = 12
                Case Else
                    tmp = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@GradeID", OleDbType.Integer).Value = tmp

            tmp = xmlp.getAnyNodeValueInNodeSet("./SNEStatusID", learnerRecord)
            ' Codes 1 and 4 are kept and 2 and 3 swap places. For example, "3" is stored as 2.
            ' Anything else becomes null.
            Select Case tmp
                Case "1"
                    tmp = 1
                Case "3"
                    tmp = 2
                Case "2"
                    tmp = 3
                Case "4"
                    tmp = 4
                Case Else
                    tmp = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@SNEStatusID", OleDbType.Integer).Value = tmp
            AddNodeAsParam(da.InsertCommand, "@OtherLanguage", "./OtherLanguage", learnerRecord, OleDb.OleDbType.VarChar)

            ' Tracking columns stamp every imported row with an empty sent-file name, status 3,
            ' the import time and a fixed updater text, so these rows can be told apart from rows
            ' entered by hand.
            da.InsertCommand.Parameters.Add("@TSSentFileName", OleDbType.VarWChar).Value = ""
            da.InsertCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = 3
            da.InsertCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = todaysDate
            da.InsertCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarWChar).Value = "Lurits Learner Import function"

            ' Writes the row for this learner straight away on the shared connection, before its
            ' activities are looked at.
            da.InsertCommand.ExecuteNonQuery()
            ' The same command object serves every learner. Clearing its parameters lets the next
            ' record add its full list again in the same positions; without it the list would keep
            ' growing and bind wrongly.
            da.InsertCommand.Parameters.Clear()

            Dim curElem As XmlElement
            ' no external fields needed for the extra mural stuff
            ' but we do need the ID of the new person, and only this learner's activity records
            activityNodes = learnerRecord.SelectNodes("../../LearnerActivity/Record[LearnerNumber='" & xmlp.getAnyNodeValueInNodeSet("./LearnerNumber", learnerRecord) & "']/ExtraCurricularActivitiesID")
            ' A learner with no activity records gets no ExtraMural row, and the connection
            ' handling below is skipped.
            If activityNodes.Count > 0 Then
                ' Takes the largest ID now in learner_info as the new learner's key. That value is
                ' pasted directly into the ExtraMural insert text rather than passed as a
                ' parameter.
                tmp = New OleDbCommand("select max(ID) from learner_info", dbConnection).ExecuteScalar().ToString
                If ExtraMuralTableExists() Then
                    ' Every activity starts as "No". The loop below switches to "yes" only those
                    ' named in the learner's activity records, so activities not listed stay "No".
                    extraMuralCmd = New OleDbCommand("insert into ExtraMural " + "(Learnerid,Athletics,Boxing,Chess,Cricket,Dance,DebatingSociety,Drama,DrumMajorettes,Hockey,Karate,Music,Netball,Rugby,Soccer,Softball,Swimming,Tennis,VisualArt,Volleyball,WaterSports,Other)VALUES(" + tmp.ToString + ",@Athletics,@Boxing,@Chess,@Cricket,@Dance,@DebatingSociety,@Drama,@DrumMajorettes,@Hockey,@Karate,@Music,@Netball,@Rugby,@Soccer,@Softball,@Swimming,@Tennis,@VisualArt,@Volleyball,@WaterSports,@Other)", dbConnection)
                    ' The order of these parameters has to match the numbering of the activity
                    ' IDs, because the loop below finds them by position and not by name.
                    extraMuralCmd.Parameters.AddWithValue("@Athletics", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Boxing", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Chess", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Cricket", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Dance", "No")
                    extraMuralCmd.Parameters.AddWithValue("@DebatingSociety", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Drama", "No")
                    extraMuralCmd.Parameters.AddWithValue("@DrumMajorettes", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Hockey", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Karate", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Music", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Netball", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Rugby", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Soccer", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Softball", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Swimming", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Tennis", "No")
                    extraMuralCmd.Parameters.AddWithValue("@VisualArt", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Volleyball", "No")
                    extraMuralCmd.Parameters.AddWithValue("@WaterSports", "No")
                    extraMuralCmd.Parameters.AddWithValue("@Other", "No")
                    For Each curElem In activityNodes
                        ' Surrounding white space is removed before the ID is parsed.
                        tmp = curElem.InnerText.Trim()


                        ' A value that is not a whole number is skipped, so the other activities
                        ' still get recorded.
                        Try
                            ' Activity IDs are 1-based while parameter positions are 0-based. ID 1
                            ' selects @Athletics and ID 21 selects @Other.
                            activityIndex = Integer.Parse(tmp)
                            activityIndex -= 1
                        Catch ex As Exception
                            Continue For
                        End Try

                        ' Looks up the parameter by position. For example, activity ID 3 gives
                        ' index 2, which is @Chess. A repeated ID simply sets the same column to
                        ' "yes" again.
                        extraMuralCmd.Parameters.Item(activityIndex).Value = "yes"
                    Next
                    ' ExtraMuralTableExists closed the connection.
                    dbConnection.Open()
                    ' One ExtraMural row is written per learner, however many activities were
                    ' listed for them.
                    extraMuralCmd.ExecuteNonQuery()
                    ' The connection is closed after the ExtraMural insert, so it must be reopened
                    ' before the next learner's insert runs.
                    dbConnection.Close()

                End If
                ' Reopens the shared connection for the next learner's insert. This runs whether
                ' or not the ExtraMural table was found.
                dbConnection.Open()
            End If

        Next
        ' Disposing the insert command is the last step of a normal run. The adapter keeps its
        ' reference to the disposed command afterwards.
        da.InsertCommand.Dispose()
    End Sub

End Class
