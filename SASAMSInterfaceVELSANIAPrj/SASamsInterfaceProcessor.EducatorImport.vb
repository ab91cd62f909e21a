' Imports educator records from an XML document already loaded into xmlp, writing each one to the
' Educators table and then adding a linked Mortality row. Each Record element whose type attribute
' is 2 is read field by field. Plain fields go through AddNodeAsParam, while coded fields are
' turned from numbers into text labels by Select Case blocks before they are added as parameters.
' The shared da.InsertCommand is rebuilt on each call, filled once per record and cleared after
' each execution. A fresh Mortality command follows each successful educator insert on the same
' dbConnection, and if no record set is returned the file is moved to the errors folder and
' nothing is inserted.
Imports System.Data.OleDb
Imports System.Xml
Imports SASAMSInterfaceHelpers

Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' This function checks if the XML node value is null. If 'Null' it will
    ''' 1 change the null to a DBNULL for int or date and empty string for 
    ''' 2 varchars and then insert the value into the db, otherwise it enters
    ''' whatever the original value.
    ''' </summary>
    ''' <param name="Cmd">The cmd object to where we want the values to be added</param>
    ''' <param name="Param">The parameter we creating in the DB</param>
    ''' <param name="xPath">the element that is been mapped from</param>
    ''' <param name="node">The node in the XML to be mapped with</param>
    ''' <param name="DBType">The DB type ie Date="Text="Int="Dec" etc </param>
    ''' <remarks></remarks>
    Private Sub AddNodeAsParam(ByRef Cmd As OleDbCommand, Param As String, xPath As String,
                               ByRef node As XmlElement, DBType As OleDbType)

        ' For Date and Integer parameters, an empty or missing value becomes DBNull. Any other
        ' type gets an empty string for an empty or missing value, and otherwise the value as read.
        Dim nodeValue As String = xmlp.getAnyNodeValueInNodeSet(xPath, node)
        Dim dbVal As Object = Nothing
        ' VB's = treats Nothing as an empty string, so a missing node and an empty node both land
        ' here; Or evaluates both sides, but comparing Nothing with "" does not throw.
        If nodeValue Is Nothing Or nodeValue = "" Then
            ' Example: an empty value with DBType Date gives DBNull, while the same empty value
            ' with VarChar gives "". Every call in this file passes VarChar, so here empty input
            ' always becomes "" rather than DBNull.
            If DBType = OleDbType.Date Or DBType = OleDbType.Integer Then
                dbVal = DBNull.Value
            Else
                dbVal = ""
            End If
        Else
            dbVal = nodeValue
        End If
        ' Add appends to the end of the collection, so this parameter's position is set by when
        ' the method is called, not by the Param name.
        Cmd.Parameters.Add(Param, DBType).Value = dbVal
    End Sub


    ''' <summary>
    ''' Reads every type 2 record from xmlp and writes it to Educators and Mortality. foundFile is
    ''' used only to move the source file when no record set is returned. dbConnection must already
    ''' be open, because ExecuteNonQuery is called on commands bound to it.
    ''' </summary>
    Private Sub importEducatorRecords(foundFile As String)

        '07 Mar 2016
        Dim childnodedata As Object
        ' Taken once before the loop, so every row written in one run carries the same
        ' TSDateLastUpdate.
        Dim TimeStampNow As DateTime = DateTime.Now
        ' The OleDb provider binds parameters by position, not by name, so the Add calls in the
        ' loop must follow this VALUES list exactly: each iteration adds 35 values, from
        ' EducatorNumber to TSLastUpdatedBy.
        da.InsertCommand = New OleDbCommand("insert into Educators (IDNumber,LuritsNumber,Title,FName,SName,PersalNumber,DepCode,Gender,Race,BirthDate,Tel1Code,Tel1,Tel2Code,Tel2,HomeLanguage,DisabilityStatus,DateJoined,PostLevel,YearsExperience,Actual,Acting,NatureofApointment,Remuneration,[Time],PreGradeR,GradeR,[Primary],Intermediate,Secondary,LSEN,QualificationType,Qualification,TSStatusFlag,TSDateLastUpdate,TSLastUpdatedBy)VALUES(@EducatorNumber,@luritsEducatorID,@TitleID,@EducatorFirstName,@EducatorSurname,@PersalNumber,@SACENumber,@GenderID,@PopulationGroupID,@BirthDate,@EducatorTelephoneCode,@EducatorTelephone,@EducatorCellphoneCode,@EducatorCellphone,@HomeLanguageID,@DisabilityStatusID,@DateRegistered,@PostLevelID,@YearsExperience,@ActualPositionID,@ActingPositionID,@NatureAppointmentID,@RemunerationID,@DurationID,@PreGradeR,@GradeR,@Primary,@Intermediate,@Secondary,@LSEN,@QualificationID,@REQVQualificationID,@TSStatusFlag,@TSDateLastUpdate,@TSLastUpdatedBy)", dbConnection)

        ' The doubled quotes give the XPath //Record[@type="2"], which matches Record elements at
        ' any depth whose type attribute is 2.
        Dim nodeSet As XmlNodeList = xmlp.getAnyNodeSet("//Record[@type=""2""]")
        ' When the helper returns Nothing, the file is moved to the path with every \receiving\
        ' segment replaced by \errors\, overwriting any file already there. A list that is empty
        ' but not Nothing just runs the loop zero times.
        If nodeSet Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            da.InsertCommand.Dispose()
            Exit Sub
        End If

        For Each n As XmlElement In nodeSet
            '05 Mar 2016
            AddNodeAsParam(da.InsertCommand, "@educatorNumber", "./educatorNumber", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@luritsEducatorID", "./luritsEducatorID", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@TitleID", "./TitleID", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@EducatorFirstName", "./EducatorFirstName", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@EducatorSurname", "./EducatorSurname", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@PersalNumber", "./PersalNumber", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@SACENumber", "./SACENumber", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@GenderID", "./GenderID", n, OleDbType.VarChar)

            ' Codes 1 to 4 become text labels, and any other value, including an empty one, is
            ' stored as DBNull. Example: 3 gives "Asian/Indian".
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./PopulationGroupID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "African/Black"

                Case "2"
                    childnodedata = "Coloured"

                Case "3"
                    childnodedata = "Asian/Indian"

                Case "4"
                    childnodedata = "White"

                Case Else
                    childnodedata = DBNull.Value

            End Select

            da.InsertCommand.Parameters.Add("@PopulationGroupID", OleDbType.VarChar).Value = childnodedata
            ' BirthDate is passed as VarChar, so a missing date is written as "" rather than
            ' DBNull.
            AddNodeAsParam(da.InsertCommand, "@BirthDate", "./BirthDate", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@EducatorTelephoneCode", "./EducatorTelephoneCode", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@EducatorTelephone", "./EducatorTelephone", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@EducatorCellphoneCode", "./EducatorCellphoneCode", n, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@EducatorCellphone", "./EducatorCellphone", n, OleDbType.VarChar)

            childnodedata = xmlp.getAnyNodeValueInNodeSet("./HomeLanguageID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "Afrikaans"

                Case "2"
                    childnodedata = "English"

                Case "3"
                    childnodedata = "IsiNdebele"

                Case "4"
                    childnodedata = "SePedi"

                Case "5"
                    childnodedata = "SiSwati"

                Case "6"
                    childnodedata = "XiTsonga"

                Case "7"
                    childnodedata = "TshiVenda"

                Case "8"
                    childnodedata = "SeTswana"

                Case "9"
                    childnodedata = "IsiXhosa"

                Case "10"
                    childnodedata = "IsiZulu"

                Case "11"
                    childnodedata = "SeSotho"

                Case "12"
                    childnodedata = "Sign Language"

                Case "13"
                    childnodedata = "Other"

                Case Else
                    childnodedata = DBNull.Value

            End Select

            ' VarWChar sends this label as Unicode text, unlike the VarChar used for the other
            ' columns. Codes 1 to 13 map to language names, and anything else maps to DBNull.
            da.InsertCommand.Parameters.Add("@HomeLanguageID", OleDbType.VarWChar).Value = childnodedata

            ' Unlike the other coded fields, an unknown or empty code falls to "None" here, so
            ' DisabilityStatus is never DBNull.
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./DisabilityStatusID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "Sight"

                Case "2"
                    childnodedata = "Hearing"

                Case "3"
                    childnodedata = "Physical"

                Case "4"
                    childnodedata = "Multiple"

                Case "5"
                    childnodedata = "Epilepsy"

                Case "6"
                    childnodedata = "Other"

                Case "7"
                    childnodedata = "None"

                Case Else
                    childnodedata = "None"

            End Select

            da.InsertCommand.Parameters.Add("@DisabilityStatusID", OleDbType.VarChar).Value = childnodedata
            AddNodeAsParam(da.InsertCommand, "@DateRegistered", "./DateRegistered", n, OleDbType.VarChar)

            ' Post levels are zero padded, so 3 becomes "03". Only 1 to 5 are accepted, and
            ' anything else, including 6, is stored as DBNull.
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./PostLevelID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "01"

                Case "2"
                    childnodedata = "02"

                Case "3"
                    childnodedata = "03"

                Case "4"
                    childnodedata = "04"

                Case "5"
                    childnodedata = "05"

                Case Else
                    childnodedata = DBNull.Value


            End Select

            da.InsertCommand.Parameters.Add("@PostLevelID", OleDbType.VarChar).Value = childnodedata

            childnodedata = xmlp.getAnyNodeValueInNodeSet("./YearsExperience", n)

            AddNodeAsParam(da.InsertCommand, "@YearsExperience", "./YearsExperience", n, OleDbType.VarChar)

            ' An empty code is stored as DBNull, but any unlisted non-empty code, such as 9, is
            ' stored as "Other", the same label as code 7.
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./ActualPositionID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "Principal"

                Case "2"
                    childnodedata = "Deputy Principal"

                Case "3"
                    childnodedata = "HOD"

                Case "4"
                    childnodedata = "Educator"

                Case "5"
                    childnodedata = "SNE Educator"

                Case "6"
                    childnodedata = "Remedial Educator"

                Case "7"
                    childnodedata = "Other"

                Case ""
                    childnodedata = DBNull.Value

                Case Else
                    childnodedata = "Other"

            End Select

            da.InsertCommand.Parameters.Add("@ActualPositionID", OleDbType.VarChar).Value = childnodedata

            ' Uses the same mapping and fallbacks as the actual position above.
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./ActingPositionID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "Principal"

                Case "2"
                    childnodedata = "Deputy Principal"

                Case "3"
                    childnodedata = "HOD"

                Case "4"
                    childnodedata = "Educator"

                Case "5"
                    childnodedata = "SNE Educator"

                Case "6"
                    childnodedata = "Remedial Educator"

                Case "7"
                    childnodedata = "Other"

                Case ""
                    childnodedata = DBNull.Value

                Case Else
                    childnodedata = "Other"

            End Select

            da.InsertCommand.Parameters.Add("@ActingPositionID", OleDbType.VarChar).Value = childnodedata

            ' There are three outcomes: codes 1 to 3 give a label, an empty value gives DBNull,
            ' and any other code gives an empty string.
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./NatureAppointmentID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "Permanent"

                Case "2"
                    childnodedata = "Temporary"

                Case "3"
                    childnodedata = "Substitute"

                Case ""
                    childnodedata = DBNull.Value

                Case Else
                    childnodedata = ""
            End Select

            da.InsertCommand.Parameters.Add("@NatureAppointmentID", OleDbType.VarChar).Value = childnodedata

            ' Codes 1 to 3 give the payer label, and anything else gives DBNull.
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./RemunerationID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "Paid by State"

                Case "2"
                    childnodedata = "Paid by SGB"

                Case "3"
                    childnodedata = "Paid by R3"

                Case Else
                    childnodedata = DBNull.Value
            End Select

            da.InsertCommand.Parameters.Add("@RemunerationID", OleDbType.VarChar).Value = childnodedata

            childnodedata = xmlp.getAnyNodeValueInNodeSet("./DurationID", n)

            ' Only codes 1 and 2 are recognised, and any other value becomes DBNull.
            Select Case childnodedata
                Case "1"
                    childnodedata = "Fulltime"

                Case "2"
                    childnodedata = "Part-time"

                Case Else
                    childnodedata = DBNull.Value
            End Select

            da.InsertCommand.Parameters.Add("@DurationID", OleDbType.VarChar).Value = childnodedata

            ' The two teaching level fields fill six Yes/No columns, and a column is Yes when
            ' either field holds its code. Example: TeachingLevelID1 = 3 and TeachingLevelID2 = 5
            ' set Primary and Secondary to Yes and the other four to No. A code outside 1 to 6
            ' sets no column.
            Dim teachingLevel1 As String = xmlp.getAnyNodeValueInNodeSet("./TeachingLevelID1", n)
            Dim teachingLevel2 As String = xmlp.getAnyNodeValueInNodeSet("./TeachingLevelID2", n)
            'pre R 
            If teachingLevel1 = "1" Or teachingLevel2 = "1" Then
                da.InsertCommand.Parameters.Add("@PreGradeR", OleDbType.VarChar).Value = "Yes"
            Else
                da.InsertCommand.Parameters.Add("@PreGradeR", OleDbType.VarChar).Value = "No"
            End If

            If teachingLevel1 = "2" Or teachingLevel2 = "2" Then
                da.InsertCommand.Parameters.Add("@GradeR", OleDbType.VarChar).Value = "Yes"
            Else
                da.InsertCommand.Parameters.Add("@GradeR", OleDbType.VarChar).Value = "No"
            End If

            If teachingLevel1 = "3" Or teachingLevel2 = "3" Then
                da.InsertCommand.Parameters.Add("@Primary", OleDbType.VarChar).Value = "Yes"
            Else
                da.InsertCommand.Parameters.Add("@Primary", OleDbType.VarChar).Value = "No"
            End If

            If teachingLevel1 = "4" Or teachingLevel2 = "4" Then
                da.InsertCommand.Parameters.Add("@Intermediate", OleDbType.VarChar).Value = "Yes"
            Else
                da.InsertCommand.Parameters.Add("@Intermediate", OleDbType.VarChar).Value = "No"
            End If

            If teachingLevel1 = "5" Or teachingLevel2 = "5" Then
                da.InsertCommand.Parameters.Add("@Secondary", OleDbType.VarChar).Value = "Yes"
            Else
                da.InsertCommand.Parameters.Add("@Secondary", OleDbType.VarChar).Value = "No"
            End If

            If teachingLevel1 = "6" Or teachingLevel2 = "6" Then
                da.InsertCommand.Parameters.Add("@LSEN", OleDbType.VarChar).Value = "Yes"
            Else
                da.InsertCommand.Parameters.Add("@LSEN", OleDbType.VarChar).Value = "No"
            End If

            childnodedata = xmlp.getAnyNodeValueInNodeSet("./QualificationID", n)

            Select Case childnodedata
                Case "1"
                    childnodedata = "Professional diploma/certificate"

                Case "2"
                    childnodedata = "Academic degree"

                Case "3"
                    childnodedata = "Professional degree"

                Case "4"
                    childnodedata = "Technical diploma/certificate"

                Case Else
                    childnodedata = DBNull.Value
            End Select

            ' Binds by position to the QualificationType column; codes 1 to 4 give labels and
            ' anything else gives DBNull.
            da.InsertCommand.Parameters.Add("QualificationID", OleDbType.VarChar).Value = childnodedata

            ' REQV codes 10 to 17 keep their number inside the label, 99 and any other non-empty
            ' code give "Without", and an empty code gives DBNull. Example: 14 gives "REQV 14
            ' (Matric + *4 years training)".
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./REQVQualificationID", n)

            Select Case childnodedata
                Case "10"
                    childnodedata = "REQV 10 (Matric, no training)"

                Case "11"
                    childnodedata = "REQV 11 (Std 6,7,8,9+*2 years training)"

                Case "12"
                    childnodedata = "REQV 12 (Matric + *2 years training)"

                Case "13"
                    childnodedata = "REQV 13 (Matric + *3 years BA, BSc, etc.)"

                Case "14"
                    childnodedata = "REQV 14 (Matric + *4 years training)"

                Case "15"
                    childnodedata = "REQV 15 (Matric + *5 years training)"

                Case "16"
                    childnodedata = "REQV 16 (Matric + *6 years training)"

                Case "17"
                    childnodedata = "REQV 17 (Matric + *7 years training)"

                Case "99"
                    childnodedata = "Without"

                Case ""
                    childnodedata = DBNull.Value

                Case Else
                    childnodedata = "Without"
            End Select

            ' Fills the Qualification column, the 32nd value, by position.
            da.InsertCommand.Parameters.Add("@", OleDbType.VarChar).Value = childnodedata
            ' Every imported row gets status flag 1 and the same audit text, along with the run's
            ' single timestamp.
            da.InsertCommand.Parameters.Add("@TSStatusFlag", OleDbType.VarChar).Value = 1
            da.InsertCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.VarChar).Value = TimeStampNow
            da.InsertCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Lurits SASAMS inport function"



            ' A failed insert does not stop the import. The exception is dropped and the loop
            ' carries on with the next record, without a Mortality row for this one.
            Try
                da.InsertCommand.ExecuteNonQuery()
            Catch ex As Exception
                ' Clearing here means the next record's parameters start again at position one;
                ' otherwise the old values would stay ahead of the new ones and shift every
                ' column.
                da.InsertCommand.Parameters.Clear()
                Continue For
            End Try

            ' The same command object is reused for every record, so its parameters are also
            ' emptied after each successful insert.
            da.InsertCommand.Parameters.Clear()


            'new code to insert records from the xml file into the death table in the lurits table

            Dim mortalityCmd As New OleDbCommand("insert into Mortality(Linkid,Incident,Mortality,Category)values((select max(EdID) from Educators),@ReasonLeftID,@CauseOfDeathID,@Category)", dbConnection)


            ' The departure reason and cause of death are stored in Mortality, not in Educators.
            ' The row's link comes from the highest EdID at the moment of the insert.
            childnodedata = xmlp.getAnyNodeValueInNodeSet("./ReasonLeftID", n)

            ' Codes 1 to 7 give a departure reason, and anything else gives DBNull. The Mortality
            ' insert still runs when both values are DBNull, so each successful educator insert is
            ' followed by one.
            Select Case childnodedata
                Case "1"
                    childnodedata = "Absconded"

                Case "2"
                    childnodedata = "Death"

                Case "3"
                    childnodedata = "Dismissal"

                Case "4"
                    childnodedata = "Resignation"

                Case "5"
                    childnodedata = "Retirement"

                Case "6"
                    childnodedata = "Seconded"

                Case "7"
                    childnodedata = "Transferred"

                Case Else
                    childnodedata = DBNull.Value

            End Select

            mortalityCmd.Parameters.Add("@ReasonLeftID", OleDbType.VarChar).Value = childnodedata

            childnodedata = xmlp.getAnyNodeValueInNodeSet("./CauseOfDeathID", n)
            ' The cause of death is mapped independently of the reason left, so a cause is stored
            ' even when the reason is not code 2.
            Select Case childnodedata
                Case "1"
                    childnodedata = "Illness"

                Case "2"
                    childnodedata = "Accident"

                Case "3"
                    childnodedata = "Suicide"

                Case "4"
                    childnodedata = "Violence and homicide"

                Case "5"
                    childnodedata = "Unknown"

                Case Else
                    childnodedata = DBNull.Value

            End Select

            mortalityCmd.Parameters.Add("@CauseOfDeathID", OleDbType.VarChar).Value = childnodedata
            ' These three values fill the VALUES positions after the subquery, in this order.
            mortalityCmd.Parameters.Add("@Category", OleDbType.VarChar).Value = "Educators"

            ' If this insert fails, the whole import stops, and rows already inserted for earlier
            ' records remain.
            Try
                mortalityCmd.ExecuteNonQuery()
            Catch
                ' The educator command is disposed before the exception is rethrown. Finally still
                ' runs, so the Mortality command is cleared and disposed on both paths.
                da.InsertCommand.Dispose()
                Throw
            Finally
                mortalityCmd.Parameters.Clear()
                mortalityCmd.Dispose()
            End Try


            'new code to insert records from the xml file into the death table in the lurits table ends here
        Next

        ' Runs after the last record. da.InsertCommand still refers to the disposed command
        ' afterwards, and the next call to this method builds a new one.
        da.InsertCommand.Parameters.Clear()
        da.InsertCommand.Dispose()

    End Sub

End Class
