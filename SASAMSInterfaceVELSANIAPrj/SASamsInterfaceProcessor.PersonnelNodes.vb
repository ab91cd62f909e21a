' Builds XML record elements for a learner's sub-records (blank parent fields, discipline,
' absence, subject task marks, grants) and for the headers of personnel, governance-member and
' serious-misconduct records, all by appending through xmlp. The methods share class fields rather
' than passing nodes: topLayoutNode0 holds the current section, topLayoutNode1 the current
' personnel or parent record, and topLayoutNode3 the current learner sub-record, so a top-layout
' method must set these before the detail methods append to them. GetPersonnelInfo only writes
' query text into sql, and it unions educators and staff into one column layout. The personnel
' methods read the row at rowIndex of ds.Tables(0) and expect columns that query selects, such as
' IDNumber, personneltype, PersonnelID and LuritsNumber. Elements appear in the output in the
' order the calls are made.
Imports System.Collections.Generic
Imports SASAMSInterfaceHelpers
Imports System.Data.SqlClient
Partial Public Class SASamsInterfaceProcessor
    ''' <summary>
    ''' Appends a blank set of fields for one parent slot under topLayoutNode1, with each element
    ''' name suffixed by parentCounter, so counter 2 gives ParentNumber2 through ParentPostalCode2.
    ''' Every element goes to topLayoutNode1, so they become siblings in call order, and
    ''' nextLayoutNode1 only ends up holding the last one. topLayoutNode1 must already point at the
    ''' learner's record before this is called.
    ''' </summary>
    Private Sub DefaultLearnerParentInfo(ByVal parentCounter As Integer)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentNumber" & parentCounter.ToString, Nothing, Nothing, "")
        ' encryptXML gets the same suffixed name as the element just added, so the call has to
        ' follow the element's creation; none of the other parent fields are passed to it.
        xmlp.encryptXML("ParentNumber" & parentCounter.ToString, "lurits")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentTitleID" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentInitials" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentSurname" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentGenderID" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentPopulationGroupID" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentHomeLanguageID" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "RelationshipToLearnerID" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentHomeTelephoneCode" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentHomeTelephone" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentWorkTelephoneCode" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentWorkTelephone" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentCellphoneCode" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentCellphone" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentMaritalStatusID" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentStreetNo" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentStreetName" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentSuburb" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentTownCityID" & parentCounter.ToString, Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ParentPostalCode" & parentCounter.ToString, Nothing, Nothing, "")
    End Sub
    ''' <summary>
    ''' Writes one LearnerDisciplinary element for each entry in DisciplinaryList whose LearnerID
    ''' equals learnerID. No match writes nothing, and duplicate entries give duplicate elements.
    ''' Each element is appended under topLayoutNode0, so the learner section must be set first.
    ''' </summary>
    Private Sub CreateLearnerDisciplinaryData(ByVal yearNow As String, ByVal learnerID As Integer, ByVal luritsNumber As String)
        For Each disciplinaryRecord As DisciplinaryRecords In DisciplinaryList
            If disciplinaryRecord.LearnerID = learnerID Then
                ' topLayoutNode3 first holds the wrapper and is then reassigned to its Record
                ' child, so every field below nests inside Record rather than inside the wrapper.
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerDisciplinary", Nothing, Nothing, Nothing)
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
                ' Every entry is written with record type "1", whatever its contents.
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DisciplinaryRecordType", Nothing, Nothing, "1")
                Dim LevelOfMisconduct As String = disciplinaryRecord.LevelOfMisconduct
                ' A value longer than one character is cut to its last character, so "Level 3"
                ' becomes "3". An empty or one-character value passes through unchanged.
                If (LevelOfMisconduct <> "" And LevelOfMisconduct.Length > 1) Then
                    LevelOfMisconduct = LevelOfMisconduct.Substring(LevelOfMisconduct.Length - 1, 1)
                End If
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LevelOfMisconduct", Nothing, Nothing, LevelOfMisconduct)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DemeritPoints", Nothing, Nothing, disciplinaryRecord.Demerit)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "MisconductCodeID", Nothing, Nothing, disciplinaryRecord.MisconductCode)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ActionCodeID", Nothing, Nothing, disciplinaryRecord.ActionCode)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DisciplinedBy", Nothing, Nothing, disciplinaryRecord.DisciplinedBy)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "AuthorisedBy", Nothing, Nothing, disciplinaryRecord.AuthorisedBy)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "OutsideReferralAgency", Nothing, Nothing, disciplinaryRecord.Agency)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NumberOfSuspensionDays", Nothing, Nothing, disciplinaryRecord.Suspension)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "MisconductDate", Nothing, Nothing, disciplinaryRecord.MisconductDate)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ExpulsionDate", Nothing, Nothing, disciplinaryRecord.ExpulsionDate)
                ' The option is written as mapped by GetDisciplineOption, not as the raw stored
                ' value.
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DisciplineOption", Nothing, Nothing, GetDisciplineOption(disciplinaryRecord.DisciplineOption))
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "MisconductComments", Nothing, Nothing, disciplinaryRecord.Comments)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Follows the same shape as the discipline loop: one LearnerAbsenteeism/Record pair for each
    ''' matching entry in AbsenteeismList. Here learnerID is a string, so the match is a string
    ''' comparison.
    ''' </summary>
    Private Sub CreateLearnerAbsenteeismData(ByVal yearNow As String, ByVal learnerID As String, ByVal luritsNumber As String)
        For Each AbsenteeismRecord As LearnerAbsenteeism In AbsenteeismList
            If AbsenteeismRecord.LearnerID = learnerID Then
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerAbsenteeism", Nothing, Nothing, Nothing)
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DateAbsent", Nothing, Nothing, AbsenteeismRecord.DateAbsent)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "AbsentReason", Nothing, Nothing, AbsenteeismRecord.Reason)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Queries each subject mark split by criterion for one learner and year, then writes one
    ''' LearnerSubjectTasks element per returned row, with the subject's LuritsCode as SubjectID.
    ''' </summary>
    Private Sub CreateLearnerSubjectTasksData(ByVal yearNow As String, ByVal learnerID As String, ByVal luritsNumber As String)
        sql = "select s.LuritsCode,ms.CriterionId,ms.Mark,ms.Term from Subjects s INNER JOIN ReportMarksSplits ms "
        ' Both values are embedded with their single quotes doubled, so a quote in the input
        ' cannot close the SQL literal; for example O'Neil becomes O''Neil.
        sql += " on s.Id = ms.SubjectId where ms.DataYear = '" & Replace(yearNow, "'", "''") & "' and ms.learnerid = '" & Replace(learnerID, "'", "''") & "'"
        getRows(sql)
        ' The loop bounds and GetItemValue both index ds.Tables(0) by row, so ds must hold this
        ' query's result once getRows returns. Zero rows writes nothing. A caller that was walking
        ' another result in ds has to keep it, as CreatePersonnelDetailNodes does with dsPrevious.
        For row As Integer = 0 To ds.Tables(0).Rows.Count - 1
            topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerSubjectTasks", Nothing, Nothing, Nothing)
            topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SubjectID", Nothing, Nothing, GetItemValue(row, "LuritsCode"))
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "TermID", Nothing, Nothing, GetItemValue(row, "Term"))
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "TaskID", Nothing, Nothing, GetItemValue(row, "CriterionId"))
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "TaskMark", Nothing, Nothing, GetItemValue(row, "Mark"))
        Next
    End Sub
    ''' <summary>
    ''' Checks four registration columns on the row at rowIndex. Each one that equals exactly "1"
    ''' gets its own LearnerGrantInformation record. Column prefixes map to codes as GrantC to "10",
    ''' Grant4 to "4", Grant5 to "5" and Grant9 to "9". For example, GrantCReg "1" with Grant9Reg
    ''' "1" gives two records, code 10 and then code 9.
    ''' </summary>
    Private Sub CreateLearnerGrants(ByVal rowIndex As Integer, ByVal yearNow As String, ByVal luritsNumber As String)
        If GetItemValue(rowIndex, "GrantCReg").Equals("1") Then
            ' The header call must come first, because it points topLayoutNode3 at the new Record
            ' that CreateGrantCodeAndNumber appends to. In the reverse order, the code fields
            ' would land in the previous record.
            CreateGrantRecordTypeInfo(yearNow, luritsNumber)
            CreateGrantCodeAndNumber("10", GetItemValue(rowIndex, "GrantCNo"), GetItemValue(rowIndex, "GrantCReceive"))
        End If
        If GetItemValue(rowIndex, "Grant4Reg").Equals("1") Then
            CreateGrantRecordTypeInfo(yearNow, luritsNumber)
            CreateGrantCodeAndNumber("4", GetItemValue(rowIndex, "Grant4No"), GetItemValue(rowIndex, "Grant4Receive"))
        End If
        If GetItemValue(rowIndex, "Grant5Reg").Equals("1") Then
            CreateGrantRecordTypeInfo(yearNow, luritsNumber)
            CreateGrantCodeAndNumber("5", GetItemValue(rowIndex, "Grant5No"), GetItemValue(rowIndex, "Grant5Receive"))
        End If
        If GetItemValue(rowIndex, "Grant9Reg").Equals("1") Then
            CreateGrantRecordTypeInfo(yearNow, luritsNumber)
            CreateGrantCodeAndNumber("9", GetItemValue(rowIndex, "Grant9No"), GetItemValue(rowIndex, "Grant9Receive"))
        End If
    End Sub
    ''' <summary>
    ''' Opens one grant record. The wrapper goes under topLayoutNode0, and its Record child (type 4)
    ''' is kept in topLayoutNode3, which then receives the EmisNumber, LearnerNumber and Year
    ''' fields.
    ''' </summary>
    Private Sub CreateGrantRecordTypeInfo(ByVal yearNow As String, ByVal luritsNumber As String)
        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerGrantInformation", Nothing, Nothing, Nothing)
        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
    End Sub
    ''' <summary>
    ''' Appends the receive indicator, code and number, in that order, to whatever Record
    ''' topLayoutNode3 currently holds.
    ''' </summary>
    Private Sub CreateGrantCodeAndNumber(ByVal grantCode As String, ByVal grantNumber As String, ByVal grantReceivingIndicator As String)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerGrantReceiveID", Nothing, Nothing, grantReceivingIndicator)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "GrantCode", Nothing, Nothing, grantCode)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "GrantNumber", Nothing, Nothing, grantNumber)
    End Sub
    ''' <summary>
    ''' Only builds the query text into sql and does not run it. The query takes rows from both
    ''' educators and StaffMembers where TSStatusFlag is 2 or 3 and the transaction category
    ''' matches. A literal personneltype column, 'E' or 'S', records which table each row came from.
    ''' </summary>
    Private Sub GetPersonnelInfo(ByVal transactionCategoryId As String)
        sql = "select  EdID as PersonnelID,FName,SName,Initials,Address1,Address2,Address3,Code,Tel1Code,Tel1,Tel2Code,Tel2,BirthDate,"
        sql += "IDNumber,DepCode,Subsidies,MedName,MedNo,Licenses as MainMember,Spouse,TaxNo, Academic,Institution,"
        sql += "Skills,DateJoined,ManagementPosition,PostLevel,UnionName,UnionNo,Professional,RegisterClass,PersalNumber,"
        sql += "Homelanguage,[2ndlanguage],Race,Title,Gender,EducatorType,MaritalStatus,DisabilityStatus,Actual,Acting,NatureofApointment,"
        sql += "Remuneration,Qualification,QualificationType, PreGradeR,[Secondary],GradeR,[Primary],LSEN,AcademicDegree,ProfessionalDegree,"
        sql += "TechnicalCerDip,ProfessionalDiploma,YearsExperience,[Time],InstructionLanguage,educators.[Status],SACE,EmailAddress,"
        sql += " ICTSkill,ICTUsage,CompUsage,Country,[Intermediate],TSStatusFlag,TSTransactionCategory,TSSentFileName,TSDateLastUpdate,"
        sql += "TSLastUpdatedBy,LuritsNumber,KinFName,KinSName,Enumber as EmergencyNumber,"
        sql += " SACitizen,WorkPermit,WorkPermitDate,WorkPermitNo,PrevSName,"
        sql += "'E' as personneltype from educators  where (TSStatusFlag = 2 or TSStatusFlag = 3) and TSTransactionCategory="
        sql += "'" & Replace(transactionCategoryId, "'", "''") & "'"
        ' Categories 13, 14 and 17 restrict rows to Status 'C', and 15 and 16 restrict them to
        ' 'A'. Any other category gets no status filter. The same filter is applied again to the
        ' staff half below.
        Select Case transactionCategoryId
            Case "13", "14", "17"
                sql += " and educators.Status = 'C'"
        End Select
        Select Case transactionCategoryId
            Case "15", "16"
                sql += " and educators.Status = 'A'"
        End Select

        ' UNION ALL pairs columns by position, not by name, so the staff half must list the same
        ' number of columns in the same order, using '' for columns only educators have. A new
        ' column has to be added at the same place in both halves. UNION ALL also keeps duplicate
        ' rows.
        sql += " UNION ALL "
        ' StaffID is aliased to PersonnelID so both halves share one id column, which
        ' CreatePersonnelDetailNodes reads.
        sql += "select StaffID as PersonnelID,FName,SName,Initials,Address1,Address2,Address3,Code,Tel1Code,Tel1,Tel2Code,Tel2,BirthDate,"
        sql += "IDNumber,''as DepCode,Subsidies,MedName,MedNo,'' as MainMember,Spouse,TaxNo, Academic,Institution,"
        sql += "Skills,DateJoined,ManagementPosition,'' as PostLevel,UnionName,UnionNo, Professional,''as RegisterClass,PersalNumber,"
        sql += "Homelanguage,''as [2ndlanguage],Race,Title,Gender,''as EducatorType,''as MaritalStatus,'' as DisabilityStatus,"
        sql += "''as Actual,''as Acting,''as NatureofApointment,Remuneration,''as Qualification,''as QualificationType,"
        sql += "''as PreGradeR,''as [Secondary], ''as GradeR,''as [Primary],''as LSEN,''as AcademicDegree,''as ProfessionalDegree,"
        sql += "''as TechnicalCerDip,''as ProfessionalDiploma,''as YearsExperience,"
        sql += "[Time],''as InstructionLanguage,StaffMembers.Status,''as SACE,"
        sql += " EmailAddress,ICTSkill,''as ICTUsage,'' as CompUsage,'' as Country,"
        sql += " [Intermediate],TSStatusFlag, TSTransactionCategory,TSSentFileName,TSDateLastUpdate,"
        sql += "TSLastUpdatedBy, LuritsNumber,''as KinFName,'' as KinSName,ENumber as EmergencyNumber,''"
        sql += " as SACitizen,''as WorkPermit,''as WorkPermitDate,''as WorkPermitNo,"
        sql += "''as PrevSName,'S' as personneltype  from StaffMembers  where (TSStatusFlag = 2 or TSStatusFlag = 3) and TSTransactionCategory="
        sql += "'" & Replace(transactionCategoryId, "'", "''") & "'"
        Select Case transactionCategoryId
            Case "13", "14", "17"
                sql += " and StaffMembers.Status = 'C'"
        End Select
        Select Case transactionCategoryId
            Case "15", "16"
                sql += " and StaffMembers.Status = 'A'"
        End Select
    End Sub

    ''' <summary>
    ''' Starts the personnel record for the row at rowIndex. Categories 13, 14 and 17 nest
    ''' PersonnelInformation, then PersonnelBiographical, then Record (type 2). Categories 15 and 16
    ''' put Record directly under PersonnelInformation. Any other category creates and appends
    ''' nothing, so topLayoutNode0 and topLayoutNode1 keep their earlier values.
    ''' </summary>
    Private Sub CreatePersonnelTopLayoutNode(ByVal transactionCategoryId As String, ByVal rowIndex As Integer)
        Select Case transactionCategoryId
            Case "13", "14", "15", "16", "17"
                topLayoutNode0 = xmlp.addChildOfChild(rootNode, "PersonnelInformation", Nothing, Nothing, Nothing)
        End Select
        Select Case transactionCategoryId
            Case "13", "14", "17"
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "PersonnelBiographical", Nothing, Nothing, Nothing)
        End Select
        Select Case transactionCategoryId
            Case "13", "14", "17"
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)
            Case "15", "16"
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "Record", "type", "2", Nothing)
        End Select


        Select Case transactionCategoryId
            Case "13", "14", "17"
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
        End Select
        Dim personnelType As String
        personnelType = GetItemValue(rowIndex, "personneltype")
        Dim personnelTypeName
        ' Only "E", in any letter case, gives Educator; 'S', an empty value or anything else gives
        ' StaffMember.
        personnelTypeName = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educator", "StaffMember")
        If transactionCategoryId = "13" Or transactionCategoryId = "14" Or transactionCategoryId = "17" Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelType", Nothing, Nothing, personnelTypeName)
        End If
        Dim idNumber
        idNumber = ds.Tables(0).Rows(rowIndex)("IDNumber")
        ' A missing or DBNull ID becomes an empty string, so the element is still written, just
        ' empty.
        If idNumber Is Nothing Or idNumber Is DBNull.Value Then
            idNumber = ""
        Else
            idNumber = CStr(idNumber)
        End If
        ' Element order differs by category and follows the call order. For 13, 14 and 17 it is
        ' ProvinceID, PersonnelType, PersonnelIDNumber, EmisNumber. For 15 and 16 it is
        ' EmisNumber, PersonnelType, PersonnelIDNumber. In both branches encryptXML is called only
        ' after PersonnelIDNumber exists.
        Select Case transactionCategoryId
            Case "13", "14", "17"
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelIDNumber", Nothing, Nothing, idNumber)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                xmlp.encryptXML("PersonnelIDNumber", "lurits")
            Case "15", "16"
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelType", Nothing, Nothing, personnelTypeName)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelIDNumber", Nothing, Nothing, idNumber)
                xmlp.encryptXML("PersonnelIDNumber", "lurits")
        End Select


    End Sub
    ''' <summary>
    ''' Category "31" opens new SGBMemberInformation and SGBMemberBiographical nodes. For any other
    ''' category, the Record is appended to whatever topLayoutNode1 an earlier call left. Every call
    ''' adds a type 2 Record with ProvinceID and EmisNumber.
    ''' </summary>
    Private Sub CreateSGBMemberTopLayoutNode(ByVal transactionCategoryId As String, ByVal rowIndex As Integer)
        If transactionCategoryId = "31" Then
            topLayoutNode0 = xmlp.addChildOfChild(rootNode, "SGBMemberInformation", Nothing, Nothing, Nothing)
        End If
        If transactionCategoryId = "31" Then
            topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "SGBMemberBiographical", Nothing, Nothing, Nothing)
        End If
        topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
    End Sub
    ''' <summary>
    ''' Works like the SGB member method, with SchoolGovernanceMember element names, and is also
    ''' keyed on "31"; outside "31" it reuses the existing topLayoutNode1.
    ''' </summary>
    Private Sub CreateSchoolGovernanceMemberTopLayoutNode(ByVal transactionCategoryId As String, ByVal rowIndex As Integer)
        If transactionCategoryId = "31" Then
            topLayoutNode0 = xmlp.addChildOfChild(rootNode, "SchoolGovernanceMemberInformation", Nothing, Nothing, Nothing)
        End If
        If transactionCategoryId = "31" Then
            topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "SchoolGovernanceMemberBiographical", Nothing, Nothing, Nothing)
        End If
        topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
    End Sub
    ''' <summary>
    ''' Uses the same pattern keyed on "33" with SeriousMisconduct element names. For other
    ''' categories, the Record goes under the current topLayoutNode1.
    ''' </summary>
    Private Sub CreateSeriousIncidentTopLayoutNode(ByVal transactionCategoryId As String, ByVal rowIndex As Integer)
        If transactionCategoryId = "33" Then
            topLayoutNode0 = xmlp.addChildOfChild(rootNode, "SeriousMisconductInformation", Nothing, Nothing, Nothing)
        End If
        If transactionCategoryId = "33" Then
            topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "SeriousMisconductDetails", Nothing, Nothing, Nothing)
        End If
        topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
    End Sub
    ''' <summary>
    ''' Only category "17" adds LURITSPersonnelID. A missing or DBNull value, or a value equal to 0,
    ''' is written as "0". Any other value is written as read, so 52341 stays 52341.
    ''' </summary>
    Private Sub CreatePersonnelID(ByVal transactionCategoryId As String, ByVal rowIndex As Integer)
        Select Case transactionCategoryId
            Case "17"
                Dim luritsNumber = ds.Tables(0).Rows(rowIndex)("LuritsNumber")
                If luritsNumber Is Nothing Or luritsNumber Is DBNull.Value Then
                    luritsNumber = "0"
                ElseIf luritsNumber = 0 Then
                    luritsNumber = "0"
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSPersonnelID", Nothing, Nothing, luritsNumber)
        End Select
    End Sub
    ''' <summary>
    ''' Runs only for categories 15 and 16. It reads PersonnelID and personneltype from the current
    ''' row before calling CreatePersonnelReasonLeftAndCauseOfDeath, because ds may no longer hold
    ''' the personnel result during that call.
    ''' </summary>
    Private Sub CreatePersonnelDetailNodes(ByVal transactionCategoryId As String, ByVal rowIndex As Integer)
        Select Case transactionCategoryId
            Case "15", "16"
                dsPrevious = ds
                Dim personnelId As String
                personnelId = ds.Tables(0).Rows(rowIndex)("PersonnelID")
                Dim personneltype As String
                personneltype = ds.Tables(0).Rows(rowIndex)("personneltype")
                CreatePersonnelReasonLeftAndCauseOfDeath(personnelId, transactionCategoryId, personneltype)
                ' Putting ds back must come before the LuritsNumber read; otherwise rowIndex would
                ' index whatever ds held after the call. dsPrevious is a single shared field, so
                ' this save and restore cannot be nested.
                ds = dsPrevious
                Dim luritsNumber = ds.Tables(0).Rows(rowIndex)("LuritsNumber")
                ' A missing or DBNull value becomes "0". Unlike CreatePersonnelID, a stored 0 is
                ' passed on as read instead of being rewritten.
                luritsNumber = IIf(luritsNumber Is Nothing Or luritsNumber Is DBNull.Value, "0", luritsNumber)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSPersonnelID", Nothing, Nothing, luritsNumber)
        End Select
    End Sub
End Class
