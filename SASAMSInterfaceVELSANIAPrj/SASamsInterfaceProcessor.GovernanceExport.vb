' Builds the XML export documents for school governance membership and governing body registration
' (both transaction category "31") and serious misconduct incidents (category "33"). It also holds
' helpers that write personnel bio nodes and trim over-long fields. Each create*Interface routine
' rejects any other category by clearing fileName, then creates the root node, puts a query in the
' shared sql field and runs getRows to fill the shared ds. If ds has rows, it adds a Header,
' builds the file name, adds nodes for each row and closes with a trailer that carries the row
' count. The root node must exist before the header, and sql must be set before getRows. The
' Check* helpers read a maximum length from AppSettings, fall back to a fixed length when the
' setting is absent or not an integer, and log a warning to writestream when they truncate a
' value.
Imports SASAMSInterfaceHelpers
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class SASamsInterfaceProcessor



    ''' <summary>
    ''' Appends a PersonnelNextOfKin element under topLayoutNode0 holding one Record of type "3",
    ''' filled from the given row of ds and the emisNumber field. The cellphone, telephone and email
    ''' children are always written as empty strings.
    ''' </summary>
    Private Sub CreateNextOfKinDetailsOld(rowIndex As Integer, educatorID As String, yearNow As String, personnelType As String)

        ' Next-of-kin details
        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "PersonnelNextOfKin", Nothing, Nothing, Nothing)
        ' topLayoutNode3 is reassigned to the Record element, so every following child lands
        ' inside Record rather than directly under PersonnelNextOfKin.
        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "3", Nothing)

        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelIDNumber", Nothing, Nothing, educatorID)
        ' The call passes the name of the element added just before it, so it runs only after
        ' PersonnelIDNumber is in the document.
        xmlp.encryptXML("PersonnelIDNumber", "lurits")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)

        Dim columnValue As Object
        ' Whatever the length check returns is what gets written, so a shortened name reaches the
        ' XML and the database value is left unchanged.
        columnValue = GetItemValue(rowIndex, "KinFName")
        columnValue = CheckPersonnelFirstNameOrSurnameLength(columnValue, personnelType, "Next of Kin First Name")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NextOfKinName", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "KinSName")
        columnValue = CheckPersonnelFirstNameOrSurnameLength(columnValue, personnelType, "Next of Kin First SurnameName")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NextOfKinSurname", Nothing, Nothing, columnValue)

        ' These four contact elements are always present in the record with empty text, because no
        ' contact values are read from the row.
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NextOfKinCellphone", Nothing, Nothing, "")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NextOfKinWorkTelephone", Nothing, Nothing, "")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NextOfKinHomeTelephone", Nothing, Nothing, "")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NextOfKinEmailAddress", Nothing, Nothing, "")

    End Sub

    ''' <summary>
    ''' Exports school governance members. Only category "31" proceeds; any other id clears fileName
    ''' and returns, so the caller gets no file. Bulk membership is loaded first, then the root
    ''' node, then a query for members who hold at least one active membership.
    ''' </summary>
    Private Sub createSchoolGovernanceInterface(transactionCategoryId As String)

        '
        '   Create file name for export
        '
        Dim time As DateTime = DateTime.Now               ' Use current time
        ' The pattern gives eight date digits, an underscore and four time digits, so a run at
        ' 14:05 ends in "_1405". Because the stamp is only precise to the minute, two runs in the
        ' same minute produce the same timestamp string.
        Dim timeFormatted As String = Format(DateTime.Now, "yyyyMMdd_HHmm")
        Dim yearNow As String = Format(DateTime.Now, "yyyy")
        Dim startDate As String = Format(DateTime.Now, "yyyy-MM-dd")
        Dim MisconductDate As String = ""
        Dim splitter As String = "SASAMSInterfaceProcessor"
        Dim datafound = False

        If transactionCategoryId <> "31" Then
            fileName = Nothing
            Exit Sub
        End If

        ' This bulk load runs only in this export and happens before the root node and member
        ' query are set up.
        GetBulkSchoolGovernanceMembership()
        CreateSchoolGovernanceRootNode(transactionCategoryId)  ' create the root node in the XML document
        GetSchoolGovernanceSqlScript(transactionCategoryId)    ' Script to get a list of members with an active membership
        ' getRows fills the shared ds, and only its first table is read below.
        getRows(sql)                                           ' Run the query to get the list of members
        ' With no rows, fileName is cleared and neither a header nor a trailer is added, and
        ' _dataFoundForExport is not touched here.
        If ds.Tables(0).Rows.Count > 0 Then
            _dataFoundForExport = True
            ' The header is added before any member node, so it comes ahead of every member in the
            ' document.
            headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)
            fileName = BuildFileName(transactionCategoryId, timeFormatted)


            Dim i As Integer = 0
            'Create core member element
            While i < ds.Tables(0).Rows.Count
                ' Each row is corrected before any node is built from it, so the node builders see
                ' the corrected values.
                Call correctSchoolGovernanceMemberRow(i)
                datafound = True
                CreateSchoolGovernanceMemberTopLayoutNode(transactionCategoryId, i)

                CreateSchoolGovernanceBIODetails(i)
                i = i + 1
            End While

            If datafound = False Then
                fileName = Nothing
                Exit Sub
            End If
            ' After the loop, i equals the number of rows, so the trailer receives the record
            ' count. For example, 12 members end the loop with i = 12.
            CreateTrailerRecord(transactionCategoryId, i)
        Else
            fileName = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Exports governing body memberships using the same steps as the governance export, but
    ''' without a bulk load or row query by status. It also accepts category "31", so the caller
    ''' decides which of the two "31" exports runs.
    ''' </summary>
    Private Sub createSchoolGoverningBodyInterface(transactionCategoryId As String)

        '
        '   Create file name for export
        '
        Dim time As DateTime = DateTime.Now               ' Use current time
        Dim timeFormatted As String = Format(DateTime.Now, "yyyyMMdd_HHmm")
        Dim yearNow As String = Format(DateTime.Now, "yyyy")
        Dim startDate As String = Format(DateTime.Now, "yyyy-MM-dd")
        Dim MisconductDate As String = ""
        Dim splitter As String = "SASAMSInterfaceProcessor"
        Dim datafound = False

        If transactionCategoryId <> "31" Then
            fileName = Nothing
            Exit Sub
        End If

        ' The governing body root uses its own element name and namespace, separate from the
        ' governance root.
        CreateSGBRootNode(transactionCategoryId)    ' create the root node in the XML document
        GetSGBInfo(transactionCategoryId)           ' Script to get the Governing Body memberships
        getRows(sql)                                ' Run the query to get the list of members
        ' GetSGBInfo's join can return one member several times, once per membership, so the
        ' trailer count here counts memberships, not distinct people.
        If ds.Tables(0).Rows.Count > 0 Then
            _dataFoundForExport = True
            headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)
            fileName = BuildFileName(transactionCategoryId, timeFormatted)


            Dim i As Integer = 0
            'Create core member element
            While i < ds.Tables(0).Rows.Count
                ' Rows are corrected with the governing-body variant before their nodes are built.
                Call correctSGBMemberRow(i)
                datafound = True
                CreateSGBMemberTopLayoutNode(transactionCategoryId, i)

                CreateSGBMemberBIODetails(i)
                i = i + 1
            End While

            If datafound = False Then
                fileName = Nothing
                Exit Sub
            End If
            CreateTrailerRecord(transactionCategoryId, i)
        Else
            fileName = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Exports serious misconduct incidents and accepts only category "33", clearing fileName for
    ''' any other id.
    ''' </summary>
    Private Sub createSeriousMisconductInterface(transactionCategoryId As String)

        '
        '   Create file name for export
        '
        Dim time As DateTime = DateTime.Now               ' Use current time
        Dim timeFormatted As String = Format(DateTime.Now, "yyyyMMdd_HHmm")
        Dim yearNow As String = Format(DateTime.Now, "yyyy")
        Dim startDate As String = Format(DateTime.Now, "yyyy-MM-dd")
        Dim MisconductDate As String = ""
        Dim splitter As String = "SASAMSInterfaceProcessor"
        Dim datafound = False

        If transactionCategoryId <> "33" Then
            fileName = Nothing
            Exit Sub
        End If

        CreateSeriousMisconductRootNode(transactionCategoryId)    ' create the root node in the XML document
        GetSchoolIncidentsInfo(transactionCategoryId)           ' Script to get the school incidents
        getRows(sql)                                ' Run the query to get the list of incidents
        If ds.Tables(0).Rows.Count > 0 Then
            ' Learners, personnel and parents are loaded only when at least one incident exists.
            ' They are loaded before the header and before the first incident node is built.
            PopulateLearners()
            PopulatePersonnel()
            PopulateParent()
            _dataFoundForExport = True
            headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)
            fileName = BuildFileName(transactionCategoryId, timeFormatted)


            Dim i As Integer = 0
            'Create core incident element
            While i < ds.Tables(0).Rows.Count
                ' Unlike the membership exports, incident rows pass through no correction step
                ' before their nodes are built.
                datafound = True
                CreateSeriousIncidentTopLayoutNode(transactionCategoryId, i)

                CreateIncidentDetails(i)
                i = i + 1
            End While

            If datafound = False Then
                fileName = Nothing
                Exit Sub
            End If
            ' The trailer count is the number of incident rows processed.
            CreateTrailerRecord(transactionCategoryId, i)
        Else
            fileName = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The root is created only for "31", so any other id leaves rootNode as it was. The calling
    ''' export has already rejected other ids.
    ''' </summary>
    Private Sub CreateSGBRootNode(transactionCategoryId As String)
        If transactionCategoryId = "31" Then
            rootNode = xmlp.addChildOfRoot("SchoolGoverningBodyRegistration", "xmlns", "urn:schoolgoverningbodyreg-schema", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Same guard as the governing body root, with the governance element name and namespace.
    ''' </summary>
    Private Sub CreateSchoolGovernanceRootNode(transactionCategoryId As String)
        If transactionCategoryId = "31" Then
            rootNode = xmlp.addChildOfRoot("SchoolGovernanceRegistration", "xmlns", "urn:schoolgovernancereg-schema", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The misconduct root is created only for "33", matching the guard in its export routine.
    ''' </summary>
    Private Sub CreateSeriousMisconductRootNode(transactionCategoryId As String)
        If transactionCategoryId = "33" Then
            rootNode = xmlp.addChildOfRoot("SeriousMisconductRegistration", "xmlns", "urn:seriousmisconductreg-schema", Nothing)
        End If
    End Sub


    Private Sub GetSGBInfo(transactionCategoryId As String)
        ' One row per membership, because the inner join repeats a member once for each membership
        ' and drops members with none. The excluded types map in GetTypeOfMemberID to codes 1, 2, 3, 4
        ' and 6, so rows here can only carry 5, 7, 8 or 9. The backslash in 'Parent\Guardian' is
        ' literal in a VB string, so it must match the stored text exactly. IDNumber is a constant
        ' empty string, so the column exists but is always empty.
        sql =
            "SELECT GovMembers.MemberID, GovMembers.TypeOfMember, GovMembers.LinkID, GovMembers.Sname, " +
            "GovMembers.Fname, GovMembers.Initials, GovMembers.Title, GovMembers.Race, " +
            "GovMembers.Gender, GovMembers.LangHome, GovMembers.Lang2nd, GovMembers.TelCode, " +
            "GovMembers.TelNumber, GovMembers.CellPhone, GovMembers.FaxCode, GovMembers.FaxNumber, " +
            "GovMembers.Email, GovMembers.pAddress1, GovMembers.pAddress2, GovMembers.pAddress3, " +
            "GovMembers.pAddressCode, GovMembers.PoliceStationName, GovMembers.PoliceStationNo, GovMembers.PoliceStationTelCode, " +
            "GovMembers.PoliceStationTelNumber, GovMembers.PoliceStationAddress1,  GovMembers.PoliceStationAddress2, GovMembers.PoliceStationAddress3, " +
            "GovMembers.PoliceStationAddressCode,  GovMembers.PoliceCommanderInitials, GovMembers.PoliceCommanderSname, GovMembers.PoliceCommanderRank,  " +
            "GovMembers.PoliceCommanderTelCode, GovMembers.PoliceCommanderTelNumber, GovMembers.PoliceMemberRank,  " +
            "GovMemberShips.GovType, GovMemberShips.Status, GovMemberShips.Capacity, GovMemberShips.DateElected,GovMemberShips.DateResigned, " + _
            " ''  as IDNumber, GovMemberShips.TermEnds, GovMemberShips.EdLevel FROM GovMembers INNER JOIN GovMemberShips  " +
            "ON GovMembers.MemberID = GovMemberShips.MemberID  where TypeOfMember NOT IN ('CS Educator','Parent\Guardian','Principal','Other Staff', 'Learner Representative');"

    End Sub

    ''' <summary>
    ''' The IN subquery returns each member at most once, even with several active memberships, so
    ''' this yields one row per member. It selects no membership columns, and only status 'A' counts
    ''' as active.
    ''' </summary>
    Private Sub GetSchoolGovernanceSqlScript(transactionCategoryId As String)
        sql =
            "SELECT GovMembers.MemberID, GovMembers.TypeOfMember, GovMembers.LinkID, GovMembers.Sname, " +
            "GovMembers.Fname, GovMembers.Initials, GovMembers.Title, GovMembers.Race, " +
            "GovMembers.Gender, GovMembers.LangHome, GovMembers.Lang2nd, GovMembers.TelCode, " +
            "GovMembers.TelNumber, GovMembers.CellPhone, GovMembers.FaxCode, GovMembers.FaxNumber, " +
            "GovMembers.Email, GovMembers.pAddress1, GovMembers.pAddress2, GovMembers.pAddress3, " +
            "GovMembers.pAddressCode, GovMembers.PoliceStationName, GovMembers.PoliceStationNo, GovMembers.PoliceStationTelCode, " +
            "GovMembers.PoliceStationTelNumber, GovMembers.PoliceStationAddress1,  GovMembers.PoliceStationAddress2, GovMembers.PoliceStationAddress3, " +
            "GovMembers.PoliceStationAddressCode,  GovMembers.PoliceCommanderInitials, GovMembers.PoliceCommanderSname, GovMembers.PoliceCommanderRank,  " +
            "GovMembers.PoliceCommanderTelCode, GovMembers.PoliceCommanderTelNumber, GovMembers.PoliceMemberRank,  " +
            "''  as IDNumber " +
            "FROM GovMembers WHERE GovMembers.MemberID IN (SELECT GovMemberShips.MemberID from GovMemberShips  where GovMemberShips.Status = 'A');"
    End Sub

    ''' <summary>
    ''' Selects the same columns as GetSGBInfo with one row per membership, but has no TypeOfMember
    ''' filter, so every member type and every membership status is included.
    ''' </summary>
    Private Sub GetSGBSqlScript()
        sql =
            "SELECT GovMembers.MemberID, GovMembers.TypeOfMember, GovMembers.LinkID, GovMembers.Sname, " +
            "GovMembers.Fname, GovMembers.Initials, GovMembers.Title, GovMembers.Race, " +
            "GovMembers.Gender, GovMembers.LangHome, GovMembers.Lang2nd, GovMembers.TelCode, " +
            "GovMembers.TelNumber, GovMembers.CellPhone, GovMembers.FaxCode, GovMembers.FaxNumber, " +
            "GovMembers.Email, GovMembers.pAddress1, GovMembers.pAddress2, GovMembers.pAddress3, " +
            "GovMembers.pAddressCode, GovMembers.PoliceStationName, GovMembers.PoliceStationNo, GovMembers.PoliceStationTelCode, " +
            "GovMembers.PoliceStationTelNumber, GovMembers.PoliceStationAddress1,  GovMembers.PoliceStationAddress2, GovMembers.PoliceStationAddress3, " +
            "GovMembers.PoliceStationAddressCode,  GovMembers.PoliceCommanderInitials, GovMembers.PoliceCommanderSname, GovMembers.PoliceCommanderRank,  " +
            "GovMembers.PoliceCommanderTelCode, GovMembers.PoliceCommanderTelNumber, GovMembers.PoliceMemberRank,  " +
            "GovMemberShips.GovType, GovMemberShips.Status, GovMemberShips.Capacity, GovMemberShips.DateElected, GovMemberShips.DateResigned, " +
            " GovMemberShips.TermEnds, ''as IDNumber, GovMemberShips.EdLevel FROM GovMembers INNER JOIN GovMemberShips  " +
            "ON GovMembers.MemberID = GovMemberShips.MemberID;"
    End Sub

    ''' <summary>
    ''' Maps member-type text to a code without regard to case, since the text is lowercased first.
    ''' For example, "Police Member" becomes "police member" and gives "8". Any text not listed,
    ''' including the empty string that a DBNull converts to, gives "9". The result is a String
    ''' returned as Object.
    ''' </summary>
    Private Function GetTypeOfMemberID(columnValue) As Object
        Dim typeOfMemberID As String
        Select Case columnValue.ToString().ToLower()
            Case "principal"
                typeOfMemberID = "1"
            Case "cs educator"
                typeOfMemberID = "2"
            Case "other staff"
                typeOfMemberID = "3"

            ' The backslash is literal in a VB string, so only the exact text "parent\guardian"
            ' matches this case.
            Case "parent\guardian"
                typeOfMemberID = "4"
            Case "other parent"
                typeOfMemberID = "5"

            Case "learner representative"
                typeOfMemberID = "6"
            Case "co-opted"
                typeOfMemberID = "7"
            Case "police member"
                typeOfMemberID = "8"
            Case Else
                typeOfMemberID = "9"
        End Select
        Return (typeOfMemberID)
    End Function

    ''' <summary>
    ''' Writes the personnel bio elements under topLayoutNode1. Element order follows the order of
    ''' the calls, so reordering steps changes the XML layout. The checked first name becomes
    ''' personnelName and is used in later warnings, and nationalIDNumber and yearNow are passed on
    ''' to the next-of-kin step.
    ''' </summary>
    Private Sub CreatePersonnelBioDetails(rowIndex As Integer, personnelType As String, nationalIDNumber As String, yearNow As String)
        Dim columnValue As Object
        Dim personnelName As String = String.Empty

        ' TitleID
        columnValue = GetItemValue(rowIndex, "Title")
        ' The title text is converted to an ID by TitleHelper before it is written, and the same
        ' pattern applies to race and home language below.
        columnValue = TitleHelper.GetTitleID(columnValue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TitleID", Nothing, Nothing, columnValue)

        ' Educator/Staff First Name
        columnValue = GetItemValue(rowIndex, "FName")
        columnValue = CheckPersonnelFirstNameOrSurnameLength(columnValue, personnelType, "first name")
        ' personnelName keeps the checked, possibly truncated first name, so later warnings
        ' identify the person by first name only.
        personnelName = columnValue
        CreatePersonnelFirstName(columnValue)

        ' Educator/Staff Surname
        columnValue = GetItemValue(rowIndex, "SName")
        columnValue = CheckPersonnelFirstNameOrSurnameLength(columnValue, personnelType, "surname")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelSurname", Nothing, Nothing, columnValue)

        '   Persal number 
        columnValue = GetItemValue(rowIndex, "PersalNumber")
        ' The Persal number is limited by the PersalNumber setting, or 15 characters when that
        ' setting is absent.
        columnValue = CheckPersalNumber(columnValue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersalNumber", Nothing, Nothing, columnValue)

        ' SACE number
        columnValue = GetItemValue(rowIndex, "DepCode")
        columnValue = CheckSaceNumber(columnValue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SACENumber", Nothing, Nothing, columnValue)

        ' Gender
        columnValue = GetItemValue(rowIndex, "Gender")
        CreateGenderNode(columnValue)


        ' PopulationGroupID
        columnValue = GetItemValue(rowIndex, "Race")
        columnValue = RaceHelper.GetRaceID(columnValue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PopulationGroupID", Nothing, Nothing, columnValue)

        '  BirthDate
        columnValue = ds.Tables(0).Rows(rowIndex)("BirthDate") ' This special one because we only use the date excluding time
        ' The raw cell, which may be DBNull, goes straight to GetValidDate without passing through
        ' GetItemValue.
        columnValue = GetValidDate(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BirthDate", Nothing, Nothing, columnValue)

        ' MaritalStatusID
        columnValue = GetMaritalStatus(GetItemValue(rowIndex, "maritalstatus"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "MaritalStatusID", Nothing, Nothing, columnValue)

        ' Personnel contact details
        CreatePersonnelContactdetails(rowIndex, personnelType, personnelName)

        ' Personnel next-of-kin details
        CreateNextOfKinDetails(rowIndex, nationalIDNumber, yearNow, personnelType)

        ' Personnel address
        CreatePersonnelAddress(rowIndex, personnelName)

        'LanguageID
        columnValue = GetItemValue(rowIndex, "HomeLanguage")
        columnValue = LanguageHelper.GetLanguageID(columnValue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HomeLanguageID", Nothing, Nothing, columnValue)

        ' MedicalAidName
        columnValue = GetItemValue(rowIndex, "MedName")
        columnValue = CheckMedicalAidLength(columnValue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "MedicalAidName", Nothing, Nothing, columnValue)

        ' MedicalAidNumber
        columnValue = GetItemValue(rowIndex, "MedNo")
        columnValue = CheckMedicalAidNumberLength(columnValue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "MedicalAidNumber", Nothing, Nothing, columnValue)

        ' MedicalAidMainMember
        columnValue = GetItemValue(rowIndex, "MainMember")
        ' MainMember is written exactly as read, with no length check.
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "MedicalAidMainMember", Nothing, Nothing, columnValue)

        ' Disability
        CreatePersonnelDisability(rowIndex)
        ' Date education service commenced
        columnValue = ds.Tables(0).Rows(rowIndex)("DateJoined") ' This special one because we only use the date excluding time
        ' The raw DateJoined cell is passed on in the same way as BirthDate, skipping
        ' GetItemValue.
        CreatePersonnelDateRegisteredAtSchool(columnValue)

        ' Other bio info
        CreatePersonnelOtherBioInfo(rowIndex, personnelType)

    End Sub

    ''' <summary>
    ''' Limits a SACE number to the SaceNumber setting, or 50 characters when that setting is
    ''' missing or not an integer. Only the length is checked, not the content. For example, with a
    ''' limit of 10, a 13-character value is logged and cut to its first 10 characters. A shorter
    ''' value is returned as the original object, while a cut one comes back as a String.
    ''' </summary>
    Private Function CheckSaceNumber(columnValue As Object, personnelName As String, personnelType As String) As Object
        Dim maxLength As Integer = 0
        ' An "E" in any case becomes "educator" and anything else becomes "staff member", for the
        ' warning text only. Reassigning the ByVal parameter does not change the caller's value.
        personnelType = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "educator", "staff member")
        If (Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings.Get("SaceNumber"), maxLength)) Then
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " sace number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                ' A negative configured length would make Length > maxLength true for every value,
                ' and Substring then throws for a negative length.
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        Else
            maxLength = 50
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " sace number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        End If

        Return columnValue
    End Function

    ''' <summary>
    ''' Uses the same truncate-and-warn scheme with the NameOrSurname setting and a fallback of 50.
    ''' personType is put into the message exactly as passed, with no translation from "E".
    ''' </summary>
    Private Function CheckNameOrSurname(columnValue As Object, personType As String, fieldType As String, ByVal personName As String) As Object
        Dim maxLength As Integer = 0
        If (Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings.Get("NameOrSurname"), maxLength)) Then
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personType & " " & fieldType & " " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personType & " name= " & personName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        Else
            maxLength = 50
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personType & " " & fieldType & " " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personType & " name= " & personName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        End If

        Return columnValue
    End Function


#Region "Data private Functions"
    ''' <summary>
    ''' Uses the Persal rule with the PersalNumber setting and a fallback of 15. For example, an
    ''' 18-character value with no setting is logged and cut to its first 15 characters.
    ''' </summary>
    Private Function CheckPersalNumber(columnValue As Object, personnelName As String, personnelType As String) As Object
        Dim maxLength As Integer = 0
        personnelType = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "educator", "staff member")
        If (Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings.Get("PersalNumber"), maxLength)) Then
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " persal number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        Else
            maxLength = 15
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " persal number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        End If

        Return columnValue
    End Function

    '   Income tax number
    Private Function CheckIncomeTaxLength(columnValue As Object, personnelName As String, personnelType As String) As Object
        Dim maxLength As Integer = 0
        personnelType = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "educator", "staff member")
        If (Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings.Get("IncomeTaxNo"), maxLength)) Then
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " income tax number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        Else
            maxLength = 20
            If (columnValue.ToString().Length > maxLength) Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " income tax number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        End If

        Return columnValue
    End Function

#End Region

End Class
