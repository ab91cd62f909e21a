' Builds the incidents section of the export by appending child elements through
' xmlp.addChildOfChild under the shared nodes topLayoutNode1 and topLayoutNode3, taking values
' from rows of the shared DataSet ds. PopulateLearners, PopulatePersonnel and PopulateParent each
' swap ds for a joined query over Seriousincidents, cache the linked parties into
' LearnerDetailList, PersonnelDetailList and ParentDetailsList, and then put the earlier ds back.
' CreateIncidentDetails then handles one incident row at a time. It dispatches on CompType and
' PerpType to lookups in those lists, and the lookups fall back to default writers when a list is
' empty. The 'comp' and 'perp' tags built in the queries are the keys those lookups match on, so
' both sides must keep the same literals.
Imports System.Xml
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Data.SqlClient

Partial Public Class SASamsInterfaceProcessor

    'Defined for XML process



    Private Sub CreateSGBElements(ByVal sgbMemberDetails As SGBMemberDetails)

        ' sgbElementValue is reused as an Object for every element, so each addChildOfChild call
        ' receives whatever type the source member or lookup returns.
        Dim sgbElementValue As Object

        Dim typeOfMemberID As String = String.Empty

        ' The mapped member type is also kept as a string because it decides the status element
        ' below.
        sgbElementValue = GetTypeOfMemberID(sgbMemberDetails.TypeOfMember)
        typeOfMemberID = CType(sgbElementValue, String)


        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TypeOfMemberID", , , sgbElementValue)

        sgbElementValue = sgbMemberDetails.DateElected

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DateElected", , , sgbElementValue)

        ' Type and capacity go through lookups before output, while education level, term end and
        ' resignation date below are written as they come from sgbMemberDetails.
        sgbElementValue = GetCapacityID(sgbMemberDetails.Capacity)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SGBCapacityID", , , sgbElementValue)

        sgbElementValue = sgbMemberDetails.MembershipStatus

        ' Type "8" members always get status "3" whatever MembershipStatus holds; for any other
        ' type, "A" in any letter case gives 1, and every other value, including empty, gives 2.
        If typeOfMemberID = "8" Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SGBStatusID", , , "3") ' '3' Unknown
        Else
            ' IIf yields a boxed Integer here, so the status reaches the XML as 1 or 2 rather than
            ' as a string.
            sgbElementValue = IIf(sgbElementValue.ToString().Equals("A", StringComparison.InvariantCultureIgnoreCase), 1, 2)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SGBStatusID", , , sgbElementValue)
        End If


        sgbElementValue = sgbMemberDetails.EdLevel
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LevelOfEducationID", , , sgbElementValue)

        sgbElementValue = sgbMemberDetails.TermEnds
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SGBTermEnds", , , sgbElementValue)

        sgbElementValue = sgbMemberDetails.DateResigned
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SGBDateResigned", , , sgbElementValue)

    End Sub

    ''' <summary>
    ''' Writes a fixed placeholder member under topLayoutNode3 with the same element names and order
    ''' as CreateSGBElements: type "8", a fixed elected-date string in yyyyMMdd form, capacity "4",
    ''' status "3", and empty education, term-end and resignation values.
    ''' </summary>
    Private Sub DefaultParentSGBDetails()
        Dim sgbElementValue As Object


        ' Type "8" here matches the case in CreateSGBElements that pins status to "3", so both
        ' writers give that type the same status.
        Dim typeOfMember As String = "8"
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "TypeOfMemberID", , , typeOfMember)

        sgbElementValue = "19000101"
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DateElected", , , sgbElementValue)

        Const sgbCapacityID As String = "4" 'Other
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBCapacityID", , , sgbCapacityID)

        Const sgbStatusID As String = "3" 'Unknown
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBStatusID", , , sgbStatusID)


        sgbElementValue = String.Empty
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LevelOfEducationID", , , sgbElementValue)

        sgbElementValue = String.Empty
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBTermEnds", , , sgbElementValue)

        sgbElementValue = String.Empty
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBDateResigned", , , sgbElementValue)
    End Sub

    ''' <summary>
    ''' Copies one row of the current ds into police elements in a fixed order; several element
    ''' names differ from their source columns, e.g. PoliceStationNo feeds PoliceStationNumber and
    ''' PoliceCommanderSname feeds PoliceCommanderSurname, so renaming either side needs both
    ''' updated.
    ''' </summary>
    Private Sub CreatePoliceStationDetails(ByVal rowIndex As Integer)
        Dim policeStationDetailsColVal As Object

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationName", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationNo")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationNumber", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationTelCode")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationTelephoneCode", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationTelNumber")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationTelephoneNumber", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationAddress1")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationAddress1", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationAddress2")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationAddress2", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationAddress3")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationAddress3", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceStationAddressCode")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceStationAddressCode", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceCommanderInitials")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceCommanderInitials", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceCommanderSname")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceCommanderSurname", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceCommanderRank")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceCommanderRank", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceCommanderTelCode")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceCommanderTelephoneCode", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceCommanderTelNumber")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceCommanderTelephoneNumber", , , policeStationDetailsColVal)

        policeStationDetailsColVal = GetItemValue(rowIndex, "PoliceMemberRank")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PoliceMemberRank", , , policeStationDetailsColVal)

    End Sub

    Private Sub GetSchoolIncidentsInfo(ByVal transactionCategoryId As String)

        Dim currentYear As String
        currentYear = Format(DateTime.Now, "yyyy")

        ' Only assigns the shared sql field, filtering datayear by the four-digit year of the
        ' local clock; a getRows call has to follow before ds holds these rows.
        sql = "select * from Seriousincidents where datayear='" & currentYear & "'"

    End Sub

    ''' <summary>
    ''' Fills LearnerDetailList with learners linked to a serious incident as complainant (CompType
    ''' 1, tagged 'comp') or as perpetrator (PerpType 1, tagged 'perp'); GetLearnerDetails later
    ''' searches this list by id and tag.
    ''' </summary>
    Private Sub PopulateLearners()
        Dim currentYear As String
        Dim rowIndex As Integer
        Dim oLearnerDetails As New LearnerDetails
        currentYear = Format(DateTime.Now, "yyyy")
        ' getRows replaces the shared ds, so the current DataSet is parked in dsPrevious and
        ' restored in Finally; without that, callers walking incident rows would continue over the
        ' learner result. dsPrevious is a single shared field, so these Populate methods must not
        ' nest.
        dsPrevious = ds

        Try

            ' UNION drops rows identical in every column, so a learner in several incidents in the
            ' same role yields one entry; the LearnerType literals must stay 'comp' and 'perp' to
            ' match the lookup.
            sql = " Select l.id, l.accessionNo,l.fname,l.sname,l.idno,l.grade, 'comp' as LearnerType from learner_info as l inner join Seriousincidents as s on l.id=s.CompLinkID where s.CompType = 1 UNION  Select l.id, l.accessionNo,l.fname,l.sname,l.idno,l.grade, 'perp' as LearnerType from learner_info as l  inner join Seriousincidents as s on l.id=s.PerpLinkID  where s.PerpType=1"
            getRows(sql)

            ' GetItemValue reads from ds, which at this point holds the learner query result, not
            ' the incident rows.
            For rowIndex = 0 To ds.Tables(0).Rows.Count - 1
                oLearnerDetails = New LearnerDetails(GetItemValue(rowIndex, "id"), GetItemValue(rowIndex, "accessionNo"), GetItemValue(rowIndex, "fname"), GetItemValue(rowIndex, "sname"), GetItemValue(rowIndex, "idno"), GetItemValue(rowIndex, "grade"), GetItemValue(rowIndex, "LearnerType"))
                LearnerDetailList.Add(oLearnerDetails)
            Next
        Finally
            ds = dsPrevious
        End Try


    End Sub

    ''' <summary>
    ''' Same save, query, cache and restore pattern for personnel: educators (type 3, tagged 'E')
    ''' and staff members (type 4, tagged 'S'), each as complainant and perpetrator, all projected
    ''' to one column set so the four selects can be combined.
    ''' </summary>
    Private Sub PopulatePersonnel()
        Dim currentYear As String
        Dim rowIndex As Integer
        Dim oPersonnelDetails As New PersonnelDetails
        currentYear = Format(DateTime.Now, "yyyy")
        dsPrevious = ds


        Try

            sql = "select ed.EdID as PersonnelID,ed.FName,ed.SName,ed.IDNumber,ed.PersalNumber, 'E' as personneltype,'comp' as incidenttype from educators as ed  inner join Seriousincidents as s on ed.EdID=s.CompLinkID where s.CompType=3"
            ' UNION ALL keeps duplicates, so a person in several incidents appears several times;
            ' the lookup stops at the first match, so repeats change nothing in the output.
            sql = sql & " UNION ALL"
            sql = sql & " select  ed.EdID as PersonnelID,ed.FName,ed.SName,ed.IDNumber,ed.PersalNumber,'E' as personneltype,'perp' as incidenttype from educators as ed  inner join Seriousincidents as s on ed.EdID=s.PerpLinkID where s.PerpType=3"
            sql = sql & " UNION ALL"
            sql = sql & " select StaffID as PersonnelID,sm.FName,sm.SName,sm.IDNumber,sm.PersalNumber,'S' as personneltype,'comp' as incidenttype  from StaffMembers as sm inner join Seriousincidents as s on sm.StaffID=s.CompLinkID where s.CompType=4"
            sql = sql & " UNION ALL"
            sql = sql & " select StaffID as PersonnelID,sm.FName,sm.SName,sm.IDNumber,sm.PersalNumber, 'S' as personneltype,'perp' as incidenttype  from StaffMembers as sm inner join Seriousincidents as s on sm.StaffID=s.PerpLinkID where s.PerpType=4"
            getRows(sql)

            For rowIndex = 0 To ds.Tables(0).Rows.Count - 1
                oPersonnelDetails = New PersonnelDetails(GetItemValue(rowIndex, "PersonnelID"), GetItemValue(rowIndex, "fname"), GetItemValue(rowIndex, "sname"), GetItemValue(rowIndex, "persalNumber"), GetItemValue(rowIndex, "IDNumber"), GetItemValue(rowIndex, "personneltype"), GetItemValue(rowIndex, "incidenttype"))
                PersonnelDetailList.Add(oPersonnelDetails)
            Next
        Finally
            ds = dsPrevious
        End Try

    End Sub

    ''' <summary>
    ''' Caches parents linked as complainant (CompType 2) or perpetrator (PerpType 2) into
    ''' ParentDetailsList, using the same ds swap as the other Populate methods; GetParentDetails
    ''' matches on ParentId and the IncidentType tag.
    ''' </summary>
    Private Sub PopulateParent()
        Dim currentYear As String
        Dim rowIndex As Integer
        Dim oParentDetails As New ParentDetails
        currentYear = Format(DateTime.Now, "yyyy")
        dsPrevious = ds

        Try

            sql = " select ParentId,FName,SName,IDNumber,'comp' as IncidentType  from  parent_info inner join Seriousincidents as s on parent_info.ParentId=s.CompLinkID where s.CompType=2  UNION  select ParentId,FName,SName,IDNumber,'perp' as IncidentType  from parent_info  inner join Seriousincidents as s on parent_info.ParentId=s.PerpLinkID where s.PerpType=2 "
            getRows(sql)

            For rowIndex = 0 To ds.Tables(0).Rows.Count - 1
                oParentDetails = New ParentDetails(GetItemValue(rowIndex, "ParentId"), GetItemValue(rowIndex, "fname"), GetItemValue(rowIndex, "sname"), GetItemValue(rowIndex, "IDNumber"), GetItemValue(rowIndex, "incidenttype"))
                ParentDetailsList.Add(oParentDetails)
            Next
        Finally
            ds = dsPrevious
        End Try


    End Sub

    ''' <summary>
    ''' Writes one incident's elements for row rowIndex of the current ds: date, key and type, then
    ''' the complainant and perpetrator blocks, then the report and status flags and the comments.
    ''' The Populate methods must run first; with empty lists the lookups go to the default writers.
    ''' </summary>
    Private Sub CreateIncidentDetails(ByVal rowIndex As Integer)

        Dim incidentDetailColVal As Object
        Dim formattedDate As Object


        ' A missing or DBNull date becomes an empty element; any other value goes through
        ' Convert.ToDateTime and is written as yyyyMMdd with the invariant culture, so month 3,
        ' day 5 ends in 0305 with no separators, whatever the machine locale.
        If ds.Tables(0).Rows(rowIndex).Item("IncDate") Is Nothing Or ds.Tables(0).Rows(rowIndex).Item("IncDate") Is DBNull.Value Then
            formattedDate = String.Empty
        Else
            Dim incdentDate As Date = Convert.ToDateTime(ds.Tables(0).Rows(rowIndex).Item("IncDate"))
            formattedDate = incdentDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End If

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "IncidentDate", , , formattedDate)

        incidentDetailColVal = GetItemValue(rowIndex, "ID")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "IncidentRecordKey", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "IncType")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "IncidentTypeID", , , incidentDetailColVal)

        '----------------------------------------------------------------------------------------------'
        '------------------------COMPLAIN DETAILS------------------------------------------------------'

        incidentDetailColVal = ds.Tables(0).Rows(rowIndex).Item("CompType")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ComplainantTypeID", , , incidentDetailColVal)

        ' CompType is read straight from the row rather than through GetItemValue, and Select Case
        ' compares that raw value with the string codes: 1 learner, 2 parent, 3 educator, 4 staff
        ' member; any other value goes to DefaultComplainantOtherDetails.
        Select Case incidentDetailColVal
            Case "1" 'Learner
                GetLearnerDetails(rowIndex, "comp")
            Case "2" 'Parent
                GetParentDetails(rowIndex, "comp")
            Case "3" 'Educator
                GetPersonnelIncidentDetails(rowIndex, "E", "comp")
            Case "4" 'Staff Member
                GetPersonnelIncidentDetails(rowIndex, "S", "comp")
            Case Else ' Unknown/Unspecified/Other
                DefaultComplainantOtherDetails(rowIndex, "comp")
        End Select

        '----------------------------------------------------------------------------------------------'
        '------------------------PERPETRATOR DETAILS---------------------------------------------------'

        incidentDetailColVal = ds.Tables(0).Rows(rowIndex).Item("PerpType")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PerpetratorTypeID", , , incidentDetailColVal)

        ' The perpetrator block repeats the same dispatch with the 'perp' tag, which makes the
        ' helpers use PerpLinkID and the other Perp columns and the Perpetrator element prefix.
        Select Case incidentDetailColVal
            Case "1" 'Learner
                GetLearnerDetails(rowIndex, "perp")
            Case "2" 'Parent
                GetParentDetails(rowIndex, "perp")
            Case "3" 'Educator
                GetPersonnelIncidentDetails(rowIndex, "E", "perp")
            Case "4" 'Staff Member
                GetPersonnelIncidentDetails(rowIndex, "S", "perp")
            Case Else ' Unknown/Unspecified/Other
                DefaultComplainantOtherDetails(rowIndex, "perp")
        End Select

        ' A flag is written as "1" only when the value equals "True"; anything else becomes "0".
        ' The same rule applies to the SAPS report flag and the three status flags below.
        incidentDetailColVal = GetItemValue(rowIndex, "RepToPDE")
        incidentDetailColVal = IIf(incidentDetailColVal = "True", "1", "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CaseReportedToPDE", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "RepToSACE")
        incidentDetailColVal = IIf(incidentDetailColVal = "True", "1", "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CaseReportedToSACE", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "RepToSAP")
        incidentDetailColVal = IIf(incidentDetailColVal = "True", "1", "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CaseReportedToSAPS", , , incidentDetailColVal)

        ' The station name and case number are passed through unchanged, even when the SAPS flag
        ' above is "0".
        incidentDetailColVal = GetItemValue(rowIndex, "RepSAPStation")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SAPStationName", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "RepSAPCaseNo")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SAPSCaseNumber", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "StatusHearing")
        incidentDetailColVal = IIf(incidentDetailColVal = "True", "1", "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CasePendingHearing", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "StatusSuspension")
        incidentDetailColVal = IIf(incidentDetailColVal = "True", "1", "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CaseSuspended", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "StatusWithdrawn")
        incidentDetailColVal = IIf(incidentDetailColVal = "True", "1", "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CaseWithdrawn", , , incidentDetailColVal)

        incidentDetailColVal = GetItemValue(rowIndex, "Comments")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Comments", , , incidentDetailColVal)

    End Sub

    ''' <summary>
    ''' Writes the four party elements for a learner. partyLinkID comes from CompLinkID or
    ''' PerpLinkID, and the first LearnerDetailList entry with that id and the same tag supplies the
    ''' name, surname, grade and ID number. An empty list sends the row to
    ''' DefaultComplainantLearnerDetails, which parses the name text on the incident row instead.
    ''' </summary>
    Private Sub GetLearnerDetails(ByVal rowIndex As Integer, ByVal incidentType As String)
        Dim partyRole As String
        Dim gradeID As String
        Dim partyLinkID As String
        If incidentType = "comp" Then
            partyLinkID = GetItemValue(rowIndex, "CompLinkID")
            partyRole = "Complainant"
        Else
            partyLinkID = GetItemValue(rowIndex, "PerpLinkID")
            partyRole = "Perpetrator"
        End If

        If LearnerDetailList IsNot Nothing And LearnerDetailList.Count > 0 Then
            For Each l As LearnerDetails In LearnerDetailList
                ' Both id and tag must match, since the cache holds separate 'comp' and 'perp'
                ' entries for the same learner.
                If l.LearnerID = partyLinkID And l.IncidentType = incidentType Then
                    gradeID = l.Grade
                    ' Blank grades are written as they are; anything else is mapped through
                    ' GetGradeID before output.
                    If Not String.IsNullOrWhiteSpace(gradeID) Then
                        gradeID = GetGradeID(gradeID)
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, partyRole + "Name", , , l.LearnerFirstName)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, partyRole + "Surname", , , l.Surname)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, partyRole + "GradeID", , , gradeID)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, partyRole + "NationalIDNo", , , l.IDNumber)
                    ' The ID number element is encrypted right after it is added, by element name
                    ' with the "lurits" argument; each party writer in this file pairs these two
                    ' calls, so a new writer should keep them together.
                    xmlp.encryptXML(partyRole + "NationalIDNo", "lurits")
                    Exit For
                End If
            Next
        Else
            DefaultComplainantLearnerDetails(rowIndex, incidentType)
        End If
    End Sub

    ''' <summary>
    ''' Expects text shaped as surname, comma, name, colon, rest, and returns the part between the
    ''' first comma and the first colon: for "AB,CD:E" the comma is at 2, so the start is 3; the
    ''' colon is at 5, so the length is 5 - 3 = 2, giving "CD". An empty string comes back
    ''' unchanged; text without a colon after the comma makes Substring throw.
    ''' </summary>
    Private Function GetComplainantName(ByVal complainantName As String) As String
        If complainantName.Length > 0 Then
            Dim subStringStart As Integer
            Dim subStringLength As Integer
            subStringStart = complainantName.IndexOf(",")
            subStringStart = subStringStart + 1

            subStringLength = complainantName.IndexOf(":")
            subStringLength = subStringLength - subStringStart

            complainantName = complainantName.Substring(subStringStart, subStringLength)
        End If
        Return complainantName
    End Function

    ''' <summary>
    ''' Returns the text before the first colon, e.g. "AB,CD:E" gives "AB,CD"; an empty string is
    ''' returned as is, and text with no colon gives a length of -1 and a Substring exception.
    ''' </summary>
    Private Function GetOtherComplainantName(ByVal complainantName As String) As String
        If complainantName.Length > 0 Then
            Dim subStringStart As Integer
            Dim subStringLength As Integer
            subStringStart = 0

            subStringLength = complainantName.IndexOf(":")

            complainantName = complainantName.Substring(subStringStart, subStringLength)
        End If
        Return complainantName
    End Function

    ''' <summary>
    ''' Returns the text before the first comma, e.g. "AB,CD:E" gives "AB"; empty text and a missing
    ''' separator behave as in the name helpers above.
    ''' </summary>
    Private Function GetComplainantSurname(ByVal complainantSurname As String) As String
        If complainantSurname.Length > 0 Then
            Dim subStringStart As Integer
            Dim subStringLength As Integer
            subStringStart = 0

            subStringLength = complainantSurname.IndexOf(",")

            complainantSurname = complainantSurname.Substring(subStringStart, subStringLength)
        End If
        Return complainantSurname
    End Function

    ''' <summary>
    ''' Fallback for a learner party when LearnerDetailList is empty: the name and surname are cut
    ''' from the CompName or PerpName text with the helpers above, the grade comes from CompGrade or
    ''' PerpGrade, and the ID number element is written empty but still passed to encryptXML.
    ''' </summary>
    Private Sub DefaultComplainantLearnerDetails(ByVal rowIndex As Integer, ByVal incidentType As String)
        Dim complainantName As String
        Dim complainantSurname As String
        Dim complainant As String
        If incidentType = "comp" Then
            complainant = "Complainant"
        Else
            complainant = "Perpetrator"
        End If
        ' IIf evaluates both arguments, so GetItemValue is called for both the Comp and the Perp
        ' column on every row; both columns must exist in the incident result.
        complainantName = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))

        complainantName = GetComplainantName(complainantName)
        complainantSurname = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))
        complainantSurname = GetComplainantSurname(complainantSurname)

        Dim gradeID As String = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompGrade"), GetItemValue(rowIndex, "PerpGrade"))

        If Not String.IsNullOrWhiteSpace(gradeID) Then
            gradeID = GetGradeID(gradeID)
        End If

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "Name", , , complainantName)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "Surname", , , complainantSurname)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "GradeID", , , gradeID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "NationalIDNo", , , "")
        xmlp.encryptXML(complainant & "NationalIDNo", "lurits")
    End Sub

    ''' <summary>
    ''' Parent counterpart of GetLearnerDetails: the entry is matched on ParentID and tag, but the
    ''' grade is read from the incident row rather than from the cache.
    ''' </summary>
    Private Sub GetParentDetails(ByVal rowIndex As Integer, ByVal incidentType As String)
        Dim complainant As String
        Dim gradeID As Object
        Dim partyLinkID As String

        If incidentType = "comp" Then
            partyLinkID = GetItemValue(rowIndex, "CompLinkID")
            complainant = "Complainant"
        Else
            partyLinkID = GetItemValue(rowIndex, "PerpLinkID")
            complainant = "Perpetrator"
        End If

        If ParentDetailsList IsNot Nothing And ParentDetailsList.Count > 0 Then
            For Each l As ParentDetails In ParentDetailsList
                If l.ParentID = partyLinkID And l.IncidentType = incidentType Then
                    ' The column name is built from the tag, giving "compgrade" or "perpgrade", so
                    ' the tag literals and these column names must stay in step.
                    gradeID = GetItemValue(rowIndex, incidentType + "grade")
                    If Not String.IsNullOrWhiteSpace(gradeID) Then
                        gradeID = GetGradeID(gradeID)
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "Name", , , l.ParentName)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "Surname", , , l.ParentSurname)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "GradeID", , , gradeID)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "NationalIDNo", , , l.ParentIDNumber)
                    xmlp.encryptXML(complainant & "NationalIDNo", "lurits")
                    Exit For
                End If
            Next
        Else
            DefaultComplainantParentDetails(rowIndex, incidentType)
        End If
    End Sub
    ''' <summary>
    ''' Personnel counterpart: personnelIndicator "E" or "S" must match the personneltype literal
    ''' from PopulatePersonnel, which tells apart an educator and a staff member who share an id.
    ''' The grade is always written empty for personnel.
    ''' </summary>
    Private Sub GetPersonnelIncidentDetails(ByVal rowIndex As Integer, ByVal personnelIndicator As String, ByVal incidentType As String)
        Dim complainant As String
        Dim personnelID As String
        If incidentType = "comp" Then
            personnelID = GetItemValue(rowIndex, "CompLinkID")
            complainant = "Complainant"
        Else
            personnelID = GetItemValue(rowIndex, "PerpLinkID")
            complainant = "Perpetrator"
        End If

        If PersonnelDetailList IsNot Nothing And PersonnelDetailList.Count > 0 Then
            For Each l As PersonnelDetails In PersonnelDetailList
                If l.personnelID = personnelID And l.PersonnelType = personnelIndicator And l.IncidentType = incidentType Then
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "Name", , , l.PersonnelFirstName)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "Surname", , , l.Surname)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "GradeID", , , "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, complainant + "NationalIDNo", , , l.IDNumber)
                    xmlp.encryptXML(complainant & "NationalIDNo", "lurits")
                    Exit For
                End If
            Next
        Else
            DefaultComplainantPersonnelDetails(rowIndex, incidentType)
        End If
    End Sub

End Class
