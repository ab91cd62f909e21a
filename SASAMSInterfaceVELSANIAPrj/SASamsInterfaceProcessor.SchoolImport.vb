' Reads every school record from the XML document that xmlp holds and writes each one as a row in
' general_Info and a row in CycleInfo over the shared OleDb connection. For each
' //SchoolInformation/Record element, the insert command on the shared adapter da is filled record
' by record: most values go through AddNodeAsParam, and the rest are first recoded from numeric
' codes into text, Booleans or grade numbers. That command is executed and its parameters are
' cleared so it can be refilled for the next record. A new CycleInfo command is then built, run
' and disposed for the same record. If xmlp.getAnyNodeSet returns Nothing for the record path, the
' file is moved to an errors folder and no rows are written.
Imports System.Data.OleDb
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.VisualBasic.FileIO
Imports SASAMSInterfaceHelpers

Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Imports the records of one received file; foundFile is used only to move that file when the
    ''' record list comes back as Nothing, while the data itself is read through xmlp.
    ''' </summary>
    Private Sub ImportSchoolRecord(ByVal foundFile As String)
        Dim nodeVal As Object
        ' Taken once before the loop, so every row written from this file carries the same
        ' TSDateLastUpdate value.
        Dim ModifiedDate As DateTime = DateTime.Now
        'add command object field by field to fil
        da.InsertCommand = New OleDbCommand("insert into general_Info (ProvincialDep,EmisCode,PostAddress1,PostAddress2,PostCode,Address1,Address2,Address3,TelCode1,Telephone1,FaxCode,Fax,EMail,TelCode2,Telephone2,TelCode3,Telephone3,PersalPayPoint,PersalComponent,DoubleShifts,HostSchool,EmisHostSchool,HostTime,Specialisation,Multigrade,ExamAuthority,ExamCentre,ExamCentreNumber,Ownership,LandOwnership,OwnerBuildings,SGBStatus,MaintainProperty,ExtraMural,Textbooks,Services,Abet,OtherFunctions,TSSchoolStatus,TSTransactionCategory,TSSentFileName,TSStatusFlag,TSDateLastUpdate,TSLastUpdatedBy)VALUES(@ProvinceID,@EmisNumber,@BoxPrivateBag,@PostOffice,@BoxBagPostalCode,@Address1,@Suburb,@TownCityID,@TelephoneCode,@Telephone,@FacsimileCode,@Facsimile,@Email,@PrincipalTelephoneCode,@PrincipalTelephone,@CellphoneCode,@Cellphone,@PersalPayPointNumber,@PersalComponentNumber,@DoubleShiftSchool,@PlatoonHost,@EmisHostSchool,@HostTime,@Specialisation,@Multigrade,@ExamAuthority,@ExamCentre,@ExamNumber,@InstitutionOwnership,@OwnershipLand,@OwnerBuildings,@Section21ID,@MaintainPropertyID,@ExtraMuralID,@TextbooksID,@ServicesID,@AbetID,@OtherFunctionsID,@TSSchoolStatus,@TSTransactionCategory,@TSSentFileName,@TSStatusFlag,@TSDateLastUpdate,@TSLastUpdatedBy)", dbConnection)

        'get infoLists
        Dim schoolInfoNodeList As XmlNodeList = xmlp.getAnyNodeSet("//SchoolInformation/Record")
        Dim schoolInfoNode As XmlElement

        ' Without this exit the For Each below would be handed Nothing. The only other work the
        ' method does, inserts and disposal, is skipped along with it.
        If schoolInfoNodeList Is Nothing Then
            ' The target path swaps the \receiving\ segment for \errors\, so foundFile must
            ' contain that segment. The True argument overwrites any file of the same name already
            ' in the errors folder.
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Exit Sub
        End If
        ' Each record yields exactly one general_Info insert followed by one CycleInfo insert, and
        ' both run before the next record is read.
        For Each schoolInfoNode In schoolInfoNodeList
            ' This path begins with // instead of ./, so it is read from the header rather than
            ' from the current record. Every record in one file gets the same province.
            nodeVal = xmlp.getAnyNodeValueInNodeSet("//Header/Record/ProvinceID", schoolInfoNode)
            ' Province codes "1" to "9" become province names and "99" becomes "National"; for
            ' example "7" is stored as "Gauteng". Any other code, including a missing one, is
            ' stored as NULL through DBNull.Value.
            Select Case nodeVal
                Case "1"
                    nodeVal = "Western Cape"
                Case "2"
                    nodeVal = "Eastern Cape"
                Case "3"
                    nodeVal = "Northern Cape"
                Case "4"
                    nodeVal = "Free State"
                Case "5"
                    nodeVal = "KwaZulu Natal"
                Case "6"
                    nodeVal = "North West"
                Case "7"
                    nodeVal = "Gauteng"
                Case "8"
                    nodeVal = "Mpumalanga"
                Case "9"
                    nodeVal = "Limpopo"
                Case "99"
                    nodeVal = "National"
                Case Else
                    nodeVal = DBNull.Value
            End Select
            ' OleDb binds parameters by position rather than by name, so the order of the Add
            ' calls from here to TSLastUpdatedBy must match the order of the VALUES list in the
            ' insert text, which is one parameter per column.
            da.InsertCommand.Parameters.Add("@ProvinceID", OleDbType.VarChar).Value = nodeVal
            AddNodeAsParam(da.InsertCommand, "@EmisNumber", "./EmisNumber", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@BoxPrivateBag", "./BoxPrivateBag", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@PostOffice", "./PostOffice", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@BoxBagPostalCode", "./BoxBagPostalCode", schoolInfoNode, OleDbType.VarChar)

            'combine street numbers and street names
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./StreetNumber", schoolInfoNode) & " " & xmlp.getAnyNodeValueInNodeSet("./StreetName", schoolInfoNode)
            ' VB's & operator treats a Nothing result as an empty string. StreetNumber "12" and
            ' StreetName "Main Rd" give "12 Main Rd", and two missing values give a single space.
            da.InsertCommand.Parameters.Add("@Address1", OleDbType.VarChar).Value = nodeVal
            AddNodeAsParam(da.InsertCommand, "@Suburb", "./Suburb", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@TownCityID", "./TownCityID", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@TelephoneCode", "./TelephoneCode", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@Telephone", "./Telephone", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@FacsimileCode", "./FacsimileCode", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@Facsimile", "./Facsimile", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@Email", "./Email", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@PrincipalTelephoneCode", "./PrincipalTelephoneCode", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@PrincipalTelephone", "./PrincipalTelephone", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@CellphoneCode", "./CellphoneCode", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@Cellphone", "./Cellphone", schoolInfoNode, OleDbType.VarChar)

            AddNodeAsParam(da.InsertCommand, "@PersalPayPointNumber", "./PersalPayPointNumber", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@PersalComponentNumber", "./PersalComponentNumber", schoolInfoNode, OleDbType.VarChar)
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./DoubleShiftSchool", schoolInfoNode)
            ' Only "1" gives "Y". "0", a missing value or any other code all give "N", so this
            ' column never receives NULL.
            Select Case nodeVal
                Case "0"
                    nodeVal = "N"
                Case "1"
                    nodeVal = "Y"
                Case Else
                    nodeVal = "N"
            End Select
            da.InsertCommand.Parameters.Add("@DoubleShiftSchool", OleDbType.VarChar).Value = nodeVal
            AddNodeAsParam(da.InsertCommand, "@PlatoonHost", "./PlatoonHost", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@EmisHostSchool", "./EmisHostSchool", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@HostTime", "./HostTime", schoolInfoNode, OleDbType.VarChar)
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./Specialisation", schoolInfoNode)
            ' Uses the same nine-code table as OwnershipLand and OwnerBuildings below; for example
            ' "3" gives "Mine". Each table is written out separately, so a change to one does not
            ' reach the others. Unknown codes give NULL.
            Select Case nodeVal
                Case "1"
                    nodeVal = "Govt"
                Case "2"
                    nodeVal = "Church"
                Case "3"
                    nodeVal = "Mine"
                Case "4"
                    nodeVal = "Farm"
                Case "5"
                    nodeVal = "Hospital"
                Case "6"
                    nodeVal = "Trust Land"
                Case "7"
                    nodeVal = "Private Company"
                Case "8"
                    nodeVal = "Private"
                Case "9"
                    nodeVal = "Factory"
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@Specialisation", OleDbType.VarChar).Value = nodeVal
            AddNodeAsParam(da.InsertCommand, "@Multigrade", "./Multigrade", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@ExamAuthority", "./ExamAuthority", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@ExamCentre", "./ExamCentre", schoolInfoNode, OleDbType.VarChar)
            AddNodeAsParam(da.InsertCommand, "@ExamNumber", "./ExamNumber", schoolInfoNode, OleDbType.VarChar)
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./InstitutionOwnership", schoolInfoNode)
            ' Only "2" gives "Private/Independent"; every other value, missing ones included,
            ' defaults to "Public" rather than NULL.
            Select Case nodeVal
                Case "1"
                    nodeVal = "Public"
                Case "2"
                    nodeVal = "Private/Independent"
                Case Else
                    nodeVal = "Public"
            End Select
            da.InsertCommand.Parameters.Add("@InstitutionOwnership", OleDbType.VarChar).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./OwnershipLand", schoolInfoNode)
            ' Same code table as Specialisation, applied to the land owner; for example "6" gives
            ' "Trust Land".
            Select Case nodeVal
                Case "1"
                    nodeVal = "Govt"
                Case "2"
                    nodeVal = "Church"
                Case "3"
                    nodeVal = "Mine"
                Case "4"
                    nodeVal = "Farm"
                Case "5"
                    nodeVal = "Hospital"
                Case "6"
                    nodeVal = "Trust Land"
                Case "7"
                    nodeVal = "Private Company"
                Case "8"
                    nodeVal = "Private"
                Case "9"
                    nodeVal = "Factory"
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@OwnershipLand", OleDbType.VarChar).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./OwnerBuildings", schoolInfoNode)
            ' Same code table again, applied to the building owner; for example "9" gives
            ' "Factory".
            Select Case nodeVal
                Case "1"
                    nodeVal = "Govt"
                Case "2"
                    nodeVal = "Church"
                Case "3"
                    nodeVal = "Mine"
                Case "4"
                    nodeVal = "Farm"
                Case "5"
                    nodeVal = "Hospital"
                Case "6"
                    nodeVal = "Trust Land"
                Case "7"
                    nodeVal = "Private Company"
                Case "8"
                    nodeVal = "Private"
                Case "9"
                    nodeVal = "Factory"
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@OwnerBuildings", OleDbType.VarChar).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./Section21ID", schoolInfoNode)
            ' "0" gives "Non21" and "1" gives "21"; any other value gives "None", so SGBStatus is
            ' never NULL.
            Select Case nodeVal
                Case "0"
                    nodeVal = "Non21"
                Case "0"
                    nodeVal = "None"
                Case "1"
                    nodeVal = "21"
                Case Else
                    nodeVal = "None"
            End Select
            da.InsertCommand.Parameters.Add("@Section21ID", OleDbType.VarChar).Value = nodeVal

            nodeVal = xmlp.getAnyNodeValueInNodeSet("./MaintainPropertyID", schoolInfoNode)
            ' This flag and the five that follow use one pattern: "0" becomes False, "1" becomes
            ' True, and anything else becomes DBNull.Value so the column receives NULL.
            Select Case nodeVal
                Case "0"
                    nodeVal = False
                Case "1"
                    nodeVal = True
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@MaintainPropertyID", OleDbType.VarChar).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./ExtraMuralID", schoolInfoNode)
            Select Case nodeVal
                Case "0"
                    nodeVal = False
                Case "1"
                    nodeVal = True
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@ExtraMuralID", OleDbType.VarChar).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./TextbooksID", schoolInfoNode)
            Select Case nodeVal
                Case "0"
                    nodeVal = False
                Case "1"
                    nodeVal = True
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@TextbooksID", OleDbType.Boolean).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./ServicesID", schoolInfoNode)
            Select Case nodeVal
                Case "0"
                    nodeVal = False
                Case "1"
                    nodeVal = True
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@ServicesID", OleDbType.Boolean).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./AbetID", schoolInfoNode)
            Select Case nodeVal
                Case "0"
                    nodeVal = False
                Case "1"
                    nodeVal = True
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@AbetID", OleDbType.Boolean).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./OtherFunctionsID", schoolInfoNode)
            Select Case nodeVal
                Case "0"
                    nodeVal = False
                Case "1"
                    nodeVal = True
                Case Else
                    nodeVal = DBNull.Value
            End Select
            da.InsertCommand.Parameters.Add("@OtherFunctionsID", OleDbType.Boolean).Value = nodeVal
            'TSSchoolStatus
            da.InsertCommand.Parameters.Add("@TSSchoolStatus", OleDbType.Integer).Value = 1
            ' Fixed bookkeeping values that are written the same way for every imported school:
            ' status 1, transaction category 18, an empty sent-file name, status flag 1, and a
            ' fixed updated-by label.
            da.InsertCommand.Parameters.Add("@TSTransactionCategory", OleDbType.Integer).Value = 18
            da.InsertCommand.Parameters.Add("@TSSentFileName", OleDbType.VarChar).Value = ""
            da.InsertCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = 1
            ' ModifiedDate was taken before the loop, so all schools in the file share this
            ' timestamp.
            da.InsertCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = ModifiedDate
            da.InsertCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "School import Function"
            ' The connection must already be open, because this call does not open it. A failure
            ' here throws out of the method, so the parameters are not cleared and the file is not
            ' moved.
            da.InsertCommand.ExecuteNonQuery()
            ' The same command object is refilled on the next pass. Without this Clear each record
            ' would append another full set of parameters, and the positional binding would no
            ' longer line up with the VALUES list.
            da.InsertCommand.Parameters.Clear()
            'CYCLE INFO
            Dim cyclecmd As OleDbCommand
            ' Built new for each record and disposed at the end of the pass, unlike the
            ' general_Info command, which is shared by all records.
            cyclecmd = New OleDbCommand("insert into CycleInfo (LowestGrade,HighestGrade)VALUES(@LowestGrade,@HighestGrade)", dbConnection)

            nodeVal = xmlp.getAnyNodeValueInNodeSet("./LowestGrade", schoolInfoNode)
            ' A grade code n maps to n minus 2, so "1" gives -1, "2" gives 0 and "14" gives 12.
            ' Codes outside "1" to "14", or a missing value, give NULL.
            Select Case nodeVal
                Case "1"
                    nodeVal = -1
                Case "2"
                    nodeVal = 0
                Case "3"
                    nodeVal = 1
                Case "4"
                    nodeVal = 2
                Case "5"
                    nodeVal = 3
                Case "6"
                    nodeVal = 4
                Case "7"
                    nodeVal = 5
                Case "8"
                    nodeVal = 6
                Case "9"
                    nodeVal = 7
                Case "10"
                    nodeVal = 8
                Case "11"
                    nodeVal = 9
                Case "12"
                    nodeVal = 10
                Case "13"
                    nodeVal = 11
                Case "14"
                    nodeVal = 12
                Case Else
                    nodeVal = DBNull.Value
            End Select
            cyclecmd.Parameters.Add("@LowestGrade", OleDbType.VarWChar).Value = nodeVal
            nodeVal = xmlp.getAnyNodeValueInNodeSet("./HighestGrade", schoolInfoNode)
            ' Same code-to-grade table as LowestGrade; for example "9" gives 7.
            Select Case nodeVal
                Case "1"
                    nodeVal = -1
                Case "2"
                    nodeVal = 0
                Case "3"
                    nodeVal = 1
                Case "4"
                    nodeVal = 2
                Case "5"
                    nodeVal = 3
                Case "6"
                    nodeVal = 4
                Case "7"
                    nodeVal = 5
                Case "8"
                    nodeVal = 6
                Case "9"
                    nodeVal = 7
                Case "10"
                    nodeVal = 8
                Case "11"
                    nodeVal = 9
                Case "12"
                    nodeVal = 10
                Case "13"
                    nodeVal = 11
                Case "14"
                    nodeVal = 12
                Case Else
                    nodeVal = DBNull.Value
            End Select
            cyclecmd.Parameters.Add("@HighestGrade", OleDbType.VarWChar).Value = nodeVal
            cyclecmd.ExecuteNonQuery()
            ' Clearing just before Dispose empties the parameter list of a command that the next
            ' pass replaces with a new one anyway.
            cyclecmd.Parameters.Clear()
            cyclecmd.Dispose()
        Next

        ' Runs only after every record has been inserted. The shared insert command is released
        ' here, so da.InsertCommand must be assigned again before any later use. ds is released as
        ' well when it is set.
        da.InsertCommand.Dispose()
        If Not ds Is Nothing Then ds.Dispose()

    End Sub


End Class
